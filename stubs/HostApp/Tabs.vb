' Stand-in for the web-page editor's element tabs: the editor is not to be had, so these are the
' host's plain tab pages, set up for the selected element through its plug-in.

''' <summary>The element tabs; the Position page holds the LMTabPosition as its first control.</summary>
Public Class UcElement
    Inherits TabControl
    Public TabImage As New TabPage("Image")
    Public TabPosition As New TabPage("Position")
    Public TabOptions As New TabPage("Options")
    Public TabActions As New TabPage("Actions")
    Public TabRollOver As New TabPage("Roll over")
    Public TabLink As New TabPage("Link")
    Public TabProperties As New TabPage("Properties")
    Public Options As New InfoTab("Element {0} ({1}, {2})"), RollOver As New InfoTab("No roll-over image for {0}")
    Public Actions As New ActionsTab, Link As New LinkTab
    Public Grid As New PropertyGrid With {.Dock = DockStyle.Fill}

    Public Sub New()
        TabPages.AddRange(New TabPage() {TabImage, TabPosition, TabOptions, TabActions, TabRollOver, TabLink, TabProperties})
        TabImage.AutoScroll = True
        TabOptions.Controls.Add(Options) : TabActions.Controls.Add(Actions) : TabRollOver.Controls.Add(RollOver)
        TabLink.Controls.Add(Link) : TabProperties.Controls.Add(Grid)
        For Each c As Control In New Control() {Options, Actions, RollOver, Link}
            c.Dock = DockStyle.Fill : c.Visible = False
        Next
    End Sub

    Public Sub ShowElement(ByVal obj As CLMObject)
        TabImage.Controls.Clear()
        For Each c As Control In New Control() {Options, Actions, RollOver, Link}
            c.Visible = False
        Next
        Grid.SelectedObject = Nothing
        If obj Is Nothing Then Exit Sub
        obj.Manage.ShowTabElement(TabImage)
        obj.Manage.SetTabOptions(Options)
        obj.Manage.SetTabActions(Actions)
        obj.Manage.SetTabRollOver(RollOver)
        Dim linkTab As LinkTab = DirectCast(obj.Manage.GetTabLink(Link), LinkTab)
        linkTab.Init(obj)
        Grid.SelectedObject = obj.Manage.GetPropertyClass()
    End Sub

    Public Sub RefreshGrid()
        Grid.Refresh()
        Actions.RefreshScript()
    End Sub
End Class

''' <summary>A plain tab that tells which element it was set up for.</summary>
Public Class InfoTab
    Inherits UserControl
    Public lblInfo As New Label With {.Location = New Point(8, 8), .AutoSize = True}
    Private m_format As String

    Public Sub New(ByVal format As String)
        m_format = format
        Controls.Add(lblInfo)
    End Sub

    Public Sub Init(ByVal obj As CLMObject, ByVal presetName As String)
        lblInfo.Text = String.Format(m_format, obj.objectname, presetName, obj.dllname)
    End Sub
End Class

''' <summary>The element's events, and the page script that holds their actions.</summary>
Public Class ActionsTab
    Inherits UserControl
    Private m_obj As CLMObject
    Public lstEvents As New ListBox With {.Location = New Point(8, 8), .Size = New Size(330, 80)}
    Public txtScript As New TextBox With {.Location = New Point(8, 96), .Size = New Size(330, 200), .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}

    Public Sub New()
        Controls.AddRange(New Control() {lstEvents, txtScript})
    End Sub

    Public Sub Init(ByVal obj As CLMObject, ByVal s As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal names() As String, ByVal descriptions() As String)
        m_obj = obj
        lstEvents.Items.Clear()
        For i As Integer = 0 To names.Length - 1
            lstEvents.Items.Add(obj.objectname & "_" & names(i) & " - " & descriptions(i))
        Next
        RefreshScript()
    End Sub

    Public Sub RefreshScript()
        If m_obj IsNot Nothing Then txtScript.Text = m_obj.Kernel.LMScript.Replace(vbLf, vbCrLf)
    End Sub
End Class

''' <summary>The element's link (its branch): the address and the transition.</summary>
Public Class LinkTab
    Inherits UserControl
    Private m_obj As CLMObject
    Public txtLink As New TextBox With {.Location = New Point(80, 8), .Width = 250}
    Public cboEffect As New ComboBox With {.Location = New Point(80, 36), .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}

    Public Sub New()
        cboEffect.Items.AddRange(New Object() {"fade", "slide", "pop", "flip"})
        Controls.AddRange(New Control() {New Label With {.Text = "Link to:", .Location = New Point(8, 11), .AutoSize = True}, txtLink,
                          New Label With {.Text = "Transition:", .Location = New Point(8, 39), .AutoSize = True}, cboEffect})
        AddHandler txtLink.Leave, AddressOf Commit
        AddHandler cboEffect.SelectionChangeCommitted, AddressOf Commit
    End Sub

    Public Sub Init(ByVal obj As CLMObject)
        m_obj = obj
        txtLink.Text = obj.Branch.Link
        cboEffect.SelectedItem = obj.Branch.jQEffect
        Visible = True
    End Sub

    Private Sub Commit(ByVal sender As Object, ByVal e As EventArgs)
        If m_obj Is Nothing OrElse (txtLink.Text = m_obj.Branch.Link AndAlso CStr(cboEffect.SelectedItem) = m_obj.Branch.jQEffect) Then Exit Sub
        m_obj.Kernel.PushUndoModifyObject(m_obj)
        m_obj.Branch.Link = txtLink.Text
        m_obj.Branch.jQEffect = CStr(cboEffect.SelectedItem)
    End Sub
End Class
