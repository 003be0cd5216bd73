Imports System.Reflection
Imports LMWebCreatorCommon

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts HostApp's main window on a page in a new folder, as the README's start command does.</summary>
Public MustInherit Class HostTest
    Implements IDisposable

    Protected Folder As String = Path.Combine(Path.GetTempPath(), "renvodor-" & Guid.NewGuid().ToString("N"))
    Protected Host As HostApp.MainForm

    Protected Sub StartHost(Optional ByVal mobile As Boolean = False)
        Directory.CreateDirectory(Folder)
        CoreCtx.IsMobile = mobile
        Host = New HostApp.MainForm(Path.Combine(Folder, "page.txt"))
        Host.Show()
        Application.DoEvents()
    End Sub

    Protected ReadOnly Property Kernel As CLMKernel
        Get
            Return Host.Kernel
        End Get
    End Property

    Protected Function Img(ByVal obj As CLMObject) As RenvoDor.OBJImg
        Return DirectCast(obj.Manage, RenvoDor.OBJImg)
    End Function

    ''' <summary>A w x h picture in the page's folder.</summary>
    Protected Function WriteImage(ByVal name As String, ByVal w As Integer, ByVal h As Integer, Optional ByVal col As Color = Nothing) As String
        Dim file As String = Path.Combine(Folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using bmp As New Bitmap(w, h), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(If(col.IsEmpty, Color.SteelBlue, col))
            bmp.Save(file, If(name.EndsWith(".jpg"), Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png))
        End Using
        Return file
    End Function

    ''' <summary>The control of the image tab with this name.</summary>
    Protected Function Ctl(Of T As Control)(ByVal name As String) As T
        Return DirectCast(Host.m_UcElement.TabImage.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Types into a text box and presses a key in it.</summary>
    Protected Sub Key(ByVal box As TextBox, ByVal text As String, ByVal k As Keys)
        box.Text = text
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, New Object() {New KeyEventArgs(k)})
    End Sub

    ''' <summary>Draws the element as the canvas does, at its size, on white.</summary>
    Protected Function Render(ByVal obj As CLMObject) As Bitmap
        Dim bmp As New Bitmap(obj.w, obj.h)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            obj.Manage.Draw(g, 0, 0, obj.w, obj.h)
        End Using
        Return bmp
    End Function

    ''' <summary>Answers the next modal dialog of type T: fills it in, then closes it with OK.</summary>
    Protected Sub Answer(Of T As Form)(ByVal fill As Action(Of T))
        Dim timer As New Timer With {.Interval = 50}
        Dim seen As Integer = 0
        AddHandler timer.Tick, Sub()
                                   Dim dlg As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f IsNot Host AndAlso f.Visible)
                                   If dlg Is Nothing Then Exit Sub
                                   seen += 1
                                   If seen < 16 Then Exit Sub
                                   timer.Stop()
                                   Try
                                       fill(dlg)
                                   Catch ex As Exception
                                       Console.WriteLine(ex)
                                   End Try
                                   If dlg.Visible Then dlg.DialogResult = DialogResult.OK
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Answers the next open-file dialog with this file.</summary>
    Protected Sub AnswerFile(ByVal file As String)
        Answer(Of Form)(Sub(dlg)
                            Dim all As Control() = dlg.Controls.Cast(Of Control)().ToArray()
                            all.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.Text = "").Text = file
                            all.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                        End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Host IsNot Nothing Then Host.Close() : Host.Dispose()
        CoreCtx.IsMobile = False
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
