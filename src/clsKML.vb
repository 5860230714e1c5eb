Option Compare Text
Public Class clsKML

	Private _module As String = "KML"
	''' <summary>
	''' The private constructor keeps this class from being created outside itself.
	''' </summary>
	Private Sub New()


	End Sub

End Class
