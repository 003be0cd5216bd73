' Stand-in for the editor's plug-in base class, page file and script parser: the editor is not
' to be had, so these small versions do the work that the plug-in expects of them.
Imports System.Text.RegularExpressions
Imports LMHypKernelWrp11

Namespace KernelManageObject

    ''' <summary>Base of every element plug-in.</summary>
    Public MustInherit Class CLMManageObject
        Private m_wrp As Object
        Public m_netcomclass As Object
        ''' <summary>The element tabs, shared by all elements and keyed by dll name.</summary>
        Public Shared m_tabelems As New Dictionary(Of String, Object)
        Public Property SupportsAlternate As Boolean
        Public Property SupportsApparition As Boolean
        Public Property SupportsFrame As Boolean

        ''' <summary>The element; setting it tells the element which plug-in manages it.</summary>
        Public Property m_privateobjectwrp As Object
            Get
                Return m_wrp
            End Get
            Set(ByVal value As Object)
                m_wrp = value
                If TypeOf value Is CLMObject Then DirectCast(value, CLMObject).Manage = Me
            End Set
        End Property

        Public Sub GetPadding(ByRef t As Integer, ByRef r As Integer, ByRef b As Integer, ByRef l As Integer)
            DirectCast(m_wrp, CLMObject).GetPadding(t, r, b, l)
        End Sub

        ''' <summary>Sets or adds each name:value; of props inside the rule.</summary>
        Public Function updateStrCSSObj(ByVal css As String, ByVal props As Dictionary(Of String, String), ByVal other As Object) As String
            For Each kv As KeyValuePair(Of String, String) In props
                Dim decl As String = kv.Key & ":" & kv.Value & ";"
                Dim re As New Regex("(?<=[{;\s])" & Regex.Escape(kv.Key) & "\s*:[^;}]*;?")
                If re.IsMatch(css) Then
                    css = re.Replace(css, decl, 1)
                Else
                    Dim i As Integer = css.LastIndexOf("}"c)
                    css = If(i < 0, css & decl, css.Insert(i, decl))
                End If
            Next
            Return css
        End Function

        ''' <summary>Writes the element's rule, and the frame's when given.</summary>
        Public Overridable Function ExportCSSObject(ByVal fio As KernFileIO.KernFileIO, ByVal strCSSObj As String, ByVal strCSSFrame As String, ByVal userid As String, ByVal zindex As Integer, ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
            fio.WriteString(strCSSObj)
            If strCSSFrame <> "" Then fio.WriteString(strCSSFrame)
            Return True
        End Function

        ''' <summary>Applies the common x y w h of a preset when present.</summary>
        Protected Friend Overridable Sub ApplyPropertyBagToObject(ByRef json As LitJson.JsonData)
            Dim obj As CLMObject = DirectCast(m_wrp, CLMObject)
            If json.ContainsKey("x") Then obj.x = CInt(json("x"))
            If json.ContainsKey("y") Then obj.y = CInt(json("y"))
            If json.ContainsKey("w") Then obj.w = CInt(json("w"))
            If json.ContainsKey("h") Then obj.h = CInt(json("h"))
        End Sub

        Public MustOverride Sub Init(ByVal objet As Object)
        Public MustOverride ReadOnly Property ObjectName() As String
        Public MustOverride Function OnActivated() As Boolean
        Public MustOverride Function Load(ByVal fio As KernFileIO.KernFileIO) As Boolean
        Public MustOverride Function SetPageMarkerTag() As String
        Public MustOverride Function Save(ByVal fio As KernFileIO.KernFileIO) As Boolean
        Public MustOverride Sub PreSave()
        Public MustOverride Sub Draw(ByVal graf As Graphics, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer)
        Public MustOverride Sub DrawThumbnail(ByVal graf As Graphics, ByVal wi As Integer, ByVal hi As Integer)
        Public MustOverride Function ExportHTMLLayoutObjectPre(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameStart As String, ByVal strFrameEnd As String, ByVal alt As String, ByVal userid As String, ByRef tab As Integer) As Boolean
        Public MustOverride Function ExportHTMLLayoutObjectNext(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameEnd As String, ByRef tab As Integer) As Boolean
        Public MustOverride Function ExportToDHTML(ByVal fio As KernFileIO.KernFileIO, ByVal userid As String, ByVal strBaseParam As String) As Boolean
        Public MustOverride Function GetPresetName() As String
        Public MustOverride Sub ReGenerate()
        Public MustOverride Function GetPropertyClass() As Object
        Public MustOverride Function GetInfo() As String
        Public MustOverride Sub CopyFrom(ByVal obj As CLMManageObject)
        Public MustOverride Sub SizeChange(ByRef xi As Integer, ByRef yi As Integer, ByRef wi As Integer, ByRef hi As Integer)
        Public MustOverride Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
        Public MustOverride Function WantLink() As Integer
        Public MustOverride Function WantDefaultMouseEvents() As Boolean
        Public MustOverride Function WantDefaultVisualActions() As Boolean
        Public MustOverride Function WantDefaultControlBarActions() As Boolean
        Public MustOverride Sub GetAnchorFlags(ByRef bMove As Boolean, ByRef bForceProportional As Boolean, ByRef bLeft As Boolean, ByRef bTop As Boolean, ByRef bRight As Boolean, ByRef bBottom As Boolean)
        Public MustOverride Sub ShowTabElement(ByVal tab As TabPage)
        Public MustOverride Sub SetTabOptions(ByVal tab As Object)
        Public MustOverride Sub SetTabActions(ByVal tab As Object)
        Public MustOverride Sub SetTabRollOver(ByVal tab As Object)
        Public MustOverride Function GetTabLink(ByVal tab As Object) As Object
        Public MustOverride Sub SetTabPosition(ByVal tab As Object)
        Public MustOverride Function SupportFileDropped(ByVal filename As String) As Boolean
    End Class

