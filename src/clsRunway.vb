Imports ProSimSDK
Imports System.Text.RegularExpressions

''' <summary>
''' One tab-separated runway record with at least eight columns, in the same column order as the
''' runway list read in _TOresult.
''' </summary>
Public Class clsRunway
    Dim mySource As String = "RUNWAYS"
    Private _idx As String
    Private _rwy As String
    Private _int As String
    Private _lda As String
    Private _tora As String
    Private _asda As String
    Private _toda As String
    Private _hdg As String

    Public Sub New(ByVal rwyLine As String)
        Try
            ' Everything but ASCII letters, digits, "-" and "/" is removed, including stray CR/LF,
            ' spaces and decimal points, so "123.5" becomes "1235".
            Me._idx = Regex.Replace(rwyLine.Split(vbTab)(0), "[^A-Za-z0-9\-/]", "")
            Me._rwy = Regex.Replace(rwyLine.Split(vbTab)(1), "[^A-Za-z0-9\-/]", "")
            Me._int = Regex.Replace(rwyLine.Split(vbTab)(2), "[^A-Za-z0-9\-/]", "")
            Me._lda = Regex.Replace(rwyLine.Split(vbTab)(3), "[^A-Za-z0-9\-/]", "")
            Me._tora = Regex.Replace(rwyLine.Split(vbTab)(4), "[^A-Za-z0-9\-/]", "")
            Me._asda = Regex.Replace(rwyLine.Split(vbTab)(5), "[^A-Za-z0-9\-/]", "")
            Me._toda = Regex.Replace(rwyLine.Split(vbTab)(6), "[^A-Za-z0-9\-/]", "")
            Me._hdg = Regex.Replace(rwyLine.Split(vbTab)(7), "[^A-Za-z0-9\-/]", "")
        Catch ex As Exception
            ' A line with fewer than eight columns throws here, and the fields after the missing
            ' column stay Nothing.
            Call handleException(ex, mySource, "New ( " & rwyLine & ")")
        End Try
    End Sub

    Public ReadOnly Property LDA
        Get
            Return Me._lda
        End Get
    End Property

    Public ReadOnly Property TORA
        Get
            Return Me._tora
        End Get
    End Property
    Public ReadOnly Property ASDA
        Get
            Return Me._asda
        End Get
    End Property
    Public ReadOnly Property TODA
        Get
            Return Me._toda
        End Get
    End Property
    Public ReadOnly Property HDG
        Get
            Return Me._hdg
        End Get
    End Property
    Public ReadOnly Property idx
        Get
            Return Me._idx
        End Get
    End Property
    Public ReadOnly Property rwy
        Get
            Return Me._rwy
        End Get
    End Property
    Public ReadOnly Property intersection
        Get
            Return Me._int
        End Get
    End Property

End Class
