' Stand-in for the web-page editor's kernel (LMHypKernelWrp11): the editor is not to be had, so
' this small version keeps the page's settings, elements, palette, script and undo list.
Imports System.Text.RegularExpressions

Namespace LMHypKernelWrp11

    Public Class CLMKernel
        Public ProjectPath As String = ""
        Public WebPath As String = ""
        Public PageFile As String = ""
        ''' <summary>Version of the page being loaded; a new page has the current one.</summary>
        Public PageVersion As String = CurrentVersion
        Public Const CurrentVersion As String = "9.0.0.24"
        Public Language As String = "en-US"
        Public Palette As New Dictionary(Of String, Color) From {
            {"GlobalColor1", Color.FromArgb(255, 200, 30, 30)}, {"GlobalColor2", Color.FromArgb(255, 30, 120, 200)},
            {"GlobalColor3", Color.FromArgb(255, 40, 160, 60)}, {"GlobalColor4", Color.FromArgb(128, 0, 0, 0)}}
        Public UndoList As New List(Of String)
        Public Warnings As New List(Of String)
        Public Property LMScript As String = ""
        Public Body As New CLMObject With {.objectname = "Body", .w = 800, .h = 600}
        Public Objects As New List(Of CLMObject)

        Public Event PropertyChanged(ByVal name As String)
        Public Event SizeChanged(ByVal name As String)
        Public Event FloatingBoxsPlaced()

        Public Sub New()
            Body.Kernel = Me
        End Sub

        Public Sub GetAppliactionLanguage(ByRef s As String)
            s = Language
        End Sub

        Public Sub PushUndoModifyObject(ByVal obj As CLMObject, Optional ByVal b As Boolean = False)
            UndoList.Add("modify " & obj.objectname)
        End Sub

        Public Sub PushUndoPageChange()
            UndoList.Add("page")
        End Sub

        Public Sub UndoPropertyMarkBegin(ByVal b As Boolean)
            UndoList.Add("begin")
        End Sub

        Public Sub UndoPropertyMarkEnd(ByVal b As Boolean)
            UndoList.Add("end")
        End Sub

        Public Sub ReflectPropertyChange(ByVal name As String)
            RaiseEvent PropertyChanged(name)
        End Sub

        Public Sub ReflectSizeChange(ByVal name As String)
            RaiseEvent SizeChanged(name)
        End Sub

        Public Sub PlaceFloatingBoxs()
            RaiseEvent FloatingBoxsPlaced()
        End Sub

        Public Function GetPageObjectName() As String
            Return Body.objectname
        End Function

        ''' <summary>URLs, "NULL", colour names and other values that are not paths.</summary>
        Private Shared Function IsNotPath(ByVal p As String) As Boolean
            Return p = "" OrElse p = "NULL" OrElse p.Contains("://") OrElse p.StartsWith("#") OrElse
                p.StartsWith("ARGB:") OrElse p.StartsWith("GlobalColor") OrElse p.Contains("Value:")
        End Function

        Private Shared Function Native(ByVal p As String) As String
            Return p.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        End Function

        Public Function FileToAbsolutePath(ByVal p As String) As String
            If IsNotPath(p) Then Return p
            Return Path.GetFullPath(Path.Combine(ProjectPath, Native(p)))
        End Function

        Private Shared Function Relative(ByVal folder As String, ByVal p As String) As String
            Dim baseUri As New Uri(Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
            Return Uri.UnescapeDataString(baseUri.MakeRelativeUri(New Uri(Path.GetFullPath(Native(p)))).ToString())
        End Function

        Public Function FileToRelatifPath(ByVal p As String) As String
            If IsNotPath(p) OrElse Not Path.IsPathRooted(Native(p)) Then Return p
            Return Relative(ProjectPath, p)
        End Function

        Public Function FileToRelatifPathWeb(ByVal p As String) As String
            If IsNotPath(p) Then Return p
            Return Relative(WebPath, p)
        End Function

        Public Sub CheckFile(ByVal file As String, ByVal a As Integer, ByVal b As Integer, ByVal page As String, ByVal objname As String, ByVal message As String)
            If Not IsNotPath(file) AndAlso Not IO.File.Exists(Native(file)) Then Warnings.Add(objname & " " & message & ": " & file)
        End Sub

        Public Function GetCurrentPageFilename() As String
            Return PageFile
        End Function

        Public Function GetCurPageVersion() As Double
            Return VersionStringToDouble(PageVersion)
        End Function

        Public Function VersionStringToDouble(ByVal v As String) As Double
            Dim total As Double = 0
            For Each part As String In v.Split("."c)
                total = total * 1000 + CDbl(part)
            Next
            Return total * Math.Pow(1000, 4 - v.Split("."c).Length)
        End Function

        ''' <summary>Copies a local file from outside the project into its folder and points the caller at the copy.</summary>
        Public Sub ImportFileToProject(ByRef file As String, ByVal folder As String)
            If IsNotPath(file) OrElse Not IO.File.Exists(Native(file)) Then Exit Sub
            Dim full As String = Path.GetFullPath(Native(file))
            If full.StartsWith(Path.GetFullPath(ProjectPath) & Path.DirectorySeparatorChar) Then Exit Sub
            Dim dest As String = Path.Combine(ProjectPath, folder.ToLower(), Path.GetFileName(full))
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            IO.File.Copy(full, dest, True)
            file = dest
        End Sub

        Public Function GetExportName(ByVal src As String, ByRef dst As String) As Integer
            If IsNotPath(src) OrElse Not IO.File.Exists(Native(src)) Then Return 0
            dst = Path.Combine(WebPath, "images", Path.GetFileName(Native(src)))
            If IO.File.Exists(dst) AndAlso LMWebCreatorCommon.CompareBinary(Native(src), dst) Then Return 1
            Return 2
        End Function

        Public Sub FCopyCheckDate(ByVal src As String, ByVal dst As String)
            src = Native(src) : dst = Native(dst)
            If IO.File.Exists(dst) AndAlso IO.File.GetLastWriteTimeUtc(dst) >= IO.File.GetLastWriteTimeUtc(src) Then Exit Sub
            Directory.CreateDirectory(Path.GetDirectoryName(dst))
            IO.File.Copy(src, dst, True)
        End Sub

        Public Sub GetCurrentHTMLName(ByRef name As String)
            name = Path.Combine(WebPath, Path.GetFileNameWithoutExtension(PageFile) & ".html")
        End Sub

        ''' <summary>A palette name, ARGB:AARRGGBB or #RRGGBB; trans is the opacity from 0 to 1.</summary>
        Public Sub FindColorInPalette(ByVal name As String, ByRef trans As Double, ByRef r As Integer, ByRef g As Integer, ByRef b As Integer, ByRef cmodifier As Integer, ByVal flag As Integer)
            Dim col As Color = Color.Black
            If Palette.ContainsKey(name) Then
                col = Palette(name)
            ElseIf Regex.IsMatch(name, "^ARGB:[0-9A-Fa-f]{8}$") Then
                col = Color.FromArgb(Convert.ToInt32(name.Substring(5), 16))
            ElseIf Regex.IsMatch(name, "^#[0-9A-Fa-f]{6}$") Then
                col = Color.FromArgb(255, Color.FromArgb(Convert.ToInt32(name.Substring(1), 16)))
            End If
            trans = col.A / 255 : r = col.R : g = col.G : b = col.B : cmodifier = 0
        End Sub

        ''' <summary>A new element goes at the left, below the lowest element of the page.</summary>
        Public Sub GetDefaultPosition(ByRef left As Integer, ByRef top As Integer, ByVal w As Integer, ByVal h As Integer)
            left = 10 : top = 10
            For Each o As CLMObject In Objects
                If o.Parent Is Body Then top = Math.Max(top, o.y + o.h + 10)
            Next
        End Sub
    End Class

    Public Class CLMObject
        Public objectname As String = ""
        Public dllname As String = ""
        Public x As Integer, y As Integer, w As Integer, h As Integer
        Public IsCanBeParent As Boolean
        Public floating As Integer
        Public IsChildsAlign As Integer
        Public IsFullWidth As Integer
        Public margin_top As Integer, margin_bottom As Integer, margin_left As Integer, margin_right As Integer
        Public padding_top As Integer, padding_right As Integer, padding_bottom As Integer, padding_left As Integer
        Public NeedContentAlignmentToolbar As Integer, NeedPaddingToolbar As Integer
        Public alt As String = ""
        Public Kernel As CLMKernel
        Public Parent As CLMObject
        Public Children As New List(Of CLMObject)
        Public Branch As New CLMBranch
        ''' <summary>The plug-in object that manages this element (set when the plug-in takes it).</summary>
        Public Manage As KernelManageObject.CLMManageObject

        Public Sub GetKernel(ByRef k As CLMKernel)
            k = Kernel
        End Sub

        Public Function GetParentObject() As Object
            Return Parent
        End Function

        Public Sub GetPadding(ByRef t As Integer, ByRef r As Integer, ByRef b As Integer, ByRef l As Integer)
            t = padding_top : r = padding_right : b = padding_bottom : l = padding_left
        End Sub

        ''' <summary>Only the page body fills the page.</summary>
        Public Function IsMaximize() As Boolean
            Return Kernel IsNot Nothing AndAlso Me Is Kernel.Body
        End Function

        Public Function ChildCount() As Integer
            Return Children.Count
        End Function

        Public Sub GetBranch(ByVal index As Integer, ByRef br As CLMBranch)
            br = Branch
        End Sub

        Public Sub GetEventsName(ByRef names() As String)
            names = New String() {"OnClick", "OnMouseOver", "OnMouseOut"}
        End Sub

        Public Sub GetEventsDescription(ByRef texts() As String)
            texts = New String() {"When the element is clicked", "When the mouse enters the element", "When the mouse leaves the element"}
        End Sub

        ''' <summary>The box with the paddings added; an all-zero box stands for the element's own box.</summary>
        Public Sub CalculElementToFullSize(ByVal ix As Integer, ByVal iy As Integer, ByVal iw As Integer, ByVal ih As Integer, ByRef ex As Integer, ByRef ey As Integer, ByRef ew As Integer, ByRef eh As Integer)
            If ix = 0 And iy = 0 And iw = 0 And ih = 0 Then ix = x : iy = y : iw = w : ih = h
            ex = ix - padding_left : ey = iy - padding_top
            ew = iw + padding_left + padding_right : eh = ih + padding_top + padding_bottom
        End Sub

        Public Sub CalculFullSizeToElement(ByVal ix As Integer, ByVal iy As Integer, ByVal iw As Integer, ByVal ih As Integer, ByRef ex As Integer, ByRef ey As Integer, ByRef ew As Integer, ByRef eh As Integer)
            ex = ix + padding_left : ey = iy + padding_top
            ew = iw - padding_left - padding_right : eh = ih - padding_top - padding_bottom
        End Sub
    End Class

    ''' <summary>The element's link.</summary>
    Public Class CLMBranch
        Public Link As String = ""
        Public jQEffect As String = "fade"

        Public Function IsBranchingSomewhere() As Boolean
            Return Link <> ""
        End Function

        Public Function GetLinkToForjQuery() As String
            Return Link
        End Function
    End Class

End Namespace
