' Stand-in for the editor's controls and dialogs that the image tab uses (LMWebCreatorKernelRes11).
' The editor is not to be had; each is a plain but working version.
Imports LMHypKernelWrp11

Namespace LMWebCreatorKernelRes11

    ''' <summary>The element's name and alt text.</summary>
    Public Class UCManageNameAndAlt
        Inherits UserControl
        Private m_kernel As CLMKernel
        Private m_obj As CLMObject
        Private WithEvents txtName As New TextBox With {.Location = New Point(60, 2), .Width = 200}
        Private WithEvents txtAlt As New TextBox With {.Location = New Point(60, 28), .Width = 200}

        Public Sub New()
            Controls.AddRange(New Control() {New Label With {.Text = "Name:", .Location = New Point(4, 5), .AutoSize = True}, txtName,
                              New Label With {.Text = "Alt text:", .Location = New Point(4, 31), .AutoSize = True}, txtAlt})
        End Sub

        Public Sub Init(ByVal kernel As CLMKernel, ByVal obj As CLMObject, ByVal presetName As String)
            m_kernel = kernel : m_obj = obj
            txtName.Text = obj.objectname
            txtAlt.Text = obj.alt
        End Sub

        Private Sub Fields_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtName.Leave, txtAlt.Leave
            If m_obj Is Nothing OrElse (txtName.Text = m_obj.objectname AndAlso txtAlt.Text = m_obj.alt) OrElse txtName.Text = "" Then Exit Sub
            m_kernel.PushUndoModifyObject(m_obj)
            m_obj.objectname = txtName.Text : m_obj.alt = txtAlt.Text
            m_kernel.ReflectPropertyChange(m_obj.objectname)
        End Sub
    End Class

    ''' <summary>A palette colour chooser: a choice raises SettingChanged; a palette edit raises BeginPaletteChanged, SettingChanged, EndPaletteChanged.</summary>
    Public Class UCLibColorCombo
        Inherits UserControl
        Private m_kernel As CLMKernel
        Private WithEvents cbo As New ComboBox With {.Width = 80}
        Private WithEvents btnPalette As New Button With {.Text = "...", .Width = 40}
        Private m_offset As Integer
        Public Property CheckBoxTrans As Boolean
        Public Property HideTrans As Boolean
        Public Property LabelOffsetX As Integer
        Public Property NoPalette As Boolean

        Public Event SettingChanged()
        Public Event BeginPaletteChanged()
        Public Event EndPaletteChanged()

        Public Sub New()
            Controls.AddRange(New Control() {New Label With {.Text = "Colour:", .Location = New Point(0, 4), .AutoSize = True}, cbo, btnPalette})
            ComboOffsetX = 64
        End Sub

        Public Property ComboOffsetX As Integer
            Get
                Return m_offset
            End Get
            Set(ByVal value As Integer)
                m_offset = value
                cbo.Location = New Point(value, 1)
                btnPalette.Location = New Point(value + cbo.Width + 4, 0)
            End Set
        End Property

        Public Property Couleur As String
            Get
                Return cbo.Text
            End Get
            Set(ByVal value As String)
                cbo.Text = value
            End Set
        End Property

        Public Sub Init(ByVal kernel As CLMKernel)
            m_kernel = kernel
            RefreshColors()
        End Sub

        Public Sub RefreshColors()
            Dim current As String = cbo.Text
            cbo.Items.Clear()
            If m_kernel IsNot Nothing Then cbo.Items.AddRange(m_kernel.Palette.Keys.ToArray())
            cbo.Text = current
        End Sub

        Private Sub cbo_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles cbo.SelectionChangeCommitted
            cbo.Text = CStr(cbo.SelectedItem)
            RaiseEvent SettingChanged()
        End Sub

        Private Sub btnPalette_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPalette.Click
            If m_kernel Is Nothing OrElse Not m_kernel.Palette.ContainsKey(Couleur) Then Exit Sub
            Using dlg As New ColorDialog With {.Color = m_kernel.Palette(Couleur)}
                If dlg.ShowDialog(Me) = DialogResult.OK Then EditPalette(Couleur, dlg.Color)
            End Using
        End Sub

        ''' <summary>Changes a palette colour: every element that uses it follows.</summary>
        Public Sub EditPalette(ByVal name As String, ByVal col As Color)
            RaiseEvent BeginPaletteChanged()
            m_kernel.Palette(name) = col
            RaiseEvent SettingChanged()
            RaiseEvent EndPaletteChanged()
        End Sub
    End Class

    ''' <summary>The open-file dialog for images.</summary>
    Public Class ClassOpenFile
        Public m_kernel As CLMKernel

        ''' <summary>The chosen file, or "" on cancel.</summary>
        Public Function GetImageFile(ByVal owner As IWin32Window, ByVal current As String, ByVal b As Boolean) As String
            Using dlg As New OpenFileDialog With {.Filter = "Images|*.png;*.jpg;*.jpeg;*.gif;*.bmp|All files|*.*", .InitialDirectory = m_kernel.ProjectPath}
                If dlg.ShowDialog(owner) <> DialogResult.OK Then Return ""
                Return dlg.FileName
            End Using
        End Function
    End Class

    ''' <summary>Base of the stand-in's dialogs: OK and Cancel buttons at the bottom.</summary>
    Public Class HostDialog
        Inherits Form

        Public Sub New()
            ClientSize = New Size(360, 240)
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(190, 206)}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(274, 206)}
            Controls.AddRange(New Control() {ok, cancel})
            AcceptButton = ok : CancelButton = cancel
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
        End Sub
    End Class

    Public Class FormURL
        Inherits HostDialog
        Public txtURL As New TextBox With {.Location = New Point(8, 30), .Width = 340}

        Public Sub New(ByVal kernel As CLMKernel)
            Text = "Image URL"
            Controls.AddRange(New Control() {New Label With {.Text = "URL of the image:", .Location = New Point(8, 8), .AutoSize = True}, txtURL})
        End Sub
    End Class

    ''' <summary>Picks an image from the project's library folder; NAME.maskN.EXT files beside it are its masks, coloured GlobalColorN.</summary>
    Public Class FormSelectImage
        Inherits HostDialog

        Public Class Mask
            Public Filename As String
            Public Color As String
        End Class

        Public Class ImageSelect
            Public Filename As String
            ''' <summary>1-based, of Mask.</summary>
            Public Masks As New Collection
        End Class

        Public m_ImageSelect As ImageSelect
        Public lstImages As New ListBox With {.Location = New Point(8, 8), .Size = New Size(340, 190)}
        Private m_folder As String

        Public Sub New(ByVal kernel As CLMKernel)
            Text = "Image library"
            Controls.Add(lstImages)
            m_folder = Path.Combine(kernel.ProjectPath, "library")
            If Directory.Exists(m_folder) Then
                lstImages.Items.AddRange(Directory.GetFiles(m_folder).Select(Function(f) Path.GetFileName(f)).
                    Where(Function(f) Not f.Contains(".mask")).OrderBy(Function(f) f).ToArray())
            End If
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK AndAlso lstImages.SelectedItem IsNot Nothing Then
                Dim file As String = CStr(lstImages.SelectedItem)
                m_ImageSelect = New ImageSelect With {.Filename = Path.Combine(m_folder, file)}
                Dim n As Integer = 1
                Dim maskFile As String = Path.Combine(m_folder, Path.GetFileNameWithoutExtension(file) & ".mask1" & Path.GetExtension(file))
                While IO.File.Exists(maskFile)
                    m_ImageSelect.Masks.Add(New Mask With {.Filename = maskFile, .Color = "GlobalColor" & n})
                    n += 1
                    maskFile = Path.Combine(m_folder, Path.GetFileNameWithoutExtension(file) & ".mask" & n & Path.GetExtension(file))
                End While
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    ''' <summary>The mask list of an image: its source and each mask's colour and file.</summary>
    Public Class FormMaskAdmin
        Inherits HostDialog
        Private m_kernel As CLMKernel
        Private m_masks As New List(Of String())
        Private txtSource As New TextBox With {.Location = New Point(70, 8), .Width = 280}
        Private lstMasks As New ListBox With {.Location = New Point(8, 36), .Size = New Size(340, 130)}
        Private WithEvents btnAdd As New Button With {.Text = "Add...", .Location = New Point(8, 172)}
        Private WithEvents btnRemove As New Button With {.Text = "Remove", .Location = New Point(92, 172)}

        Public Sub New()
            Text = "Masks"
            Controls.AddRange(New Control() {New Label With {.Text = "Source:", .Location = New Point(8, 11), .AutoSize = True}, txtSource, lstMasks, btnAdd, btnRemove})
        End Sub

        Public Sub Init(ByVal kernel As CLMKernel)
            m_kernel = kernel
        End Sub

        Public Property Source As String
            Get
                Return txtSource.Text
            End Get
            Set(ByVal value As String)
                txtSource.Text = value
            End Set
        End Property

        Public Sub PushMask(ByVal color As String, ByVal file As String)
            m_masks.Add(New String() {color, file})
            lstMasks.Items.Add(color & "  " & file)
        End Sub

        Public Function GetMaskCount() As Integer
            Return m_masks.Count
        End Function

        Public Sub GetMask(ByVal i As Integer, ByRef color As String, ByRef file As String)
            color = m_masks(i)(0) : file = m_masks(i)(1)
        End Sub

        Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
            Dim file As String = New ClassOpenFile With {.m_kernel = m_kernel}.GetImageFile(Me, "", True)
            If file <> "" Then PushMask("GlobalColor" & (m_masks.Count + 1), file)
        End Sub

        Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
            If lstMasks.SelectedIndex < 0 Then Exit Sub
            m_masks.RemoveAt(lstMasks.SelectedIndex)
            lstMasks.Items.RemoveAt(lstMasks.SelectedIndex)
        End Sub
    End Class

    ''' <summary>The Position tab: X, Y, W, H fields that move and size the element.</summary>
    Public Class LMTabPosition
        Inherits UserControl
        Public m_propWsurH As Double = 1
        Public m_proportionnal As Boolean
        Private m_obj As CLMObject
        Public txtX As New TextBox, txtY As New TextBox, txtW As New TextBox, txtH As New TextBox

        ''' <summary>Raised when a field is committed (Enter or leaving it), with the box asked for.</summary>
        Public Event BoxEdited(ByVal obj As CLMObject, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)

        Public Sub New()
            Dim i As Integer = 0
            For Each pair In {("X", txtX), ("Y", txtY), ("W", txtW), ("H", txtH)}
                Controls.Add(New Label With {.Text = pair.Item1 & ":", .Location = New Point(4, 7 + i * 26), .AutoSize = True})
                pair.Item2.Location = New Point(30, 4 + i * 26) : pair.Item2.Width = 70
                AddHandler pair.Item2.KeyUp, Sub(s, e) If e.KeyCode = Keys.Enter Then Commit(s)
                AddHandler pair.Item2.Leave, Sub(s, e) Commit(s)
                Controls.Add(pair.Item2)
                i += 1
            Next
        End Sub

        Public Sub InitTP(ByVal obj As CLMObject, ByVal bX As Boolean, ByVal bY As Boolean, ByVal bW As Boolean, ByVal bFullWidth As Boolean, ByVal bH As Boolean,
                          ByVal bAnchors As Boolean, ByVal bMargins As Boolean, ByVal bPaddings As Boolean, ByVal bFloating As Boolean,
                          Optional ByVal bProportional As Boolean = False, Optional ByVal prop As Double = 1)
            m_obj = obj
            m_proportionnal = bProportional
            m_propWsurH = prop
            txtX.Enabled = bX : txtY.Enabled = bY : txtW.Enabled = bW : txtH.Enabled = bH
            RefreshFields()
        End Sub

        Public Sub RefreshFields()
            If m_obj Is Nothing Then Exit Sub
            txtX.Text = m_obj.x : txtY.Text = m_obj.y : txtW.Text = m_obj.w : txtH.Text = m_obj.h
        End Sub

        Private Sub Commit(ByVal field As Object)
            Dim x, y, w, h As Integer
            If m_obj Is Nothing OrElse Not (Integer.TryParse(txtX.Text, x) And Integer.TryParse(txtY.Text, y) And
                                           Integer.TryParse(txtW.Text, w) And Integer.TryParse(txtH.Text, h)) Then RefreshFields() : Exit Sub
            If x = m_obj.x AndAlso y = m_obj.y AndAlso w = m_obj.w AndAlso h = m_obj.h Then Exit Sub
            If m_proportionnal AndAlso m_propWsurH > 0 Then
                If field Is txtW Then h = CInt(w / m_propWsurH)
                If field Is txtH Then w = CInt(h * m_propWsurH)
            End If
            RaiseEvent BoxEdited(m_obj, x, y, w, h)
            RefreshFields()
        End Sub
    End Class

End Namespace
