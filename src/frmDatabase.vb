''' <summary>
''' Database window: one tab per table of mySYS.DATABASE, shown in a grid.
''' </summary>
Public Class frmDatabase
    Inherits Form

    Public Sub New()
        Text = mySYS.name & " - Database"
        Size = New Size(700, 400)
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        For Each t As KeyValuePair(Of String, clsDatabase.clsTable) In mySYS.DATABASE.tables
            Dim page As New TabPage(t.Key)
            page.Controls.Add(New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .DataSource = t.Value.table})
            tabs.TabPages.Add(page)
        Next
        Controls.Add(tabs)
    End Sub
End Class
