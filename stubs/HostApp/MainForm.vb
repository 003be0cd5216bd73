' Stand-in for the web-page editor's main window: the editor is not to be had, so this small host
' loads the image element plug-in by its dll name and calls it as the editor does.
Imports System.Reflection
Imports LMWebCreatorKernelRes11

Public Class MainForm
    Inherits Form

    Public WithEvents Kernel As New CLMKernel
    Public m_UcElement As New UcElement
    Public Canvas As New PageCanvas
    Public Selected As CLMObject
    Public StatusLabel As New ToolStripStatusLabel
    Private WithEvents tabPosition As New LMTabPosition

    Public Sub New(ByVal pageFile As String)
        Kernel.PageFile = Path.GetFullPath(pageFile)
        Kernel.ProjectPath = Path.GetDirectoryName(Kernel.PageFile)
        Kernel.WebPath = Path.Combine(Kernel.ProjectPath, "web")
        If CoreCtx.IsMobile Then Kernel.Body.w = 320 : Kernel.Body.h = 480
        Text = "HostApp - " & Path.GetFileName(pageFile) & If(CoreCtx.IsMobile, " (mobile)", "")
        ClientSize = New Size(1180, 720)

        Dim menu As New MenuStrip
        Dim fileMenu As New ToolStripMenuItem("&File")
        fileMenu.DropDownItems.AddRange({Item("&Open", Keys.Control Or Keys.O, Sub() OpenPage()), Item("&Save", Keys.Control Or Keys.S, Sub() SavePage()),
                                         Item("&Publish", Keys.F5, Sub() Publish())})
        Dim insertMenu As New ToolStripMenuItem("&Insert")
        insertMenu.DropDownItems.AddRange({Item("&Image", Keys.Control Or Keys.I, Sub() InsertImage()),
                                           Item("From &preset (JSON)...", Keys.Control Or Keys.Shift Or Keys.I, AddressOf PresetMenu_Click)})
        Dim editMenu As New ToolStripMenuItem("&Edit")
        editMenu.DropDownItems.Add(Item("&Duplicate", Keys.Control Or Keys.D, Sub() Duplicate()))
        menu.Items.AddRange(New ToolStripItem() {fileMenu, insertMenu, editMenu})

        Dim status As New StatusStrip
        status.Items.Add(StatusLabel)
        m_UcElement.Dock = DockStyle.Right
        m_UcElement.Width = 410
        m_UcElement.TabPosition.Controls.Add(tabPosition)
        Canvas.Dock = DockStyle.Fill
        Canvas.Host = Me
        Controls.AddRange(New Control() {Canvas, m_UcElement, status, menu})
        MainMenuStrip = menu
        OpenPage()
    End Sub

    Private Shared Function Item(ByVal text As String, ByVal key As Keys, ByVal action As Action) As ToolStripItem
        Dim menuItem As New ToolStripMenuItem(text) With {.ShortcutKeys = key}
        AddHandler menuItem.Click, Sub() action()
        Return menuItem
    End Function

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        ' The element tabs belong to this window's tab control and go with it.
        CLMManageObject.m_tabelems.Clear()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>Creates the plug-in object of a dll name, as the editor does.</summary>
    Public Function CreatePlugin(ByVal dllname As String) As CLMManageObject
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim file As String = Directory.GetFiles(folder, "*.dll").First(Function(f) String.Equals(Path.GetFileName(f), dllname, StringComparison.OrdinalIgnoreCase))
        Dim asm As Assembly = Assembly.Load(AssemblyName.GetAssemblyName(file))
        Dim t As Type = asm.GetTypes().First(Function(x) GetType(CLMManageObject).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
        Return DirectCast(Activator.CreateInstance(t), CLMManageObject)
    End Function

    Private Function NewElement(ByVal parent As CLMObject, ByVal dllname As String, ByVal name As String) As CLMObject
        Dim obj As New CLMObject With {.dllname = dllname, .Kernel = Kernel, .Parent = parent}
        Dim plugin As CLMManageObject = CreatePlugin(dllname)
        plugin.Init(obj)
        If name = "" Then
            Dim n As Integer = 1
            While Kernel.Objects.Any(Function(o) o.objectname = plugin.GetPresetName() & n)
                n += 1
            End While
            name = plugin.GetPresetName() & n
        End If
        obj.objectname = name
        parent.Children.Add(obj)
        Kernel.Objects.Add(obj)
        Return obj
    End Function

    Public Function InsertImage() As CLMObject
        Dim parent As CLMObject = Kernel.Body
        If CoreCtx.IsMobile AndAlso Selected IsNot Nothing AndAlso Selected.IsCanBeParent Then parent = Selected
        Kernel.PushUndoPageChange()
        Dim obj As CLMObject = NewElement(parent, "RENVODOR.DLL", "")
        Dim w, h, x, y As Integer
        obj.Manage.GetDefaultWH(w, h)
        Kernel.GetDefaultPosition(x, y, w, h)
        obj.x = x : obj.y = y : obj.w = w : obj.h = h
        PlaceFloatingBoxs()
        SelectElement(obj)
        Return obj
    End Function

    Private Sub PresetMenu_Click()
        Using dlg As New OpenFileDialog With {.Filter = "Presets|*.json", .InitialDirectory = Kernel.ProjectPath}
            If dlg.ShowDialog(Me) = DialogResult.OK Then InsertFromPreset(dlg.FileName)
        End Using
    End Sub

    Public Function InsertFromPreset(ByVal jsonFile As String) As CLMObject
        Dim json As LitJson.JsonData = LitJson.JsonMapper.ToObject(File.ReadAllText(jsonFile))
        Dim obj As CLMObject = InsertImage()
        obj.Manage.ApplyPropertyBagToObject(json)
        obj.Manage.OnActivated()
        SelectElement(obj)
        Return obj
    End Function

    Public Function Duplicate() As CLMObject
        If Selected Is Nothing Then Return Nothing
        Dim source As CLMObject = Selected
        Kernel.PushUndoPageChange()
        Dim copy As CLMObject = NewElement(source.Parent, source.dllname, "")
        copy.x = source.x + 10 : copy.y = source.y + 10 : copy.w = source.w : copy.h = source.h
        copy.IsCanBeParent = source.IsCanBeParent : copy.IsFullWidth = source.IsFullWidth : copy.alt = source.alt
        copy.Manage.CopyFrom(source.Manage)
        PlaceFloatingBoxs()
        SelectElement(copy)
        Return copy
    End Function

    Public Sub SelectElement(ByVal obj As CLMObject)
        Selected = obj
        m_UcElement.ShowElement(obj)
        If obj IsNot Nothing Then obj.Manage.SetTabPosition(tabPosition)
        ShowStatus()
        Canvas.Invalidate()
    End Sub

    ''' <summary>The status bar: the selected element's name and its file.</summary>
    Private Sub ShowStatus()
        StatusLabel.Text = If(Selected Is Nothing, "", Selected.objectname & "  " & Selected.Manage.GetInfo())
    End Sub

    ''' <summary>A file dropped on the page: the selected element takes it, or a new one when none is selected.</summary>
    Public Function DropFile(ByVal file As String) As Boolean
        Dim plugin As CLMManageObject = If(Selected Is Nothing, CreatePlugin("RENVODOR.DLL"), Selected.Manage)
        If Not plugin.SupportFileDropped(file) Then Return False
        Dim obj As CLMObject = If(Selected, InsertImage())
        Kernel.PushUndoModifyObject(obj)
        CObj(obj.Manage).Filename = file
        SelectElement(obj)
        Return True
    End Function

    ''' <summary>Position-tab sizing: the plug-in's anchors and SizeChange decide what is applied.</summary>
    Private Sub tabPosition_BoxEdited(ByVal obj As CLMObject, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) Handles tabPosition.BoxEdited
        Dim bMove, bProportional, bLeft, bTop, bRight, bBottom As Boolean
        obj.Manage.GetAnchorFlags(bMove, bProportional, bLeft, bTop, bRight, bBottom)
        If Not bMove Then x = obj.x : y = obj.y
        If Not (bLeft Or bRight) Then w = obj.w
        If Not (bTop Or bBottom) Then h = obj.h
        obj.Manage.SizeChange(x, y, w, h)
        Kernel.PushUndoModifyObject(obj)
        obj.x = x : obj.y = y : obj.w = w : obj.h = h
        Kernel.ReflectSizeChange(obj.objectname)
    End Sub

    Private Sub Kernel_Changed(ByVal name As String) Handles Kernel.PropertyChanged, Kernel.SizeChanged
        If CoreCtx.IsMobile Then PlaceFloatingBoxs()
        tabPosition.RefreshFields()
        ShowStatus()
        m_UcElement.RefreshGrid()
        Canvas.Invalidate()
    End Sub

    Private Sub Kernel_FloatingBoxsPlaced() Handles Kernel.FloatingBoxsPlaced
        PlaceFloatingBoxs()
    End Sub

    ''' <summary>On mobile the elements flow down their parent, each below the one before.</summary>
    Private Sub PlaceFloatingBoxs()
        If Not CoreCtx.IsMobile Then Canvas.Invalidate() : Exit Sub
        Place(Kernel.Body)
        Kernel.Body.h = Math.Max(480, Kernel.Body.Children.Select(Function(c) c.y + c.h + c.margin_bottom).DefaultIfEmpty(0).Max())
        Canvas.Invalidate()
    End Sub

    Private Sub Place(ByVal parent As CLMObject)
        Dim top As Integer = parent.padding_top
        For Each child As CLMObject In parent.Children
            child.x = parent.padding_left + child.margin_left
            child.y = top + child.margin_top
            If child.IsFullWidth <> 0 Then child.w = parent.w - parent.padding_left - parent.padding_right - child.margin_left - child.margin_right
            top = child.y + child.h + child.margin_bottom
            Place(child)
        Next
    End Sub

    Public Sub SavePage()
        For Each obj As CLMObject In Kernel.Objects
            obj.Manage.PreSave()
        Next
        Dim fio As New KernFileIO.KernFileIO(Kernel.PageFile, True)
        fio.WriteString(CLMKernel.CurrentVersion)
        For Each obj As CLMObject In Kernel.Objects
            fio.WriteString("ELEMENT")
            fio.WriteString(String.Join(vbTab, obj.objectname, obj.dllname, If(obj.Parent Is Kernel.Body, "", obj.Parent.objectname),
                obj.x, obj.y, obj.w, obj.h, CInt(obj.IsCanBeParent), obj.floating, obj.IsChildsAlign, obj.IsFullWidth,
                obj.padding_top, obj.padding_right, obj.padding_bottom, obj.padding_left, obj.alt, obj.Branch.Link, obj.Branch.jQEffect))
            fio.WriteString(obj.Manage.SetPageMarkerTag())
            obj.Manage.Save(fio)
            fio.WriteString("}")
        Next
        Dim script() As String = Kernel.LMScript.Split(CChar(vbLf))
        fio.WriteString("SCRIPT")
        fio.WriteString(script.Length)
        For Each line As String In script
            fio.WriteString(line)
        Next
        fio.Close()
        Kernel.PageVersion = CLMKernel.CurrentVersion
    End Sub

    ''' <summary>Reads the page again (nothing while its file does not exist); each element's Load runs with the page's version in force.</summary>
    Public Sub OpenPage()
        If Not File.Exists(Kernel.PageFile) Then Exit Sub
        Kernel.Objects.Clear() : Kernel.Body.Children.Clear() : Kernel.LMScript = ""
        Dim fio As New KernFileIO.KernFileIO(Kernel.PageFile, False)
        Dim line As String = ""
        fio.LoadStringW(Kernel.PageVersion)
        fio.LoadStringW(line)
        While line = "ELEMENT"
            fio.LoadStringW(line)
            Dim f() As String = line.Split(CChar(vbTab))
            Dim parent As CLMObject = If(f(2) = "", Kernel.Body, Kernel.Objects.First(Function(o) o.objectname = f(2)))
            Dim obj As CLMObject = NewElement(parent, f(1), f(0))
            obj.x = CInt(f(3)) : obj.y = CInt(f(4)) : obj.w = CInt(f(5)) : obj.h = CInt(f(6))
            obj.IsCanBeParent = CInt(f(7)) <> 0 : obj.floating = CInt(f(8)) : obj.IsChildsAlign = CInt(f(9)) : obj.IsFullWidth = CInt(f(10))
            obj.padding_top = CInt(f(11)) : obj.padding_right = CInt(f(12)) : obj.padding_bottom = CInt(f(13)) : obj.padding_left = CInt(f(14))
            obj.alt = f(15) : obj.Branch.Link = f(16) : obj.Branch.jQEffect = f(17)
            fio.LoadStringW(line)
            obj.Manage.Load(fio)
            fio.LoadStringW(line)
            If line <> "}" Then Throw New InvalidDataException("Element " & obj.objectname & " does not end where its marker says")
            fio.LoadStringW(line)
        End While
        If line = "SCRIPT" Then
            fio.LoadStringW(line)
            Dim lines As New List(Of String)
            For i As Integer = 1 To CInt(line)
                fio.LoadStringW(line)
                lines.Add(line)
            Next
            Kernel.LMScript = String.Join(vbLf, lines)
        End If
        fio.Close()
        Kernel.PageVersion = CLMKernel.CurrentVersion
        For Each obj As CLMObject In Kernel.Objects
            obj.Manage.OnActivated()
        Next
        PlaceFloatingBoxs()
        SelectElement(Nothing)
    End Sub

    ''' <summary>Writes web/PAGE.html: the CSS rules, the body and the script with its few lines of page run-time.</summary>
    Public Function Publish() As String
        For Each obj As CLMObject In Kernel.Objects
            obj.Manage.PreSave()
        Next
        Dim html As String = ""
        Kernel.GetCurrentHTMLName(html)
        Directory.CreateDirectory(Kernel.WebPath)
        Dim fio As New KernFileIO.KernFileIO(html, True)
        fio.WriteString("<!DOCTYPE html>")
        fio.WriteString("<html><head><meta charset='utf-8'><title>" & Path.GetFileNameWithoutExtension(Kernel.PageFile) & "</title>")
        fio.WriteString("<style>")
        fio.WriteString("body {margin:0;position:relative;" & If(CoreCtx.IsMobile, "width:" & Kernel.Body.w & "px;", "") & "}")
        For i As Integer = 0 To Kernel.Objects.Count - 1
            Dim obj As CLMObject = Kernel.Objects(i)
            Dim rule As String
            If CoreCtx.IsMobile Then
                rule = "#" & obj.objectname & " {position:relative;margin:" & obj.margin_top & "px " & obj.margin_right & "px " & obj.margin_bottom & "px " & obj.margin_left & "px;" &
                    If(obj.IsFullWidth <> 0, "width:100%;", "width:" & obj.w & "px;") & "}"
            Else
                rule = "#" & obj.objectname & " {position:absolute;left:" & obj.x & "px;top:" & obj.y & "px;width:" & obj.w & "px;height:" & obj.h & "px;z-index:" & (i + 1) & ";}"
            End If
            obj.Manage.ExportCSSObject(fio, rule, "", obj.objectname, i + 1, True, obj.x, obj.y, obj.w, obj.h)
        Next
        fio.WriteString("</style></head><body>")
        ExportLayout(fio, Kernel.Body)
        fio.WriteString("<script>")
        fio.WriteString("var LMObjects = [], objindex = 0, is = {ns: true};")
        fio.WriteString("function FindTagFromId(id) { return document.getElementById(id); }")
        fio.WriteString("function LMImage(id) { return FindTagFromId(id); }")
        fio.WriteString("function LMImageOpenPopUp(id, w, h) { var p = FindTagFromId(id + 'PopUp'), i = FindTagFromId(id + 'PopUpInner');")
        fio.WriteString("  p.style.cssText += ';display:block;position:fixed;left:0;top:0;width:100%;height:100%;background:rgba(0,0,0,0.6)';")
        fio.WriteString("  i.style.left = Math.max(0, (window.innerWidth - w) / 2) + 'px'; i.style.top = Math.max(0, (window.innerHeight - h) / 2) + 'px';")
        fio.WriteString("  p.onclick = function () { p.style.display = 'none'; }; }")
        For Each obj As CLMObject In Kernel.Objects
            Dim id As String = obj.objectname
            obj.Manage.ExportToDHTML(fio, id, If(CoreCtx.IsMobile, id & "=FindTagFromId('" & id & "');", "'" & id & "'"))
        Next
        fio.WriteString(Kernel.LMScript)
        For Each obj As CLMObject In Kernel.Objects
            fio.WriteString("if (typeof " & obj.objectname & "_OnClick == 'function') FindTagFromId('" & obj.objectname & "').onclick = " & obj.objectname & "_OnClick;")
        Next
        fio.WriteString("</script></body></html>")
        fio.Close()
        Return html
    End Function

    Private Sub ExportLayout(ByVal fio As KernFileIO.KernFileIO, ByVal parent As CLMObject)
        For Each obj As CLMObject In parent.Children
            Dim tab As Integer = 0
            obj.Manage.ExportHTMLLayoutObjectPre(fio, "", "", obj.alt, obj.objectname, tab)
            ExportLayout(fio, obj)
            obj.Manage.ExportHTMLLayoutObjectNext(fio, "", tab)
        Next
    End Sub
End Class

''' <summary>The page: draws every element with its plug-in's Draw; a click takes the focus and selects, a dropped file goes to DropFile.</summary>
Public Class PageCanvas
    Inherits Panel
    Public Host As MainForm

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.Selectable, True)
        AllowDrop = True
        BackColor = Color.DimGray
        AutoScroll = True
    End Sub

    Private Iterator Function Boxes(ByVal parent As CLMObject, ByVal ox As Integer, ByVal oy As Integer) As IEnumerable(Of Tuple(Of CLMObject, Rectangle))
        For Each obj As CLMObject In parent.Children
            Yield Tuple.Create(obj, New Rectangle(ox + obj.x, oy + obj.y, obj.w, obj.h))
            For Each inner In Boxes(obj, ox + obj.x, oy + obj.y)
                Yield inner
            Next
        Next
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim body As CLMObject = Host.Kernel.Body
        e.Graphics.FillRectangle(Brushes.White, 10, 10, body.w, body.h)
        For Each box In Boxes(body, 10, 10).ToList()
            box.Item1.Manage.Draw(e.Graphics, box.Item2.X, box.Item2.Y, box.Item2.Width, box.Item2.Height)
            If box.Item1 Is Host.Selected Then
                Using pen As New Pen(Color.DodgerBlue) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    e.Graphics.DrawRectangle(pen, box.Item2.X - 1, box.Item2.Y - 1, box.Item2.Width + 1, box.Item2.Height + 1)
                End Using
            End If
        Next
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Focus()
        Host.SelectElement(Boxes(Host.Kernel.Body, 10, 10).Where(Function(b) b.Item2.Contains(e.Location)).Select(Function(b) b.Item1).LastOrDefault())
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        Dim files() As String = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files IsNot Nothing AndAlso files.Length > 0 AndAlso Not Host.DropFile(files(0)) Then
            MessageBox.Show(Host, "This file is not an image.", "Drop", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
End Class