End Namespace

Namespace KernFileIO

    ''' <summary>The page file: one value a line.</summary>
    Public Class KernFileIO
        Private m_writer As StreamWriter
        Private m_reader As StreamReader

        Public Sub New(ByVal file As String, ByVal forWriting As Boolean)
            If forWriting Then m_writer = New StreamWriter(file, False) Else m_reader = New StreamReader(file)
        End Sub

        Public Sub WriteString(ByVal s As String)
            m_writer.WriteLine(s)
        End Sub

        Public Sub LoadStringW(ByRef s As String)
            s = If(m_reader.ReadLine(), "")
        End Sub

        Public Sub Close()
            If m_writer IsNot Nothing Then m_writer.Close()
            If m_reader IsNot Nothing Then m_reader.Close()
        End Sub
    End Class

End Namespace

Namespace LMScriptParserPrj11

    Public Interface CLMScriptParser10
        Sub GetEventActionInFunction(ByVal script As String, ByVal fn As String, ByRef actions() As String)
        Sub SetEventActionInFunction(ByVal script As String, ByVal fn As String, ByVal actions() As String, ByRef newScript As String)
    End Interface

    ''' <summary>Reads and writes the statements of "function fn() { ... }" in the page script, one a line.</summary>
    Public Class CLMScriptParser10Class
        Implements CLMScriptParser10

        ''' <summary>Finds the function: its start, and the positions of its braces; False when absent.</summary>
        Private Shared Function Find(ByVal script As String, ByVal fn As String, ByRef start As Integer, ByRef open As Integer, ByRef close As Integer) As Boolean
            Dim m As Match = Regex.Match(script, "function\s+" & Regex.Escape(fn) & "\s*\([^)]*\)\s*\{")
            If Not m.Success Then Return False
            start = m.Index : open = m.Index + m.Length - 1
            Dim depth As Integer = 0
            For close = open To script.Length - 1
                If script(close) = "{"c Then depth += 1
                If script(close) = "}"c Then depth -= 1
                If depth = 0 Then Return True
            Next
            Return False
        End Function

        Public Sub GetEventActionInFunction(ByVal script As String, ByVal fn As String, ByRef actions() As String) Implements CLMScriptParser10.GetEventActionInFunction
            Dim start, open, close As Integer
            actions = Nothing
            If script Is Nothing OrElse Not Find(script, fn, start, open, close) Then Exit Sub
            actions = script.Substring(open + 1, close - open - 1).Split(New Char() {ControlChars.Cr, ControlChars.Lf}).
                Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray()
        End Sub

        Public Sub SetEventActionInFunction(ByVal script As String, ByVal fn As String, ByVal actions() As String, ByRef newScript As String) Implements CLMScriptParser10.SetEventActionInFunction
            Dim start, open, close As Integer
            If script Is Nothing Then script = ""
            Dim body As String = "function " & fn & "()" & vbLf & "{" & vbLf
            For Each a As String In If(actions, New String() {})
                body &= vbTab & a & vbLf
            Next
            body &= "}"
            If Find(script, fn, start, open, close) Then
                newScript = script.Substring(0, start) & body & script.Substring(close + 1)
            Else
                newScript = script & If(script = "" OrElse script.EndsWith(vbLf), "", vbLf) & body & vbLf
            End If
        End Sub
    End Class

End Namespace
