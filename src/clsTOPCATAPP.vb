''' <summary>
''' The TOPCAT application held by clsTOPCAT (TOPCATApplication). Callers only create it; no
''' member of it is used.
''' </summary>
Public Class clsTOPCATAPP
End Class
