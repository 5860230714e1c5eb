''' <summary>
''' Configuration window: one tab per settings category (Tag = category), one control per visible setting
''' (Tag = the rest of the key). Save hands the values to clsConfig2 and writes config.xml.
''' </summary>
Public Class frmConfig
    Inherits Form

    Public TabControl1 As New TabControl With {.Dock = DockStyle.Fill}
    Private WithEvents btnSave As New Button With {.Text = "Save", .Dock = DockStyle.Bottom}
    Private Shared lastActivity As Date

    ''' <summary>
    ''' Called before each CDU message, from any thread: keeps the time of the last CDU activity shown in the title.
    ''' </summary>
    Public Shared Sub registerActivity(activity As String)
        lastActivity = Now
    End Sub

    Public Sub New()
        Text = mySYS.name & " - Configuration" & If(lastActivity = Nothing, "", " (last CDU activity " & lastActivity.ToString("HH:mm:ss") & ")")
        Size = New Size(560, 600)
        For Each key As String In config.configurationElements.Keys
            Dim item As clsConfig2.cItem = config.configurationElements(key)
            If Not item.isVisible Then Continue For
            Dim category As String = key.Substring(0, key.IndexOf("."))
            If Not TabControl1.TabPages.ContainsKey(category) Then
                TabControl1.TabPages.Add(New TabPage(category) With {.Name = category, .Tag = category, .AutoScroll = True})
            End If
            Dim page As TabPage = TabControl1.TabPages(category)
            Dim y As Integer = page.Controls.Count * 14 + 8
            Dim ctrl As Control
            If item.vType = VariantType.Boolean Then
                ctrl = New CheckBox With {.Checked = item.get}
            ElseIf Not IsNothing(item.valueList) Then
                Dim cb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                cb.Items.AddRange(item.valueList)
                cb.SelectedIndex = Array.FindIndex(item.valueList, Function(v) String.Equals(v, CStr(item.get), StringComparison.OrdinalIgnoreCase))
                ctrl = cb
            ElseIf item.vType = VariantType.Double Then
                ctrl = New NumericUpDown With {.Maximum = 100000, .Minimum = -100000, .DecimalPlaces = If(item.d = Math.Floor(item.d), 0, 2), .Value = item.d}
            Else
                ctrl = New TextBox With {.Text = item.get}
            End If
            ctrl.Tag = key.Substring(category.Length + 1)
            ctrl.Enabled = item.isEnabled
            ctrl.SetBounds(240, y, 280, 24)
            page.Controls.Add(New Label With {.Text = ctrl.Tag, .Left = 8, .Top = y + 3, .Width = 230})
            page.Controls.Add(ctrl)
        Next
        Controls.AddRange({TabControl1, btnSave})
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        config.updateConfigurationDictionary(Me)
        config.saveConfig()
        Close()
    End Sub
End Class

''' <summary>
''' The controls of a tab page (and of its containers) that carry a Tag.
''' </summary>
Public Class clsListOfTaggedControls
    Private page As Control
    Public Sub New(page As TabPage)
        Me.page = page
    End Sub
    Public Function getList() As List(Of Control)
        Dim list As New List(Of Control)
        collect(page, list)
        Return list
    End Function
    Private Sub collect(parent As Control, list As List(Of Control))
        For Each c As Control In parent.Controls
            If Not IsNothing(c.Tag) AndAlso c.Tag.ToString <> "" Then list.Add(c)
            collect(c, list)
        Next
    End Sub
End Class
