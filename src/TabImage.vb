' Edits the properties of one image object in a page editor: its source file or URL, colour masks,
' keep-aspect sizing, expand-on-click popup size, border, shadow, whether it can hold children,
' and the mobile output size. The constructor binds the OBJImg model and its CLMObject wrapper and
' gets the kernel from the wrapper. Init fills the controls once and then sets m_blnInitDone;
' Reset does the same for a new object. Most editing handlers check that flag, so loading values
' into controls is not recorded as an edit. Handlers bound with Handles clauses push an undo entry
' before writing OBJImg fields, then ask the kernel to reflect the change. Mask and border colour
' edits also regenerate the image, unless CanRegenerate has been cleared during a palette change
' or a refresh.
Imports LMUtilRes11.VBHelpers
Imports LMWebCreatorKernelRes11.VBHelpers
Imports LMUtilRes11
Imports LMWebCreatorCommon
Imports LMWebCreatorKernelRes11
Imports LMHypKernelWrp11

Public Class TabImage

    ''' <summary>
    ''' Image model being edited; replaced by Reset, and read and written by every handler below.
    ''' </summary>
    Public m_img As OBJImg
    ''' <summary>
    ''' Editor wrapper of the same object; its objectname identifies the object in kernel
    ''' notifications, and its w/h are resized by the keep-aspect logic.
    ''' </summary>
    Public m_objwrp As CLMObject
    ''' <summary>
    ''' Kernel taken from the wrapper in the constructor; Reset keeps it, so a new object passed to
    ''' Reset is assumed to share this kernel.
    ''' </summary>
    Public m_kernel As CLMKernel
    'balisesetlang
    Public lang As String
    ''' <summary>
    ''' Second part of the application language tag, after the hyphen.
    ''' </summary>
    Public slang As String
    '/balisesetlang

    Dim m_blnInitDone As Boolean = False
    Dim OpenFile As New ClassOpenFile
    ''' <summary>
    ''' Cleared while mask colours are pushed into the combos or while a palette change is in
    ''' progress, so SettingChanged handlers skip ReGenerate; the matching EndPaletteChanged
    ''' restores it and regenerates once.
    ''' </summary>
    Dim CanRegenerate As Boolean = True

    ''' <summary>
    ''' Takes the model and its wrapper, splits the application language into lang and slang, builds
    ''' the controls, and applies kernel initialisation to them; Init must still be called to fill
    ''' in values.
    ''' </summary>
    Public Sub New(objmanage As OBJImg, ByVal obj As CLMObject)
        MyBase.New()
        m_img = objmanage
        m_objwrp = obj
        m_objwrp.GetKernel(m_kernel)
        Dim sTmp As String
        m_kernel.GetAppliactionLanguage(sTmp)
        ' The language tag must contain a hyphen, since the second element is read
        ' unconditionally; for example "fr-FR" gives lang "fr" and slang "FR".
        Dim sTmps() As String = sTmp.Split("-")
        lang = sTmps(0)
        slang = sTmps(1)
        InitializeComponent()
        butMask.Visible = True
        ' Outside the mobile context the name-and-alt control is hidden; in the mobile context it
        ' keeps its designer visibility.
        If Not CoreCtx.IsMobile Then

            UcManageNameAndAlt1.Visible = False

        Else


        End If
        ' Runs after InitializeComponent so that every designer-created control exists when the
        ' kernel initialises it.
        LMInitControls(Me.Controls, m_kernel)


    End Sub

    ''' <summary>
    ''' Copies model values into the controls. The colour combos are initialised only while
    ''' m_blnInitDone is still false, which happens on the first call from Init or Reset; later
    ''' calls from button handlers only refresh the values.
    ''' </summary>
    Private Sub FillImageTab()

        If Not m_blnInitDone Then
            Me.UcLibColorCombo1.Init(m_kernel)
            Me.UcLibColorCombo2.Init(m_kernel)
            Me.UcLibColorBorder.Init(m_kernel)
            Me.UcLibColorCombo1.Visible = False
            Me.UcLibColorCombo2.Visible = False
            Me.UcLibColorBorder.Visible = True
        End If
        txtFilename.Text = m_img.Filename
        ' Keep-aspect maps to two different model fields: in the mobile context it is the MAXWIDTH
        ' sizing mode, otherwise it is m_keepratio being non-zero.
        If CoreCtx.IsMobile Then
            chkKeepAspect.Checked = m_img.m_imageSizing = OBJImg.IMAGE_SIZING.MAXWIDTH
        Else
            chkKeepAspect.Checked = m_img.m_keepratio <> 0
        End If
        chkExpandOnClick.Checked = m_img.m_expandonclick
        TextExpWidth.Text = m_img.m_PopupW
        TextExpHeight.Text = m_img.m_PopupH
        panelExpandOnClick.Enabled = chkExpandOnClick.Checked
        ComboBorderLineStyle.SelectedIndex = m_img.m_border_style
        TextBorderThickness.Text = m_img.m_border_thickness
        UcLibColorBorder.Couleur = m_img.m_border_color
        ' Border style index 0 disables the thickness and colour panel;
        ' ComboBorderLineStyle_SelectedIndexChanged applies the same rule.
        If m_img.m_border_style = 0 Then
            PanelBorder.Enabled = False
        Else
            PanelBorder.Enabled = True
        End If

        CheckBorderRadius.Checked = m_img.m_border_radius_check
        CheckShadow.Checked = m_img.m_shadow_check

        ' The can-be-parent option can only be changed while the object has no children;
        ' chkCanBeParent_CheckedChanged checks the same condition again.
        If m_img.m_objectwrp.ChildCount() = 0 Then
            chkCanBeParent.Enabled = True
        Else
            chkCanBeParent.Enabled = False
        End If
        chkCanBeParent.Checked = m_img.m_objectwrp.IsCanBeParent
        ' The combo index is the enum value, so the combo items must stay in the same order as
        ' IMAGE_OUTPUT_SIZE.
        ComboBoxOutputSize.SelectedIndex = CType(m_img.m_imgOutputSize, Integer)
        Dim lw, lh As Integer
        m_img.GetDefaultWH(lw, lh)
        ' Suppresses regeneration while UpdateMaskColors sets combo colours, so any SettingChanged
        ' raised by that refresh does not rebuild the image.
        CanRegenerate = False
        UpdateMaskColors()
        CanRegenerate = True
    End Sub

    ''' <summary>
    ''' Asks the kernel to redraw the object after a property change; it does not regenerate the
    ''' image itself.
    ''' </summary>
    Private Sub UpdatePreview()
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
    End Sub

    ''' <summary>
    ''' Runs only once per bound object; the guard makes repeated calls cheap, and Reset clears the
    ''' flag to force a refill.
    ''' </summary>
    Public Sub Init()
        If m_blnInitDone Then Exit Sub
        OpenFile.m_kernel = m_kernel
        ' Must run before FillImageTab because it also happens while m_blnInitDone is false.
        UcManageNameAndAlt1.Init(m_kernel, m_objwrp, m_img.GetPresetName)
        FillImageTab()
        If CoreCtx.IsMobile Then
            Me.Panel4.Visible = False
            Me.chkKeepAspect.Visible = True
            Me.chkExpandOnClick.Visible = False
            Me.panBorderParamsWC.Visible = False
            Me.chkCanBeParent.Visible = True
        End If
        ' The output-size panel exists only for the mobile context; the other mobile-only layout
        ' changes above are applied only there and are not undone otherwise.
        PanelOutputSize.Visible = CoreCtx.IsMobile
        m_blnInitDone = True
    End Sub

    ''' <summary>
    ''' Rebinds the tab to another image object and reruns the full Init, including the colour combo
    ''' initialisation.
    ''' </summary>
    Public Sub Reset(ByVal objmanage As OBJImg, ByVal obj As CLMObject)
        m_blnInitDone = False
        m_img = objmanage
        m_objwrp = obj
        Init()
    End Sub

    ''' <summary>
    ''' Picks an image from the library dialog. If the chosen image has masks, the model switches to
    ''' mask mode: the filename is cleared, the source is stored, and one CMask is built per mask.
    ''' Otherwise the filename is set directly. The object is then resized, the position tab ratio
    ''' updated, the image regenerated and the tab refreshed.
    ''' </summary>
    Private Sub btnSelFromLib_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelFromLib.Click

        Dim Rect As Rectangle
        Dim i As Integer
        Dim nMaskCount As Integer

        Dim fImgSel As New FormSelectImage(m_kernel)
        ' The first open form is the owner of the modal dialog. It is released once closed; its
        ' result and selection are still read below.
        Dim frm As Form = Application.OpenForms(0)
        fImgSel.ShowDialog(frm)
        fImgSel.Dispose()
        ' Cancel or no selection returns before the undo push, so an aborted pick leaves no undo
        ' entry.
        If fImgSel.DialogResult <> Windows.Forms.DialogResult.OK Then Exit Sub
        If fImgSel.m_ImageSelect Is Nothing Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp)

        nMaskCount = fImgSel.m_ImageSelect.Masks.Count()
        If (nMaskCount > 0) Then
            m_img.Filename = ""
            m_img.m_masks = Nothing
            m_img.m_srcfilename = fImgSel.m_ImageSelect.Filename
            ' Masks from the dialog are read with 1-based indexes and stored 0-based; for example
            ' 2 masks give m_masks(0..1) from Masks(1) and Masks(2).
            ReDim m_img.m_masks(nMaskCount - 1)
            For i = 1 To nMaskCount
                Dim mask As FormSelectImage.Mask = DirectCast(fImgSel.m_ImageSelect.Masks(i), FormSelectImage.Mask)
                m_img.m_masks(i - 1) = New CMask
                m_img.m_masks(i - 1).filename = mask.Filename
                m_img.m_masks(i - 1).maskcolor.name = mask.Color
            Next
        Else
            m_img.Filename = fImgSel.m_ImageSelect.Filename
        End If

        txtFilename.Text = m_img.Filename
        ' m_keepratio is 1 when keep-aspect is on (see chkKeepAspect_CheckedChanged); in that case
        ' the box is shrunk or grown to the image's best-fit rectangle within the current size.
        If ((m_img.m_keepratio = 1) And Not CoreCtx.IsMobile) Then
            m_img.GetBmpBestFitRect(m_objwrp.w, m_objwrp.h, Rect)
            m_objwrp.w = Rect.Width
            m_objwrp.h = Rect.Height
            m_kernel.ReflectSizeChange(m_objwrp.objectname)
        End If

        'mise a jour de la proprieteWsurh
        Dim TP As TabPage = GetTabPage()
        Dim TabPos As LMTabPosition = TP.Controls(0)
        TabPos.m_propWsurH = m_img.GetProp

        m_img.ReGenerate()
        FillImageTab()

        UpdateMaskColors()
        UpdatePreview()

    End Sub
  
    ''' <summary>
    ''' Places the object at the kernel's default position with the image's default size, then
    ''' adjusts it to the best-fit rectangle and notifies the kernel.
    ''' </summary>
    Private Sub UpdateSizeTabGeneral()
        Dim lw, lh As Integer
        m_img.GetDefaultWH(lw, lh)
        Dim lCl, lCt As Integer
        m_kernel.GetDefaultPosition(lCl, lCt, lw, lh)
        m_objwrp.x = lCl
        m_objwrp.y = lCt
        m_objwrp.w = lw
        m_objwrp.h = lh
        Dim Rect As Rectangle

        Dim w As Integer = m_objwrp.w
        Dim h As Integer = m_objwrp.h
        m_img.GetBmpBestFitRect(w, h, Rect)
        ' Only a differing best-fit rectangle overwrites the size; the kernel is notified either
        ' way.
        If (Not (w = Rect.Width) Or Not (h = Rect.Height)) Then
            m_objwrp.w = Rect.Width
            m_objwrp.h = Rect.Height
        End If
        m_kernel.ReflectSizeChange(m_objwrp.objectname)
    End Sub

    ''' <summary>
    ''' Reaches the position tab page through late binding on the first open form, which must expose
    ''' m_UcElement.TabPosition; its first control is expected to be an LMTabPosition.
    ''' </summary>
    Private Function GetTabPage() As TabPage
        Dim frm As Object = Application.OpenForms(0)
        Return frm.m_UcElement.TabPosition
    End Function

    ''' <summary>
    ''' Chooses a local image file. An empty result or an unchanged name ends the handler without an
    ''' undo entry. Otherwise it follows the same resize, ratio and refresh steps as the library
    ''' pick, but does not clear masks or call ReGenerate.
    ''' </summary>
    Public Sub butFNSelUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butFNSelUp.Click

        Dim Rect As Rectangle
        Dim sfilename As String = OpenFile.GetImageFile(Me, txtFilename.Text, True)
        If sfilename = "" Then Exit Sub
        If (sfilename = txtFilename.Text) Then Exit Sub


        m_kernel.PushUndoModifyObject(m_objwrp)
        Me.txtFilename.Text = sfilename
        m_img.Filename = txtFilename.Text


        If ((m_img.m_keepratio = 1) And Not CoreCtx.IsMobile) Then
            m_img.GetBmpBestFitRect(m_objwrp.w, m_objwrp.h, Rect)
            m_objwrp.w = Rect.Width
            m_objwrp.h = Rect.Height
            m_kernel.ReflectSizeChange(m_objwrp.objectname)
        End If

        Dim TP As TabPage = GetTabPage()
        Dim TabPos As LMTabPosition = TP.Controls(0)
        TabPos.m_propWsurH = m_img.GetProp

        FillImageTab()

        UpdateMaskColors()
        UpdatePreview()

    End Sub

    ''' <summary>
    ''' Toggles aspect keeping. In the mobile context this switches the sizing mode between MAXWIDTH
    ''' and STRETCH. Otherwise it sets m_keepratio, fits the box to the image when turned on, and
    ''' passes the proportional flag and ratio to the position tab.
    ''' </summary>
    Private Sub chkKeepAspect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkKeepAspect.CheckedChanged

        If Not m_blnInitDone Then Exit Sub
        m_kernel.PushUndoModifyObject(m_objwrp)
        If CoreCtx.IsMobile Then
            If chkKeepAspect.Checked Then
                m_img.m_imageSizing = OBJImg.IMAGE_SIZING.MAXWIDTH
            Else
                m_img.m_imageSizing = OBJImg.IMAGE_SIZING.STRETCH
            End If
        Else
            Dim Rect As Rectangle
            ' Converting Boolean True to Integer gives -1, so negating it stores 1 for checked and
            ' 0 for unchecked.
            m_img.m_keepratio = -CType(chkKeepAspect.Checked, Integer)

            If (m_img.m_keepratio = 1) Then
                Dim w As Integer = m_objwrp.w
                Dim h As Integer = m_objwrp.h
                m_img.GetBmpBestFitRect(w, h, Rect)
                If (Not (w = Rect.Width) Or Not (h = Rect.Height)) Then
                    m_objwrp.w = Rect.Width
                    m_objwrp.h = Rect.Height
                End If
            End If

            Dim TP As TabPage = GetTabPage()
            Dim TabPos As LMTabPosition = TP.Controls(0)
            TabPos.m_proportionnal = chkKeepAspect.Checked
            TabPos.m_propWsurH = m_img.GetProp
           
        End If

        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        ' Both notifications are sent because the box size may have changed as well as the
        ' property; floating boxes are laid out again because a size change can move them.
        m_kernel.ReflectSizeChange(m_objwrp.objectname)

        If m_objwrp.floating <> 0 Then
            m_kernel.PlaceFloatingBoxs()
        End If

    End Sub
    ''' <summary>
    ''' Opens the mask editor preloaded with the current source and masks. On OK it clears the
    ''' filename, replaces the whole mask array with the dialog's list, regenerates the image and
    ''' refreshes the preview and colour combos. Cancel changes nothing and pushes no undo entry.
    ''' </summary>
    Private Sub butMask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butMask.Click
        Dim i As Integer
        Dim fMaskAdmin As New FormMaskAdmin()
        fMaskAdmin.Init(m_kernel)
        fMaskAdmin.Source = m_img.m_srcfilename
        Dim nMaskCount = m_img.m_masks.Count()
        For i = 0 To nMaskCount - 1
            Dim imgFile As String = m_img.m_masks(i).filename
            Dim color As String = m_img.m_masks(i).maskcolor.name
            fMaskAdmin.PushMask(color, imgFile)
        Next
        Dim frm As Form = Application.OpenForms(0)
        fMaskAdmin.ShowDialog(frm)
        If fMaskAdmin.DialogResult = Windows.Forms.DialogResult.OK Then
            m_kernel.PushUndoModifyObject(m_objwrp)
            m_img.m_filename = ""
            m_img.m_srcfilename = fMaskAdmin.Source
            ReDim m_img.m_masks(fMaskAdmin.GetMaskCount() - 1)
            For i = 0 To fMaskAdmin.GetMaskCount() - 1
                Dim strColor As String, strImageFile As String
                fMaskAdmin.GetMask(i, strColor, strImageFile)
                Dim mask As CMask = New CMask
                mask.filename = strImageFile
                mask.maskcolor.name = strColor
                m_img.m_masks(i) = mask
            Next
            m_img.ReGenerate()
            txtFilename.Text = m_img.Filename
            UpdatePreview()
            UpdateMaskColors()
        End If
        ' Disposed only after the dialog's masks have been read back.
        fMaskAdmin.Dispose()
    End Sub
    ''' <summary>
    ''' Only the first two masks have colour combos: mask 0 feeds combo 1 and mask 1 feeds combo 2,
    ''' and further masks are ignored here. With 1 mask combo 2 is hidden; with 0 masks both combos
    ''' and the panel are hidden.
    ''' </summary>
    Private Sub UpdateMaskColors()
        Dim nMaskCount As Integer = m_img.m_masks.Count()
        If nMaskCount = 0 Then Me.UcLibColorCombo1.Visible = False
        If nMaskCount < 2 Then Me.UcLibColorCombo2.Visible = False
        If nMaskCount = 0 Then panMaskColors.Visible = False Else panMaskColors.Visible = True
        Dim i As Integer
        For i = 0 To nMaskCount - 1
            Dim color As String = m_img.m_masks(i).maskcolor.name
            Select Case i
                Case 0
                    UcLibColorCombo1.Couleur = color
                    UcLibColorCombo1.Visible = True
                Case 1
                    UcLibColorCombo2.Couleur = color
                    UcLibColorCombo2.Visible = True
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Replaces the colour of mask 0. The array is rebuilt with new CMask objects, copying every
    ''' filename and colour and substituting index 0; for example masks {a:red, b:blue} with combo
    ''' blue become {a:blue, b:blue}.
    ''' </summary>
    Private Sub UcLibColorCombo1_SettingChanged() Handles UcLibColorCombo1.SettingChanged
        If (Not m_blnInitDone) Then Exit Sub
        m_kernel.PushUndoModifyObject(m_objwrp)
        Dim nMaskCount As Integer = m_img.m_masks.Count()
        If nMaskCount = 0 Then Exit Sub
        Dim filename() As String = New String(nMaskCount - 1) {}
        Dim color() As String = New String(nMaskCount - 1) {}
        For i As Integer = 0 To nMaskCount - 1
            filename(i) = m_img.m_masks(i).filename
            color(i) = m_img.m_masks(i).maskcolor.name
        Next
        color(0) = UcLibColorCombo1.Couleur()
        ReDim m_img.m_masks(nMaskCount - 1)
        For i As Integer = 0 To nMaskCount - 1
            Dim mask As CMask = New CMask
            mask.filename = filename(i)
            mask.maskcolor.name = color(i)
            m_img.m_masks(i) = mask
        Next
        UpdateMaskColors()
        If (CanRegenerate) Then m_img.ReGenerate()
        UpdatePreview()
    End Sub
    ''' <summary>
    ''' Same as the first combo handler but for mask 1; it requires at least two masks.
    ''' </summary>
    Private Sub UcLibColorCombo2_SettingChanged() Handles UcLibColorCombo2.SettingChanged
        If (Not m_blnInitDone) Then Exit Sub
        m_kernel.PushUndoModifyObject(m_objwrp)
        Dim nMaskCount As Integer = m_img.m_masks.Count()
        If nMaskCount < 2 Then Exit Sub
        Dim filename() As String = New String(nMaskCount - 1) {}
        Dim color() As String = New String(nMaskCount - 1) {}
        For i As Integer = 0 To nMaskCount - 1
            filename(i) = m_img.m_masks(i).filename
            color(i) = m_img.m_masks(i).maskcolor.name
        Next
        color(1) = UcLibColorCombo2.Couleur()
        ReDim m_img.m_masks(nMaskCount - 1)
        For i As Integer = 0 To nMaskCount - 1
            Dim mask As CMask = New CMask
            mask.filename = filename(i)
            mask.maskcolor.name = color(i)
            m_img.m_masks(i) = mask
        Next
        UpdateMaskColors()
        If (CanRegenerate) Then m_img.ReGenerate()
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Writes the border colour and regenerates unless a palette change is in progress.
    ''' </summary>
    Private Sub UcLibColorBorder_SettingChanged() Handles UcLibColorBorder.SettingChanged
        If (Not m_blnInitDone) Then Exit Sub
        m_kernel.PushUndoModifyObject(m_objwrp)
        m_img.m_border_color = UcLibColorBorder.Couleur
        If (CanRegenerate) Then m_img.ReGenerate()
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' At the start of a palette edit, regeneration is paused and the other combo's colour list is
    ''' refreshed.
    ''' </summary>
    Private Sub UcLibColorCombo1_BeginPaletteChanged() Handles UcLibColorCombo1.BeginPaletteChanged
        CanRegenerate = False
        UcLibColorCombo2.RefreshColors()
    End Sub
    Private Sub UcLibColorCombo2_BeginPaletteChanged() Handles UcLibColorCombo2.BeginPaletteChanged
        CanRegenerate = False
        UcLibColorCombo1.RefreshColors()
    End Sub
    Private Sub UcLibColorBorder_BeginPaletteChanged() Handles UcLibColorBorder.BeginPaletteChanged
        CanRegenerate = False
        UcLibColorBorder.RefreshColors()
    End Sub

    ''' <summary>
    ''' At the end of a palette edit, regeneration is resumed and the image is rebuilt once for all
    ''' colour changes made during the edit.
    ''' </summary>
    Private Sub UcLibColorCombo1_EndPaletteChanged() Handles UcLibColorCombo1.EndPaletteChanged
        CanRegenerate = True
        m_img.ReGenerate()
    End Sub
    Private Sub UcLibColorCombo2_EndPaletteChanged() Handles UcLibColorCombo2.EndPaletteChanged
        CanRegenerate = True
        m_img.ReGenerate()
    End Sub

    Private Sub UcLibColorBorder_EndPaletteChanged() Handles UcLibColorBorder.EndPaletteChanged
        CanRegenerate = True
        m_img.ReGenerate()
    End Sub

    ''' <summary>
    ''' Sets the image from a URL. The current name is prefilled only if it contains no backslash.
    ''' An empty or unchanged URL exits, and the Using block still disposes the form.
    ''' </summary>
    Private Sub butUrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butUrl.Click
        Using fUrl As New FormURL(m_kernel)

            If txtFilename.Text.IndexOf("\") = -1 Then
                fUrl.txtURL.Text = txtFilename.Text
            End If
            Dim frm As Form = Application.OpenForms(0)
            fUrl.ShowDialog(frm)
            If fUrl.DialogResult = Windows.Forms.DialogResult.OK Then
                Dim u As String
                u = fUrl.txtURL.Text
                If (u = "") Then Exit Sub
                If (u = txtFilename.Text) Then Exit Sub
                m_kernel.PushUndoModifyObject(m_objwrp)
                m_img.Filename = u
                FillImageTab()
                UpdatePreview()
            End If
        End Using

    End Sub

    Private Sub CheckBorderRadius_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBorderRadius.CheckedChanged
        If (Not m_blnInitDone) Then Exit Sub
        m_kernel.PushUndoModifyObject(m_objwrp)
        m_img.m_border_radius_check = CheckBorderRadius.Checked
        UpdatePreview()
    End Sub

    Private Sub CheckShadow_CheckedChanged(sender As Object, e As EventArgs) Handles CheckShadow.CheckedChanged
        If (Not m_blnInitDone) Then Exit Sub
        m_kernel.PushUndoModifyObject(m_objwrp)
        m_img.m_shadow_check = CheckShadow.Checked
        UpdatePreview()
    End Sub


    ''' <summary>
    ''' Enter commits through the LostFocus handler; Escape restores the model value and puts the
    ''' caret at the end.
    ''' </summary>
    Private Sub TextExpWidth_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextExpWidth.KeyUp
        If e.KeyCode = Keys.Enter Then
            TextExpWidth_LostFocus(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.Escape Then
            TextExpWidth.Text = m_img.m_PopupW
            TextExpWidth.SelectionStart = TextExpWidth.Text.Length
        End If
    End Sub

    ''' <summary>
    ''' Commits the popup width. Non-numeric text throws in CInt and is swallowed, leaving the model
    ''' unchanged. With keep-aspect on, the height is derived from the object's ratio and truncated;
    ''' for example width 400 on a 200x100 object gives 400/200*100 = 200.
    ''' </summary>
    Private Sub TextExpWidth_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextExpWidth.LostFocus
        Try
            If (m_img.m_PopupW = CInt(TextExpWidth.Text)) Then Exit Sub
            m_kernel.PushUndoModifyObject(m_objwrp)
            m_img.m_PopupW = CInt(TextExpWidth.Text)
            If chkKeepAspect.Checked Then
                Dim w As Integer = CInt(TextExpWidth.Text)
                TextExpHeight.Text = Int(CDbl(w) / CDbl(m_objwrp.w) * CDbl(m_objwrp.h))
                m_img.m_PopupH = CInt(TextExpHeight.Text)
            End If
        Catch

        End Try
    End Sub

    Private Sub TextExpHeight_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextExpHeight.KeyUp
        If e.KeyCode = Keys.Enter Then
            TextExpHeight_LostFocus(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.Escape Then
            TextExpHeight.Text = m_img.m_PopupH
            TextExpHeight.SelectionStart = TextExpHeight.Text.Length
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the width commit: a 150 height on a 200x100 object gives width 150/100*200 = 300.
    ''' </summary>
    Private Sub TextExpHeight_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextExpHeight.LostFocus
        Try
            If (m_img.m_PopupH = CInt(TextExpHeight.Text)) Then Exit Sub
            m_kernel.PushUndoModifyObject(m_objwrp)
            m_img.m_PopupH = CInt(TextExpHeight.Text)
            If chkKeepAspect.Checked Then
                Dim h As Integer = CInt(TextExpHeight.Text)
                TextExpWidth.Text = Int(CDbl(h) / CDbl(m_objwrp.h) * CDbl(m_objwrp.w))
                m_img.m_PopupW = CInt(TextExpWidth.Text)
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Enables the popup size fields with the checkbox and calls ExpandPopupSyncroJavscript on the
    ''' model, then reports a size change rather than a property change.
    ''' </summary>
    Private Sub chkExpandOnClick_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkExpandOnClick.CheckedChanged
        If (Not m_blnInitDone) Then Exit Sub
        panelExpandOnClick.Enabled = chkExpandOnClick.Checked
        m_kernel.PushUndoModifyObject(m_objwrp)
        m_img.m_expandonclick = chkExpandOnClick.Checked
        m_img.ExpandPopupSyncroJavscript()
        m_kernel.ReflectSizeChange(m_objwrp.objectname)
    End Sub

    Private Sub ComboBorderLineStyle_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBorderLineStyle.SelectedIndexChanged
        If (Not m_blnInitDone) Then Exit Sub
        m_kernel.PushUndoModifyObject(m_objwrp)
        m_img.m_border_style = ComboBorderLineStyle.SelectedIndex
        If m_img.m_border_style = 0 Then
            PanelBorder.Enabled = False
        Else
            PanelBorder.Enabled = True
        End If
        UpdatePreview()
    End Sub
    Private Sub TextBorderThickness_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBorderThickness.KeyUp
        If e.KeyCode = Keys.Enter Then
            TextBorderThickness_LostFocus(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.Escape Then
            TextBorderThickness.Text = m_img.m_border_thickness
            TextBorderThickness.SelectionStart = TextBorderThickness.Text.Length
        End If
    End Sub
    ''' <summary>
    ''' Commits the border thickness. An unchanged value returns before the undo push, and
    ''' non-numeric text is ignored by the empty Catch.
    ''' </summary>
    Private Sub TextBorderThickness_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBorderThickness.LostFocus
        Try
            If (m_img.m_border_thickness = CInt(TextBorderThickness.Text)) Then Exit Sub
            m_kernel.PushUndoModifyObject(m_objwrp)
            m_img.m_border_thickness = CInt(TextBorderThickness.Text)
            UpdatePreview()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Sets a fixed sizing mode and reports both a property and a size change; this handler and the
    ''' other sizing-mode handlers below are not bound by a Handles clause, check no init flag and
    ''' push no undo entry.
    ''' </summary>
    Private Sub radNone_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        m_img.m_imageSizing = OBJImg.IMAGE_SIZING.NONE
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_kernel.ReflectSizeChange(m_objwrp.objectname)
    End Sub
    Private Sub radBestfit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        m_img.m_imageSizing = OBJImg.IMAGE_SIZING.BESTFIT
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_kernel.ReflectSizeChange(m_objwrp.objectname)
    End Sub
    Private Sub radStretch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        m_img.m_imageSizing = OBJImg.IMAGE_SIZING.STRETCH
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_kernel.ReflectSizeChange(m_objwrp.objectname)
    End Sub
    Private Sub radZoom_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        m_img.m_imageSizing = OBJImg.IMAGE_SIZING.ZOOM
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_kernel.ReflectSizeChange(m_objwrp.objectname)
    End Sub
    Private Sub radMaxWidth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        m_img.m_imageSizing = OBJImg.IMAGE_SIZING.MAXWIDTH
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_kernel.ReflectSizeChange(m_objwrp.objectname)
    End Sub

    ''' <summary>
    ''' The change is applied only while the object has no children; otherwise the checkbox state is
    ''' left as it is and not written to the model.
    ''' </summary>
    Private Sub chkCanBeParent_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCanBeParent.CheckedChanged
        If Not m_blnInitDone Then Exit Sub
        If (m_img.m_objectwrp.ChildCount() = 0) Then
            m_kernel.PushUndoModifyObject(m_objwrp)
            m_img.m_objectwrp.IsCanBeParent = chkCanBeParent.Checked
            UpdatePreview()
        End If
    End Sub

    ''' <summary>
    ''' Stores the output size from the combo index; no preview update or regeneration follows.
    ''' </summary>
    Private Sub ComboBoxOutputSize_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxOutputSize.SelectedIndexChanged
        If Not m_blnInitDone Then Exit Sub
        m_kernel.PushUndoModifyObject(m_objwrp)
        m_img.m_imgOutputSize = CType(ComboBoxOutputSize.SelectedIndex, OBJImg.IMAGE_OUTPUT_SIZE)
    End Sub
End Class
