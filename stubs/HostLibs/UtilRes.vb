' Stand-in for the editor's bitmap and control library (LMUtilRes11) and its common helpers
' (LMWebCreatorCommon): the editor is not to be had, so these small versions do the same work.
Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices

Namespace LMUtilRes11

    ''' <summary>Holds a bitmap; inactive when no image could be had.</summary>
    Public Class CBmp
        Private m_bitmap As Bitmap

        Public Sub New()
        End Sub

        ''' <summary>Loads a local file; a URL or a missing file leaves it inactive.</summary>
        Public Sub New(ByVal file As String)
            m_bitmap = LoadBitmap(file)
        End Sub

        Public Sub New(ByVal w As Integer, ByVal h As Integer, ByVal format As PixelFormat)
            m_bitmap = New Bitmap(w, h, format)
        End Sub

        Private Shared Function LoadBitmap(ByVal file As String) As Bitmap
            If file Is Nothing OrElse LMWebCreatorCommon.GetFileLocation(file) <> 1 OrElse Not IO.File.Exists(file) Then Return Nothing
            Try
                Using ms As New MemoryStream(IO.File.ReadAllBytes(file)), img As New Bitmap(ms)
                    Return New Bitmap(img)
                End Using
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        Public ReadOnly Property Active As Boolean
            Get
                Return m_bitmap IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return If(m_bitmap Is Nothing, 0, m_bitmap.Width)
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return If(m_bitmap Is Nothing, 0, m_bitmap.Height)
            End Get
        End Property

        Public Sub Draw(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
            If m_bitmap IsNot Nothing Then g.DrawImage(m_bitmap, x, y, w, h)
        End Sub

        Public Function GetGraphics() As Graphics
            Return Graphics.FromImage(m_bitmap)
        End Function

        Public Sub Export(ByVal file As String, ByVal format As ImageFormat)
            Using fs As FileStream = IO.File.Create(file)
                m_bitmap.Save(fs, format)
            End Using
        End Sub

        Public Sub Clear()
            If m_bitmap IsNot Nothing Then m_bitmap.Dispose()
            m_bitmap = Nothing
        End Sub

        Public Function GetCopyBitmap() As Bitmap
            Return New Bitmap(m_bitmap)
        End Function

        Public Sub BitmapResize(ByVal w As Integer, ByVal h As Integer)
            If m_bitmap Is Nothing OrElse w <= 0 OrElse h <= 0 Then Exit Sub
            Dim resized As New Bitmap(m_bitmap, w, h)
            m_bitmap.Dispose()
            m_bitmap = resized
        End Sub

        ''' <summary>
        ''' A w x h image of the source with each mask's grey levels laid over it in the mask's
        ''' colour: white in the mask takes the whole colour (times its transparence), black none.
        ''' </summary>
        Public Sub ApplyMaskColor(ByVal w As Integer, ByVal h As Integer, ByVal masks() As CMask, ByVal source As String)
            If w <= 0 OrElse h <= 0 Then Exit Sub
            Dim result As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(result)
                Dim src As Bitmap = LoadBitmap(source)
                If src IsNot Nothing Then g.DrawImage(src, 0, 0, w, h) : src.Dispose()
            End Using
            For Each mask As CMask In masks
                Dim loaded As Bitmap = LoadBitmap(mask.filename)
                If loaded Is Nothing Then Continue For
                Using grey As New Bitmap(loaded, w, h)
                    loaded.Dispose()
                    For py As Integer = 0 To h - 1
                        For px As Integer = 0 To w - 1
                            Dim m As Color = grey.GetPixel(px, py)
                            Dim a As Double = (CInt(m.R) + m.G + m.B) / 765.0 * m.A / 255.0 * mask.maskcolor.transparence
                            If a <= 0 Then Continue For
                            Dim p As Color = result.GetPixel(px, py)
                            Dim pa As Double = p.A / 255.0
                            Dim oa As Double = a + pa * (1 - a)
                            result.SetPixel(px, py, Color.FromArgb(CInt(oa * 255),
                                CInt((mask.maskcolor.r * a + p.R * pa * (1 - a)) / oa),
                                CInt((mask.maskcolor.g * a + p.G * pa * (1 - a)) / oa),
                                CInt((mask.maskcolor.b * a + p.B * pa * (1 - a)) / oa)))
                        Next
                    Next
                End Using
            Next
            Clear()
            m_bitmap = result
        End Sub
    End Class

    Public Class CMask
        Public filename As String = ""
        Public maskcolor As New CMaskColor
    End Class

    Public Class CMaskColor
        Public name As String = ""
        Public r As Integer, g As Integer, b As Integer
        Public transparence As Double = 1
    End Class

    ''' <summary>A text box for a path (plain).</summary>
    Public Class LMPathBox
        Inherits TextBox
    End Class

    ''' <summary>A separator line (plain).</summary>
    Public Class LMShadowLine
        Inherits Label

        Public Sub New()
            BorderStyle = BorderStyle.Fixed3D
            AutoSize = False
            Height = 2
        End Sub
    End Class

End Namespace

Namespace LMWebCreatorCommon

    Public Class CoreCtx
        ''' <summary>True on the mobile edition.</summary>
        Public Shared IsMobile As Boolean
    End Class

    Public Module PathUtilities
        ''' <summary>The web image extensions, with the dot.</summary>
        Public validExtensions As New List(Of String) From {".jpg", ".jpeg", ".png", ".gif", ".bmp", ".svg", ".webp"}

        ''' <summary>1 for a local path, 4 for a UNC path, 2 for a URL.</summary>
        Public Function GetFileLocation(ByVal p As String) As Integer
            If p.Contains("://") Then Return 2
            If p.StartsWith("\\") OrElse p.StartsWith("//") Then Return 4
            Return 1
        End Function

        Public Function CompareBinary(ByVal a As String, ByVal b As String) As Boolean
            Return IO.File.ReadAllBytes(a).SequenceEqual(IO.File.ReadAllBytes(b))
        End Function

        ''' <summary>The Contains(key) of the editor's JSON values.</summary>
        <Extension()>
        Public Function Contains(ByVal json As LitJson.JsonData, ByVal key As String) As Boolean
            Return json.ContainsKey(key)
        End Function
    End Module

End Namespace
