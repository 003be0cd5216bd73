' Defines a page element that shows a bitmap in a page editor. It reads and writes its settings as
' an ordered series of strings, with some parts present only from certain page versions. It draws
' the image on the editor canvas with optional rounded corners, a drop shadow and eight border
' styles, and it exports HTML, CSS and script for the published page. ReGenerate builds m_bmp
' either from m_filename or from m_masks applied over m_srcfilename, and the sizing, drawing and
' export code all read that bitmap. On mobile (CoreCtx.IsMobile) the layout follows m_imageSizing
' and the exported file may be downscaled, while on desktop m_keepratio decides whether the aspect
' ratio is kept. Load must read exactly what Save writes, in the same order, or every later field
' shifts.
Imports KernelManageObject
Imports LMUtilRes11
Imports LMUtilRes11.CBmp
Imports System.IO
Imports LMHypKernelWrp11
Imports LMHypKernelWrp11.CLMKernel
Imports LMHypKernelWrp11.CLMObject
Imports LMHypKernelWrp11.CLMBranch
Imports LMWebCreatorCommon
Imports LMWebCreatorCommon.PathUtilities
Imports System.Drawing.Drawing2D
Imports LMWebCreatorKernelRes11.VBHelpers

Public Class OBJImg : Inherits KernelManageObject.CLMManageObject

    ''' <summary>
    ''' Used only at the end of GetImageFilenameForHTML, to hand over the freshly rendered temporary
    ''' PNG together with the target PNG path.
    ''' </summary>
    Private m_vbh As New LMWebCreatorKernelRes11.VBHelpers()

    ''' <summary>
    ''' Filled by GetKernel in Init. Path conversion, file checks, palette colour lookups and layout
    ''' reflow all go through it, so no other member may run before Init.
    ''' </summary>
    Private m_kernel As LMHypKernelWrp11.CLMKernel

    ''' <summary>
    ''' Holds an absolute path once Load or the property bag has run. Empty means there is no plain
    ''' image file, and ReGenerate then builds the bitmap from m_masks; Save writes "NULL" for
    ''' empty.
    ''' </summary>
    Public m_filename As String = ""

    ''' <summary>
    ''' 1 keeps the bitmap's aspect ratio and 0 stretches it. On mobile, Draw overwrites it from
    ''' m_imageSizing. Draw and GetAnchorFlags convert it to Boolean, so any nonzero value counts as
    ''' keeping the ratio.
    ''' </summary>
    Public m_keepratio As Integer = 1

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so .Count and the loops over it work before
    ''' any mask is loaded.
    ''' </summary>
    Public m_masks() As LMUtilRes11.CMask = New LMUtilRes11.CMask() {}
    ''' <summary>
    ''' The image the masks are applied to. A value containing "Value:" is saved and loaded as it
    ''' is, with no relative/absolute path conversion.
    ''' </summary>
    Public m_srcfilename As String = ""

    ''' <summary>
    ''' 0 means no border. Values 1 to 8 select solid, dotted, dashed, double, groove, ridge, inset
    ''' and outset, in both Draw2 and ExportCSSObject.
    ''' </summary>
    Public m_border_style As Integer = 0
    Public m_border_thickness As Integer = 1
    ''' <summary>
    ''' A palette colour name that FindColorInPalette resolves. Save writes it as the last
    ''' space-separated token of its line and Load reads it back as token 7, so it must be a single
    ''' word.
    ''' </summary>
    Public m_border_color As String = "ARGB:FF000000"
    Public m_border_radius_check As Boolean = False
    Public m_border_radius As Integer = 10

    ''' <summary>
    ''' Shadow settings in pixels. BuildShadow and the CSS box-shadow both use the offsets, and Draw
    ''' and the inner CSS size subtract them from the image size.
    ''' </summary>
    Public m_shadow_check As Boolean = False
    Public m_shadow_horizontal As Integer = 10
    Public m_shadow_vertical As Integer = 10
    Public m_shadow_blur As Integer = 5
    Public m_shadowcolor As Color = Color.FromArgb(128, 0, 0, 0)

    ''' <summary>
    ''' When set, Save makes sure "&lt;name&gt;.PopUp();" is in the element's OnClick script, and
    ''' export writes a hidden popup image sized by m_PopupW × m_PopupH.
    ''' </summary>
    Public m_expandonclick As Boolean = False
    Public m_PopupW As Integer = 0, m_PopupH As Integer = 0

    ''' <summary>
    ''' Chooses the entry of imgOutputSizes that limits the exported file on mobile. ORIGINAL has no
    ''' entry, so no downscale happens for it.
    ''' </summary>
    Public m_imgOutputSize As IMAGE_OUTPUT_SIZE = IMAGE_OUTPUT_SIZE.MEDIUM_QUALITY
    ''' <summary>
    ''' GenerateSmallerImage resizes in steps of BASESIZE_WIDTH pixels, from 240 up to 7 × 240 =
    ''' 1680. Each step's file gets SIZE_STRING plus the step number before its extension.
    ''' </summary>
    Private Const NumberOfResize As Integer = 7
    Private Const BASESIZE_WIDTH As Integer = 240
    Private Const SIZE_STRING As String = "_LMResized_"
    ''' <summary>
    ''' Maps a quality level to the largest allowed image diagonal in pixels. Init fills it only on
    ''' mobile, so on desktop ResizeImageFileForHTML never finds a key.
    ''' </summary>
    Private imgOutputSizes As New Dictionary(Of IMAGE_OUTPUT_SIZE, Integer)
    Public Enum IMAGE_OUTPUT_SIZE
        ORIGINAL = 0
        HIGH_QUALITY = 1
        MEDIUM_QUALITY = 2
        LOW_QUALITY = 3
    End Enum

    ''' <summary>
    ''' Read only on mobile, where Draw, ExportCSSObject, the HTML export and GetAnchorFlags branch
    ''' on it. The Filename setter switches it to MAXWIDTH whenever a file is set on mobile.
    ''' </summary>
    Public m_imageSizing As IMAGE_SIZING = IMAGE_SIZING.BESTFIT
    Public Enum IMAGE_SIZING
        NONE = 0
        BESTFIT = 1
        STRETCH = 2
        ZOOM = 3
        MAXWIDTH = 4
    End Enum

    ''' <summary>
    ''' Used by ExpandPopupSyncroJavscript to read and rewrite the action list of the element's
    ''' OnClick function in the kernel script.
    ''' </summary>
    Private m_scriptparser As LMScriptParserPrj11.CLMScriptParser10 = New LMScriptParserPrj11.CLMScriptParser10Class

    Public m_bmp As New LMUtilRes11.CBmp()
    ''' <summary>
    ''' Placeholder picture that Draw and DrawThumbnail show while m_bmp is not active.
    ''' </summary>
    Public m_bmpThumbnail As Bitmap

    Private Const WM_SIZE As Integer = 5
    ''' <summary>
    ''' GetFileLocation results that count as files on disk. The export methods leave every other
    ''' location untouched.
    ''' </summary>
    Private Const GFL_LOCAL As Integer = 1
    Private Const GFL_UNC As Integer = 4

    Private m_ResMan As New System.Resources.ResourceManager("RenvoDor.strings", Me.GetType().Assembly)

    ''' <summary>
    ''' Must run once per object before anything else. It links the kernel wrapper, creates the
    ''' property class and, on mobile, sets layout defaults; a second call would throw, because
    ''' Dictionary.Add rejects keys that already exist.
    ''' </summary>
    Public Overrides Sub Init(ByVal objet As Object)
        m_privateobjectwrp = objet
        m_objectwrp.GetKernel(m_kernel)
        m_netcomclass = New ImgPropertyClass(m_objectwrp, Me)
        m_objectwrp.IsCanBeParent = False

        m_bmpThumbnail = m_ResMan.GetObject("ImageThumbnail")
        ' Magenta pixels of the placeholder become transparent, so the grey fill drawn behind it
        ' in Draw shows through.
        m_bmpThumbnail.MakeTransparent(Color.Magenta)

        SupportsAlternate = True
        SupportsApparition = True
        SupportsFrame = True

        ' Mobile elements start as floating containers whose children use alignment mode 2.
        ' ExportCSSObject turns that mode into centred text, and keep-ratio is off because
        ' m_imageSizing takes over.
        If CoreCtx.IsMobile Then
            m_objectwrp.IsCanBeParent = True
            m_objectwrp.floating = 1
            m_objectwrp.IsChildsAlign = 2
            m_keepratio = 0
            m_objectwrp.margin_top = 3
            m_objectwrp.margin_bottom = 3
            m_objectwrp.margin_left = 0
            m_objectwrp.margin_left = 0
            m_objectwrp.IsFullWidth = 0
            m_objectwrp.NeedContentAlignmentToolbar = -1
            m_objectwrp.NeedPaddingToolbar = -1

            imgOutputSizes.Add(IMAGE_OUTPUT_SIZE.HIGH_QUALITY, 2048)
            imgOutputSizes.Add(IMAGE_OUTPUT_SIZE.MEDIUM_QUALITY, 1024)
            imgOutputSizes.Add(IMAGE_OUTPUT_SIZE.LOW_QUALITY, 640)
        End If
    End Sub

    Public Overrides ReadOnly Property ObjectName() As String
        Get
            ' Returns an empty name before Init has set the wrapper.
            If m_objectwrp Is Nothing Then Return "" Else Return m_objectwrp.objectname
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base class's m_privateobjectwrp, which Init assigns.
    ''' </summary>
    Public ReadOnly Property m_objectwrp() As LMHypKernelWrp11.CLMObject
        Get
            Return DirectCast(m_privateobjectwrp, LMHypKernelWrp11.CLMObject)
        End Get
    End Property

    ''' <summary>
    ''' Builds the bitmap only when the element is activated without one. It always returns False.
    ''' </summary>
    Public Overrides Function OnActivated() As Boolean
        If Not m_bmp.Active Then ReGenerate()
        Return False
    End Function

    ''' <summary>
    ''' Setting a file drops any masks and mask source, so the element shows only the new file. It
    ''' loads that file into a new CBmp right away and recalculates the popup size.
    ''' </summary>
    Public Property Filename() As String
        Get
            Return m_filename
        End Get
        Set(ByVal value As String)
            m_masks = New LMUtilRes11.CMask() {}
            m_srcfilename = ""
            m_filename = value
            m_bmp = New LMUtilRes11.CBmp(m_filename)

            If CoreCtx.IsMobile And m_filename <> "" Then

                m_imageSizing = IMAGE_SIZING.MAXWIDTH
                ' On mobile the element first takes the bitmap's own size. If both sides are 0,
                ' GetDefaultWH supplies the current element size or the 200×150 mobile default.
                Dim w As Integer = m_bmp.Width, h As Integer = m_bmp.Height
                ' Assumes the element has a parent object whose padding can be read.
                Dim parentObj As LMHypKernelWrp11.CLMObject = DirectCast(m_objectwrp.GetParentObject, LMHypKernelWrp11.CLMObject)

                Dim topPadding, rightPadding, bottomPadding, leftPadding As Integer

                parentObj.GetPadding(topPadding, rightPadding, bottomPadding, leftPadding)
                ' Inner parent area. For example, a parent 320 wide with 10 px padding on each
                ' side gives 300.
                Dim parentContainerWidth As Integer = (parentObj.w - (rightPadding + leftPadding))

                Dim parentContainerHeight As Integer = (parentObj.h - (topPadding + bottomPadding))


                ' If not currently set, set the image width and height from the default size of the image
                If w = 0 And h = 0 Then
                    GetDefaultWH(w, h)
                End If

                ' If the image dimensions are greater than the width of the parent container set it to full width, otherwise inline.
                If parentObj.dllname = "RENVODOR.DLL" AndAlso (parentContainerWidth >= 20 AndAlso parentContainerHeight >= 20) Then

                    m_objectwrp.IsFullWidth = 0
                    m_objectwrp.IsCanBeParent = False
                    w = parentContainerWidth / 2
                    h = parentContainerHeight / 2

                ElseIf w > parentContainerWidth Then
                    m_objectwrp.IsFullWidth = -1
                Else
                    m_objectwrp.IsFullWidth = 0
                End If


                ' The new size must be reflected to the kernel, and floating boxes placed again,
                ' before the rest of the page layout is right.
                m_objectwrp.w = w : m_objectwrp.h = h
                m_kernel.ReflectSizeChange(m_objectwrp.objectname)

                If m_objectwrp.floating <> 0 Then
                    m_kernel.PlaceFloatingBoxs()
                End If

            End If

            Dim rect As Rectangle

            ' Images over 1000 px on either side get a popup fitted into 800×800. A 2000×1000
            ' bitmap gives 0.4 against 0.8, so the height becomes Int(800×1000/2000+0.5) = 400 and
            ' the popup is 800×400. With m_keepratio 0 the popup stays 800×800.
            If m_bmp.Width > 1000 Or m_bmp.Height > 1000 Then
                GetBmpBestFitRect(800, 800, rect)
                m_PopupW = rect.Width
                m_PopupH = rect.Height
            Else
                m_PopupW = m_bmp.Width
                m_PopupH = m_bmp.Height
            End If


        End Set
    End Property

    ''' <summary>
    ''' Reads the records in the order Save writes them, and some of them only from certain page
    ''' versions. Any exception outside the inner Try returns False and leaves the fields read so
    ''' far in place.
    ''' </summary>
    Public Overrides Function Load(ByVal fio As KernFileIO.KernFileIO) As Boolean
        Try
            fio.LoadStringW(m_filename)
            ' "NULL" is the saved marker for no file.
            If m_filename = "NULL" Then
                m_filename = ""
            Else
                m_filename = m_kernel.FileToAbsolutePath(m_filename)
                m_kernel.CheckFile(m_filename, -1, 0, m_kernel.GetCurrentPageFilename, ObjectName, "IMAGE:Load - filename not found")
            End If
            ' A local path containing "_gen_" is deleted from disk and cleared, so the element
            ' falls back to its masks. A failed delete is ignored.
            If m_filename.IndexOf("_gen_") >= 0 And m_filename.IndexOf("http:") < 0 Then
                Try
                    File.Delete(m_filename)
                Catch ex As Exception

                End Try
                m_filename = ""
            End If

            Dim i As Integer
            Dim param As String

            ' Second record, split on spaces. If the first token is True or False, the layout is
            ' "expand sizing-or-ratio popupW popupH", for example "True 1 640 480". Otherwise only
            ' token 1 is used and expand-on-click is turned off. Token 1 is read as an
            ' IMAGE_SIZING value on mobile and as m_keepratio on desktop.
            fio.LoadStringW(param)
            Dim param_list = param.Split(" "c)

            If param_list(0).ToLower = "true" Or param_list(0).ToLower = "false" Then
                m_expandonclick = CBool(param_list(0))
                If CoreCtx.IsMobile Then
                    m_imageSizing = CType(param_list(1), IMAGE_SIZING)
                Else
                    m_keepratio = CInt(param_list(1))
                End If

                m_PopupW = CInt(param_list(2))
                m_PopupH = CInt(param_list(3))
            Else
                If CoreCtx.IsMobile Then
                    m_imageSizing = CType(param_list(1), IMAGE_SIZING)
                Else
                    m_keepratio = CInt(param_list(1))
                End If

                m_expandonclick = False
            End If

            ' Four records that are read and dropped. Save writes "NULL" and three "0 0 0 0" in
            ' their place, and the two counts must stay equal.
            fio.LoadStringW(param)
            fio.LoadStringW(param)
            fio.LoadStringW(param)
            fio.LoadStringW(param)

            ' The mask block is a count, then a file name and a colour name for each mask, then
            ' the source file only when the count is above 0. A count of 0 gives ReDim
            ' m_masks(-1), which is an empty array.
            If m_kernel.GetCurPageVersion >= m_kernel.VersionStringToDouble("6.0.0.2") Then
                fio.LoadStringW(param)
                Dim j As Integer = CInt(param)
                ReDim m_masks(j - 1)
                For i = 0 To j - 1
                    m_masks(i) = New LMUtilRes11.CMask()
                    With m_masks(i)
                        fio.LoadStringW(.filename)
                        .filename = m_kernel.FileToAbsolutePath(.filename)
                        m_kernel.CheckFile(.filename, -1, 0, m_kernel.GetCurrentPageFilename, ObjectName, "IMAGE:Load - mask.filename not found")
                        fio.LoadStringW(.maskcolor.name)
                    End With
                Next
                If j > 0 Then
                    fio.LoadStringW(m_srcfilename)
                    If m_srcfilename.IndexOf("Value:") < 0 Then
                        m_srcfilename = m_kernel.FileToAbsolutePath(m_srcfilename)
                        m_kernel.CheckFile(m_srcfilename, -1, 0, m_kernel.GetCurrentPageFilename, ObjectName, "IMAGE:Load - m_srcfilename not found")
                    End If
                End If
            End If

            If m_kernel.GetCurPageVersion < m_kernel.VersionStringToDouble("9.0.0.0") Then

                If m_keepratio = 1 And m_masks.Count > 0 Then m_keepratio = 0
                If m_keepratio = 1 And m_filename <> "" And m_masks.Count = 0 Then
                    m_bmp = New LMUtilRes11.CBmp(m_filename)
                    Dim xi As Integer, yi As Integer, wi As Integer, hi As Integer
                    m_objectwrp.CalculElementToFullSize(0, 0, 0, 0, xi, yi, wi, hi)
                    m_objectwrp.CalculFullSizeToElement(xi, yi, wi, hi, xi, yi, wi, hi)
                    Dim rect As Rectangle
                    GetBmpBestFitRect(wi, hi, rect)
                    If rect.X <> 0 Or rect.Y <> 0 Then
                        m_objectwrp.x += rect.X
                        m_objectwrp.y += rect.Y
                    End If
                    m_objectwrp.w = rect.Width
                    m_objectwrp.h = rect.Height
                End If
            End If

            If m_kernel.GetCurPageVersion >= m_kernel.VersionStringToDouble("9.0.0.0") Then
                Try
                    fio.LoadStringW(param)
                    param_list = param.Split(" "c)
                    m_border_radius_check = CBool(param_list(0))
                    m_border_radius = CInt(param_list(1))
                    m_shadow_horizontal = CInt(param_list(2))
                    m_shadow_vertical = CInt(param_list(3))
                    m_shadow_blur = CInt(param_list(4))
                    If param_list.Count > 5 Then
                        m_border_style = CInt(param_list(5))
                        m_border_thickness = CInt(param_list(6))
                        m_border_color = param_list(7)
                    End If
                    fio.LoadStringW(param)
                    param_list = param.Split(" "c)
                    m_shadow_check = CBool(param_list(0))
                    m_shadowcolor = Color.FromArgb(CInt(param_list(1)), CInt(param_list(2)), CInt(param_list(3)), CInt(param_list(4)))
                Catch e As Exception

                End Try
            Else
                m_border_style = 0
                m_border_thickness = 1
                m_border_color = "ARGB:FF000000"
                m_border_radius_check = False
                m_border_radius = 10
                m_shadow_horizontal = 10
                m_shadow_vertical = 10
                m_shadow_blur = 5
                m_shadow_check = False
                m_shadowcolor = Color.FromArgb(128, 0, 0, 0)
                m_expandonclick = False
            End If

            If m_kernel.GetCurPageVersion >= m_kernel.VersionStringToDouble("9.0.0.24") Then
                fio.LoadStringW(param)
                m_imgOutputSize = CType(System.Enum.Parse(GetType(IMAGE_OUTPUT_SIZE), param), IMAGE_OUTPUT_SIZE)
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

    Public Overrides Function SetPageMarkerTag() As String
        Return "IMAGE {"
    End Function

    ''' <summary>
    ''' Runs ExpandPopupSyncroJavscript first so the script matches m_expandonclick, then writes the
    ''' records in the order Load reads them.
    ''' </summary>
    Public Overrides Function Save(ByVal fio As KernFileIO.KernFileIO) As Boolean
        Dim i As Integer
        ExpandPopupSyncroJavscript()
        If m_filename = "" Then
            fio.WriteString("NULL")
        Else
            fio.WriteString(m_kernel.FileToRelatifPath(m_filename))
        End If
        If CoreCtx.IsMobile Then
            ' A Boolean joined to a string gives "True" or "False". That is what lets Load tell
            ' this layout apart from the older one by its first token.
            fio.WriteString(m_expandonclick & " " & CInt(m_imageSizing) & " " & m_PopupW & " " & m_PopupH)
        Else
            fio.WriteString(m_expandonclick & " " & m_keepratio & " " & m_PopupW & " " & m_PopupH)
        End If
        ' Placeholders for the four records that Load reads and drops.
        fio.WriteString("NULL")
        fio.WriteString("0 0 0 0")
        fio.WriteString("0 0 0 0")
        fio.WriteString("0 0 0 0")

        ' The count comes first, because Load uses it to size m_masks and to decide whether a
        ' source file name follows.
        Dim compt As Integer = m_masks.Count
        fio.WriteString(compt)
        For i = 0 To compt - 1
            fio.WriteString(m_kernel.FileToRelatifPath(m_masks(i).filename))
            fio.WriteString(m_kernel.FileToRelatifPath(m_masks(i).maskcolor.name))
        Next

        If compt > 0 Then
            If m_srcfilename.IndexOf("Value:") < 0 Then
                fio.WriteString(m_kernel.FileToRelatifPath(m_srcfilename))
            Else
                fio.WriteString(m_srcfilename)
            End If
        End If

        ' CInt(True) is -1 in VB, so negating it writes the check boxes as 1 or 0, and Load's
        ' CBool turns them back. The token order is the one Load expects: radius check, radius,
        ' shadow x, shadow y, blur, style, thickness, colour.
        fio.WriteString(-CInt(m_border_radius_check) & " " & m_border_radius & " " & m_shadow_horizontal & " " & m_shadow_vertical & " " & m_shadow_blur & " " & m_border_style & " " & m_border_thickness & " " & m_border_color)
        fio.WriteString(-CInt(m_shadow_check) & " " & m_shadowcolor.A & " " & m_shadowcolor.R & " " & m_shadowcolor.G & " " & m_shadowcolor.B)
        fio.WriteString(m_imgOutputSize.ToString)
        Return True
    End Function
    ''' <summary>
    ''' Imports the main file, the mask source and each mask file into the project's IMAGES folder
    ''' before saving. On mobile it also makes the downscaled export copy.
    ''' </summary>
    Public Overrides Sub PreSave()
        Dim i As Integer
        m_kernel.ImportFileToProject(m_filename, "IMAGES")
        m_kernel.ImportFileToProject(m_srcfilename, "IMAGES")
        If CoreCtx.IsMobile Then
            ResizeImageFileForHTML()
        End If

        For i = 0 To m_masks.Count - 1
            m_kernel.ImportFileToProject(m_masks(i).filename, "IMAGES")
        Next
    End Sub

    ''' <summary>
    ''' Keeps the action "&lt;name&gt;.PopUp();" in the "&lt;name&gt;_OnClick" function when
    ''' m_expandonclick is set, adding it only if missing, and removes it when the option is off.
    ''' Every other action in the function is kept in its order.
    ''' </summary>
    Public Sub ExpandPopupSyncroJavscript()

        ' create IMAGE_OnClick function if doesn't exist with this one inside if(m_expandonclick) ObjectName.PopUp();
        ' If Not exitst we add ObjectName.PopUp(); to IMAGE_OnClick function
        ' If we deactivate the preference we remove it if exist


        Dim eventName As String = ObjectName & "_OnClick"
        Dim eventAction As String = ObjectName & ".PopUp();"

        Dim oldArray As String() = Nothing
        Dim existingvalue As String
        m_scriptparser.GetEventActionInFunction(m_kernel.LMScript, eventName, oldArray)
        Dim indexempty As Integer = -1, ii As Integer
        If m_expandonclick Then
            Dim found As Boolean = False
            If oldArray Is Nothing Then
                ' With no function yet, the action becomes element 0 of a new one-entry list.
                ' Otherwise it is appended after the last existing entry.
                indexempty = 0
            Else
                For Each existingvalue In oldArray
                    If existingvalue = eventAction Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then indexempty = oldArray.Count
            End If
            If Not found Then
                ReDim Preserve oldArray(indexempty)
                oldArray(indexempty) = eventAction
                m_scriptparser.SetEventActionInFunction(m_kernel.LMScript, eventName, oldArray, m_kernel.LMScript)
            End If
        Else
            If oldArray IsNot Nothing Then
                Dim found As Boolean = False
                For Each existingvalue In oldArray
                    If existingvalue = eventAction Then
                        found = True
                        Exit For
                    End If
                Next
                ' Copies every entry except the popup call into an array one shorter. For example,
                ' ["a();","X.PopUp();","b();"] becomes ["a();","b();"].
                If found Then
                    ii = 0 : Dim ic As Integer = 0
                    indexempty = oldArray.Count
                    Dim newArray(indexempty - 2) As String
                    For ii = 0 To indexempty - 1
                        If oldArray(ii) = eventAction Then Continue For
                        newArray(ic) = oldArray(ii)
                        ic += 1
                    Next
                    m_scriptparser.SetEventActionInFunction(m_kernel.LMScript, eventName, newArray, m_kernel.LMScript)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns a new 32-bit ARGB bitmap of wi×hi with the source stretched onto it and its four
    ''' corners cut to transparent. The caller must Clear the result.
    ''' </summary>
    Private Function MakeRoundedCorners(ByVal bmp As Bitmap, ByVal Radius As Integer, ByVal wi As Integer, ByVal hi As Integer) As CBmp
        Dim bmp2 As New CBmp(wi, hi, Imaging.PixelFormat.Format32bppArgb)
        Dim gr_dest As Graphics = bmp2.GetGraphics

        Dim col As Color = Color.FromArgb(0, 255, 255, 255)
        Dim br As _
            New SolidBrush(col)

        gr_dest.DrawImage(bmp, 0, 0, wi, hi)

        ' Widens the cut. A radius of 10 becomes 10×1.4+1 = 15 once it is stored back in the
        ' Integer.
        Radius = Radius * 1.4 + 1

        ' SourceCopy makes the fill replace pixels, so the alpha-0 brush actually clears the
        ' corners. With the default SourceOver, a fully transparent brush would leave them
        ' unchanged.
        gr_dest.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        gr_dest.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim gPath As New GraphicsPath()
        ' Each corner path is the arc plus two edge lines meeting at the image corner, which
        ' closes the small area outside the arc.
        gPath.AddArc(0, 0, Radius, Radius, 180, 90)
        gPath.AddLine(0, 0, Radius, 0)
        gPath.AddLine(0, 0, 0, Radius)
        gr_dest.FillPath(br, gPath)

        gPath = New GraphicsPath()
        gPath.AddArc(wi - 1 - Radius, 0, Radius, Radius, 270, 90)
        gPath.AddLine(wi - 1, hi - 1 - Radius, wi - 1, 0)
        gPath.AddLine(wi - 1, 0, wi - Radius, 0)
        gr_dest.FillPath(br, gPath)

        gPath = New GraphicsPath()
        gPath.AddArc(0, hi - 1 - Radius, Radius, Radius, 90, 90)
        gPath.AddLine(0, hi - 1 - Radius, 0, hi - 1)
        gPath.AddLine(0, hi - 1, Radius, hi - 1)
        gr_dest.FillPath(br, gPath)

        gPath = New GraphicsPath()
        gPath.AddArc(wi - 1 - Radius, hi - 1 - Radius, Radius, Radius, 0, 90)
        gPath.AddLine(wi - 1 - Radius, hi - 1, wi - 1, hi - 1)
        gPath.AddLine(wi - 1, hi - 1, wi - 1, hi - 1 - Radius)
        gr_dest.FillPath(br, gPath)
        gr_dest.Dispose() : br.Dispose()

        Return bmp2
    End Function

    ''' <summary>
    ''' Returns a wi×hi bitmap holding the shadow shape in m_shadowcolor, moved down-right by the
    ''' offsets plus half the blur. Pixels under the unshifted shape are cleared, so only the part
    ''' that sticks out from behind the image stays. The caller disposes it.
    ''' </summary>
    Public Function BuildShadow(ByVal wi As Integer, ByVal hi As Integer) As Bitmap

        Dim w As Integer = wi - m_shadow_horizontal
        Dim h As Integer = hi - m_shadow_vertical

        ' With wi=200, hi=150, offsets of 10 and a blur of 5, the amount is 5/2+0.5 = 3. The shape
        ' is then 187×137 and it is moved by 13,13.
        w = w - (m_shadow_blur / 2 + 0.5)
        h = h - (m_shadow_blur / 2 + 0.5)

        Dim radi As Integer
        If m_border_radius_check = False Then radi = 0 Else radi = m_border_radius
        Dim path As New Drawing2D.GraphicsPath()
        ' The shape follows the border radius only when rounded corners are on, and the extra 1
        ' keeps the radius above 0 when they are off. The blur value only changes this offset and
        ' size; apart from antialiasing, no softening is drawn.
        AddRoundRect(path, 0, 0, w, h, radi + 1)

        Dim bmp2 As Bitmap = New Bitmap(wi, hi, Imaging.PixelFormat.Format32bppArgb)
        Dim grframe As Graphics = Graphics.FromImage(bmp2)
        Dim fbr As New SolidBrush(Color.FromArgb(0, 0, 0, 0))
        Dim fshadowbr As New SolidBrush(m_shadowcolor)

        Dim myMatrix As New Matrix()
        myMatrix.Translate(m_shadow_horizontal + (m_shadow_blur / 2 + 0.5), m_shadow_vertical + (m_shadow_blur / 2 + 0.5))

        Dim bmpshadow As Bitmap = New Bitmap(wi, hi, Imaging.PixelFormat.Format32bppArgb)
        Dim grshadow As Graphics = Graphics.FromImage(bmpshadow)

        grshadow.FillPath(fshadowbr, path)

        Dim path1 As GraphicsPath = DirectCast(path.Clone, GraphicsPath)
        path1.Transform(myMatrix)

        Dim bmpflou As Bitmap = New Bitmap(wi, hi, Imaging.PixelFormat.Format32bppArgb)
        Dim grflou As Graphics = Graphics.FromImage(bmpflou)
        grflou.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        grflou.FillPath(fshadowbr, path1)

        grflou.SmoothingMode = Drawing2D.SmoothingMode.None
        ' SourceCopy with the transparent brush wipes the part of the shifted shape that lies
        ' under the image area, so no shadow colour shows through translucent image pixels.
        grflou.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        grflou.FillPath(fbr, path)
        grflou.CompositingMode = Drawing2D.CompositingMode.SourceOver
        grframe.Dispose() : bmp2.Dispose() : grshadow.Dispose() : bmpshadow.Dispose() : grflou.Dispose()
        fbr.Dispose() : fshadowbr.Dispose() : path.Dispose() : path1.Dispose() : myMatrix.Dispose()

        Return bmpflou

    End Function

    ''' <summary>
    ''' Adds a closed rounded rectangle to gp. The arcs are 2×radius wide. A radius of 0 adds a
    ''' plain rectangle, and a negative radius gives straight lines without arcs.
    ''' </summary>
    Public Sub AddRoundRect(ByVal gp As GraphicsPath, ByVal X As Single, _
                            ByVal Y As Single, _
                            ByVal width As Single, _
                            ByVal height As Single, _
                            ByVal radius As Single)
        If radius = 0 Then
            gp.AddRectangle(New Rectangle(X, Y, width, height))
        Else
            ' With X=0, width=100 and radius=5, the top edge runs from 5 to 90 and the top-right
            ' arc's box starts at x=90 with a diameter of 10.
            gp.AddLine(X + radius, Y, _
                X + width - radius * 2, Y)
            If radius > 0 Then gp.AddArc(X + width - radius * 2, Y, radius * 2, radius * 2, 270, 90)
            gp.AddLine(X + width, Y + radius, _
                X + width, Y + height - radius * 2)
            If radius > 0 Then gp.AddArc(X + width - radius * 2, Y + _
                 height - radius * 2, radius * 2, radius * 2, 0, 90)
            gp.AddLine(X + width - radius * 2, Y + height, _
                X + radius, Y + height)
            If radius > 0 Then gp.AddArc(X, Y + height - radius * 2, radius * 2, radius * 2, 90, 90)
            gp.AddLine(X, Y + height - radius * 2, _
                X, Y + radius)
            If radius > 0 Then gp.AddArc(X, Y, radius * 2, radius * 2, 180, 90)
            gp.CloseFigure()
        End If
    End Sub
    ''' <summary>
    ''' Draws a groove or ridge as two bevels. The outer one uses the pens swapped; the inner one is
    ''' inset by a quarter of the thickness on each side and uses the pens in order. Both pens are
    ''' narrowed to half width plus 1 for the inner one, which changes the caller's Pen objects.
    ''' </summary>
    Public Sub DrawGrooveRidge(ByVal graf As Graphics, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer, ByVal radius As Integer, ByVal pen1 As Pen, ByVal pen2 As Pen)
        ' DrawInSetOutSet halves the radius again, so the corners end up at a quarter of the
        ' border radius.
        radius = radius / 2
        DrawInSetOutSet(graf, xi, yi, wi, hi, radius, pen2, pen1)
        pen1.Width = pen1.Width / 2 + 1
        pen2.Width = pen2.Width / 2 + 1
        ' With a thickness of 8, the inner bevel starts 2 px in, is 4 px smaller in each direction
        ' and uses pens of width 5.
        DrawInSetOutSet(graf, xi + m_border_thickness / 4, yi + m_border_thickness / 4, wi - m_border_thickness / 2, hi - m_border_thickness / 2, radius, pen1, pen2)
    End Sub

    ''' <summary>
    ''' Strokes a rounded rectangle centred on the border band, split along the diagonal from the
    ''' top-right corner to the bottom-left corner. pen2 draws the top and left sides, pen1 the
    ''' bottom and right, which gives the light-and-dark bevel look.
    ''' </summary>
    Public Sub DrawInSetOutSet(ByVal graf As Graphics, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer, ByVal radius As Integer, ByVal pen1 As Pen, ByVal pen2 As Pen)
        radius = radius / 2
        Dim newX As Integer = Int(xi + m_border_thickness / 2)
        Dim newY As Integer = Int(yi + m_border_thickness / 2)
        Dim newW As Integer = Int(wi - m_border_thickness)
        Dim newH As Integer = Int(hi - m_border_thickness)
        Dim path As New GraphicsPath()
        AddRoundRect(path, newX, newY, newW, newH, radius)
        ' P2 and P3 sit one thickness inside the corners, so the dividing line follows the inner
        ' edge of the band near the top-right and bottom-left corners.
        Dim P1 As Point, PC As Point = New Point(xi + wi - 1, yi), P2 As Point = New Point(xi + wi - 1 - m_border_thickness, yi + m_border_thickness), P3 As Point = New Point(xi + m_border_thickness, yi + hi - 1 - m_border_thickness), P4 As Point = New Point(xi, yi + hi - 1)
        Dim topclip As New GraphicsPath()
        P1 = New Point(xi, yi)
        topclip.AddLine(P1, PC)
        topclip.AddLine(PC, P2)
        topclip.AddLine(P2, P3)
        topclip.AddLine(P3, P4)
        topclip.AddLine(P4, P1)

        Dim bottomclip As New GraphicsPath()
        P1 = New Point(xi + wi - 1, yi + hi - 1)
        bottomclip.AddLine(P1, PC)
        bottomclip.AddLine(PC, P2)
        bottomclip.AddLine(P2, P3)
        bottomclip.AddLine(P3, P4)
        bottomclip.AddLine(P4, P1)
        ' Each clip limits one pen to its half. The clip must be reset between draws, or the
        ' second path would be cut by the first region too.
        graf.SetClip(topclip)
        graf.DrawPath(pen2, path)
        graf.ResetClip()
        graf.SetClip(bottomclip)
        graf.DrawPath(pen1, path)
        graf.ResetClip()
    End Sub
    ''' <summary>
    ''' Draws the bitmap and then its border. With a border, the image is shrunk by the thickness on
    ''' every side and the border stroke covers that band.
    ''' </summary>
    Public Sub Draw2(ByVal graf As Graphics, ByVal bmp As CBmp, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer)
        'Draw actual
        graf.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.Default
        graf.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        If m_border_style = 0 Then
            bmp.Draw(graf, xi, yi, wi, hi)
        Else
            bmp.Draw(graf, xi + m_border_thickness, yi + m_border_thickness, wi - 2 * m_border_thickness, hi - 2 * m_border_thickness)
            Dim trans As Double, r As Integer, g As Integer, b As Integer, cmodifier As Integer
            Dim col As Color
            ' The palette gives transparency as 0 to 1, which is scaled to 0 to 255 for the alpha
            ' channel.
            m_kernel.FindColorInPalette(m_border_color, trans, r, g, b, cmodifier, -1)
            col = Color.FromArgb(trans * 255, r, g, b)
            Dim radi As Integer = m_border_radius
            If m_border_radius_check = False Then radi = 0
            Select Case (m_border_style)
                Case 1 'solid
                    Dim pen1 As New Pen(col, m_border_thickness)
                    pen1.DashStyle = Drawing2D.DashStyle.Solid
                    ' The stroke is centred on the path, so moving the path half a thickness
                    ' inwards keeps the whole line inside the element.
                    Dim newX As Integer = Int(xi + m_border_thickness / 2)
                    Dim newY As Integer = Int(yi + m_border_thickness / 2)
                    Dim newW As Integer = Int(wi - m_border_thickness)
                    Dim newH As Integer = Int(hi - m_border_thickness)
                    Dim path As New GraphicsPath()
                    AddRoundRect(path, newX, newY, newW, newH, radi)
                    graf.DrawPath(pen1, path)
                Case 2 'dotted
                    Dim pen1 As New Pen(col, m_border_thickness)
                    pen1.DashStyle = Drawing2D.DashStyle.Dot
                    pen1.DashCap = Drawing2D.DashCap.Round
                    Dim newX As Integer = Int(xi + m_border_thickness / 2)
                    Dim newY As Integer = Int(yi + m_border_thickness / 2)
                    Dim newW As Integer = Int(wi - m_border_thickness)
                    Dim newH As Integer = Int(hi - m_border_thickness)
                    Dim path As New GraphicsPath()
                    AddRoundRect(path, newX, newY, newW, newH, radi)
                    graf.DrawPath(pen1, path)
                Case 3 'dashed
                    Dim pen1 As New Pen(col, m_border_thickness)
                    pen1.DashStyle = Drawing2D.DashStyle.Dash
                    Dim newX As Integer = Int(xi + m_border_thickness / 2)
                    Dim newY As Integer = Int(yi + m_border_thickness / 2)
                    Dim newW As Integer = Int(wi - m_border_thickness)
                    Dim newH As Integer = Int(hi - m_border_thickness)
                    Dim path As New GraphicsPath()
                    AddRoundRect(path, newX, newY, newW, newH, radi)
                    graf.DrawPath(pen1, path)
                Case 4 'double
                    ' Two lines, each a third of the thickness wide: one at the outer edge and one
                    ' at the inner edge of the band. A thickness of 9 gives 3 px lines. Their
                    ' corner radius is the line width, not m_border_radius.
                    Dim lineWidth As Integer = m_border_thickness / 3
                    Dim pen1 As New Pen(col, lineWidth)
                    pen1.DashStyle = Drawing2D.DashStyle.Solid
                    Dim newX As Integer = Int(xi + lineWidth / 2)
                    Dim newY As Integer = Int(yi + lineWidth / 2)
                    Dim newW As Integer = Int(wi - lineWidth)
                    Dim newH As Integer = Int(hi - lineWidth)
                    Dim path As New GraphicsPath()
                    AddRoundRect(path, newX, newY, newW, newH, lineWidth)
                    graf.DrawPath(pen1, path)
                    path = New GraphicsPath()
                    newX = Int(xi + m_border_thickness - lineWidth / 2)
                    newY = Int(yi + m_border_thickness - lineWidth / 2)
                    newW = Int(wi - 2 * m_border_thickness + lineWidth)
                    newH = Int(hi - 2 * m_border_thickness + lineWidth)
                    AddRoundRect(path, newX, newY, newW, newH, lineWidth)
                    graf.DrawPath(pen1, path)
                Case 5 ' groove
                    ' Groove uses the colour with each channel divided by 3 as the first pen, and
                    ' ridge swaps the two pens. Inset and outset below use 0.8× and 0.5× shades,
                    ' swapped between them.
                    Dim pen1 As New Pen(Color.FromArgb(col.A, col.R / 3, col.G / 3, col.B / 3), m_border_thickness)
                    Dim pen2 As New Pen(col, m_border_thickness)
                    DrawGrooveRidge(graf, xi, yi, wi, hi, radi, pen1, pen2)
                Case 6 'ridge
                    Dim pen2 As New Pen(Color.FromArgb(col.A, col.R / 3, col.G / 3, col.B / 3), m_border_thickness)
                    Dim pen1 As New Pen(col, m_border_thickness)
                    DrawGrooveRidge(graf, xi, yi, wi, hi, radi, pen1, pen2)
                Case 7 'InSet
                    Dim pen1 As New Pen(Color.FromArgb(col.A, col.R * 0.8, col.G * 0.8, col.B * 0.8), m_border_thickness)
                    Dim pen2 As New Pen(Color.FromArgb(col.A, col.R * 0.5, col.G * 0.5, col.B * 0.5), m_border_thickness)
                    DrawInSetOutSet(graf, xi, yi, wi, hi, radi, pen1, pen2)
                Case 8 'OutSet
                    Dim pen1 As New Pen(Color.FromArgb(col.A, col.R * 0.5, col.G * 0.5, col.B * 0.5), m_border_thickness)
                    Dim pen2 As New Pen(Color.FromArgb(col.A, col.R * 0.8, col.G * 0.8, col.B * 0.8), m_border_thickness)
                    DrawInSetOutSet(graf, xi, yi, wi, hi, radi, pen1, pen2)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Paints the element into the given box. Without a bitmap it shows a grey box with the
    ''' placeholder centred. Otherwise it fits the bitmap, then adds the shadow, rounded corners and
    ''' border.
    ''' </summary>
    Public Overrides Sub Draw(ByVal graf As Graphics, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer)
        If Not m_bmp.Active Then

            graf.FillRectangle(New SolidBrush(Color.FromArgb(70, 0, 0, 0)), xi, yi, wi, hi)
            graf.DrawRectangle(Pens.Black, xi, yi, wi - 1, hi - 1)

            Dim nwid As Integer = m_bmpThumbnail.Width, nhei As Integer = m_bmpThumbnail.Height
            ' Integer division centres the placeholder. In a 100×80 box a 32×32 picture lands at
            ' 34,24 from the box origin.
            graf.DrawImage(m_bmpThumbnail, xi + (wi - nwid) \ 2, yi + (hi - nhei) \ 2, nwid, nhei)

        Else
            Dim xx As Integer = xi, yy As Integer = yi, ww As Integer = wi, hh As Integer = hi

            ' On mobile the sizing mode sets m_keepratio and the fitted rectangle. NONE and
            ' MAXWIDTH may also change the element's own size while it is being drawn and trigger
            ' a reflow.
            If CoreCtx.IsMobile Then
                Select Case m_imageSizing
                    Case IMAGE_SIZING.NONE
                        m_keepratio = 1
                        ww = m_bmp.Width : hh = m_bmp.Height

                        If CoreCtx.IsMobile Then
                            ' NONE makes the element exactly the bitmap's size, but leaves the
                            ' width alone for full-width elements. The kernel is notified only
                            ' when something actually changed, so repeated draws do not keep
                            ' reflowing.
                            If m_objectwrp.h <> hh Or (m_objectwrp.IsFullWidth = 0 AndAlso m_objectwrp.w <> ww) Then
                                m_objectwrp.h = hh
                                If m_objectwrp.IsFullWidth = 0 Then m_objectwrp.w = ww
                                m_kernel.ReflectPropertyChange(ObjectName)
                                m_kernel.ReflectSizeChange(ObjectName)
                                m_kernel.PlaceFloatingBoxs()
                            End If
                        End If
                    Case IMAGE_SIZING.BESTFIT
                        m_keepratio = 1
                        GetBestFitRectMobile(m_bmp.Width, m_bmp.Height, ww, hh, xx, yy, ww, hh)
                    Case IMAGE_SIZING.STRETCH
                        m_keepratio = 0
                    Case IMAGE_SIZING.ZOOM
                        m_keepratio = 1
                        GetZoomMobile(m_bmp.Width, m_bmp.Height, ww, hh, xx, yy, ww, hh)
                    Case IMAGE_SIZING.MAXWIDTH
                        m_keepratio = 1
                        ' The height follows from the width. An 800×600 bitmap in a 320-wide box
                        ' has a ratio of 1.333, which gives a height of 240, and the element
                        ' height becomes 240.
                        Dim ratio As Double = m_bmp.Width / m_bmp.Height
                        Dim maxHeight As Integer = ww / ratio
                        GetBestFitRectMobile(m_bmp.Width, m_bmp.Height, ww, maxHeight, xx, yy, ww, hh)
                        If m_objectwrp.h <> maxHeight Then
                            m_objectwrp.h = maxHeight
                            m_kernel.ReflectPropertyChange(ObjectName)
                            m_kernel.ReflectSizeChange(ObjectName)
                            m_kernel.PlaceFloatingBoxs()
                        End If
                End Select
            Else
                ' On desktop, any nonzero m_keepratio letterboxes the bitmap inside the box.
                If m_keepratio Then
                    GetBestFitRectMobile(m_bmp.Width, m_bmp.Height, ww, hh, xx, yy, ww, hh)
                End If
            End If


            'OBJECT SHADOW and Smooth angle
            If m_shadow_check Then
                Dim shadow As Bitmap = BuildShadow(ww, hh)
                graf.DrawImage(shadow, xx, yy)
                shadow.Dispose()
            End If
            If m_border_radius_check Or m_shadow_check Then
                Dim newW As Integer = ww, newH As Integer = hh
                ' The image shrinks by the shadow offsets so the shadow shows at the bottom right.
                ' If that would leave no width or height, the full size is kept.
                If m_shadow_check Then
                    newW -= m_shadow_horizontal : newH -= m_shadow_vertical
                    If newW <= 0 Then
                        newW = ww
                    End If
                    If newH <= 0 Then
                        newH = hh
                    End If
                End If
                ' Rounded image corners are cut only when there is no border style. With a border,
                ' Draw2 rounds only the border path, using the same radius.
                If m_border_radius_check And m_border_style = 0 Then
                    Dim bmpcopy As Bitmap = m_bmp.GetCopyBitmap
                    Dim bmpround As CBmp = MakeRoundedCorners(bmpcopy, m_border_radius, newW, newH)
                    Draw2(graf, bmpround, xx, yy, newW, newH)
                    bmpround.Clear() : bmpcopy.Dispose()
                Else
                    Draw2(graf, m_bmp, xx, yy, newW, newH)
                End If
            Else
                Draw2(graf, m_bmp, xx, yy, ww, hh)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Letterbox fit. w and h get the destination size reduced on one axis to keep the source
    ''' ratio, and x or y is moved by half the leftover. Any zero size leaves all outputs as they
    ''' were. Callers may pass the same variables as destination and output, because the destination
    ''' values are copied in first.
    ''' </summary>
    Public Sub GetBestFitRectMobile(ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal nDestWidth As Integer, ByVal nDestHeight As Integer, ByRef x As Integer, ByRef y As Integer, ByRef w As Integer, ByRef h As Integer)
        If nSrcWidth = 0 Or nSrcHeight = 0 Or nDestWidth = 0 Or nDestHeight = 0 Then Exit Sub
        w = nDestWidth
        h = nDestHeight
        If (nDestWidth / nSrcWidth = nDestHeight / nSrcHeight) Then Exit Sub
        ' A 400×200 source in 300×300 gives 0.75 against 1.5, so the height becomes
        ' Int(300×200/400+0.5) = 150 and y moves by 75.
        If (nDestWidth / nSrcWidth > nDestHeight / nSrcHeight) Then
            w = Int(nDestHeight * nSrcWidth / nSrcHeight + 0.5)
            x += Int((nDestWidth - w) / 2)
        Else
            h = Int(nDestWidth * nSrcHeight / nSrcWidth + 0.5)
            y += Int((nDestHeight - h) / 2)
        End If
    End Sub

    ''' <summary>
    ''' Cover fit. The source is scaled until it fills both sides, so one side overflows, and the
    ''' origin moves back by half the overflow.
    ''' </summary>
    Public Sub GetZoomMobile(ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal nDestWidth As Integer, ByVal nDestHeight As Integer, ByRef x As Integer, ByRef y As Integer, ByRef w As Integer, ByRef h As Integer)
        If nSrcWidth = 0 Or nSrcHeight = 0 Or nDestWidth = 0 Or nDestHeight = 0 Then Exit Sub
        w = nDestWidth
        h = nDestHeight
        If (nDestWidth / nSrcWidth = nDestHeight / nSrcHeight) Then Exit Sub
        ' A 400×200 source in 300×300 gives 0.75 < 1.5, so the width becomes Int(300×400/200+0.5)
        ' = 600 and x moves by -150, with the height staying 300.
        If (nDestWidth / nSrcWidth > nDestHeight / nSrcHeight) Then
            h = Int(nDestWidth * nSrcHeight / nSrcWidth + 0.5)
            y += (-Int(Math.Abs(nDestHeight - h))) / 2
        Else
            w = Int(nDestHeight * nSrcWidth / nSrcHeight + 0.5)
            x += (-Int(Math.Abs(nDestWidth - w))) / 2
        End If
    End Sub

    ''' <summary>
    ''' With keep-ratio the thumbnail is letterboxed on white; otherwise it is stretched. Without a
    ''' bitmap the placeholder is stretched over the whole area.
    ''' </summary>
    Public Overrides Sub DrawThumbnail(ByVal graf As Graphics, ByVal wi As Integer, ByVal hi As Integer)
        If Not m_bmp.Active Then
            graf.DrawImage(m_bmpThumbnail, 0, 0, wi, hi)
            Exit Sub
        End If
        If m_keepratio = 1 Then
            Dim rect As Rectangle
            graf.FillRectangle(Brushes.White, 0, 0, wi, hi)
            GetBmpBestFitRect(wi, hi, rect)
            m_bmp.Draw(graf, rect.X, rect.Y, rect.Width, rect.Height)
        Else
            m_bmp.Draw(graf, 0, 0, wi, hi)
        End If
    End Sub

    ''' <summary>
    ''' Builds the border, radius and shadow CSS once, then adapts the element's own rule, passes it
    ''' to the base export and writes a separate "&lt;userid&gt;Inner" rule for the img tag. On
    ''' desktop it also writes the popup rules.
    ''' </summary>
    Public Overrides Function ExportCSSObject(ByVal fio As KernFileIO.KernFileIO, ByVal strCSSObj As String, ByVal strCSSFrame As String, ByVal userid As String, ByVal zindex As Integer, ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
        Dim shadow_vertical = m_shadow_vertical, shadow_horizontal = m_shadow_horizontal
        ' A popup with no valid size falls back to the bitmap fitted into 800×800.
        If m_PopupW <= 0 Or m_PopupH <= 0 Then
            Dim rect As Rectangle
            GetBmpBestFitRect(800, 800, rect)
            m_PopupW = rect.Width
            m_PopupH = rect.Height
        End If

        Dim strCSSInner As String = ""

        strCSSInner = "position: absolute;"

        Dim ptop As Integer = 0, pright As Integer = 0, pbottom As Integer = 0, pleft As Integer = 0
        GetPadding(ptop, pright, pbottom, pleft)
        Dim borderInset As Integer = 0
        Dim CSSBorder As String = "border:0px;"
        If m_border_style > 0 Then
            ' borderInset covers both sides of the border, so the desktop inner size later
            ' subtracts twice the thickness.
            borderInset = 2 * m_border_thickness
            CSSBorder = "border: " & m_border_thickness & "px"
            Select Case (m_border_style)
                Case 1 'solid
                    CSSBorder &= " solid "
                Case 2 'dotted
                    CSSBorder &= " dotted "
                Case 3 'dashed
                    CSSBorder &= " dashed "
                Case 4 'double
                    CSSBorder &= " double "
                Case 5 ' groove
                    CSSBorder &= " groove "
                Case 6 'ridge
                    CSSBorder &= " ridge "
                Case 7 'InSet
                    CSSBorder &= " inset "
                Case 8 'OutSet
                    CSSBorder &= " outset "
            End Select
            Dim trans As Double, r As Integer, g As Integer, b As Integer, cmodifier As Integer
            Dim col As Color
            m_kernel.FindColorInPalette(m_border_color, trans, r, g, b, cmodifier, -1)
            col = Color.FromArgb(trans * 255, r, g, b)
            ' Alpha as a fraction with one decimal, with any comma replaced by a dot for locales
            ' that use one. An alpha of 128 gives 0.50196, written "0.5".
            Dim sTrans As String = Replace(Format((col.A / 255), "0.0"), ",", ".")
            CSSBorder = CSSBorder & "rgba(" & col.R & "," & col.G & "," & col.B & "," & sTrans & ");"
        End If
        Dim CSSBorderRadius As String = ""
        If m_border_radius_check Then
            Dim strborderradius As String
            strborderradius = "border-radius:" & CStr(m_border_radius) & "px;"
            ' The same declaration is repeated with -webkit- and -moz- prefixes.
            CSSBorderRadius = strborderradius & "-webkit-" & strborderradius & "-moz-" & strborderradius
        End If
        Dim CSSBoxShadow As String = ""
        If m_shadow_check Then
            Dim strboxshadow As String
            strboxshadow = "box-shadow:" & CStr(m_shadow_horizontal) & "px " & CStr(m_shadow_vertical) & "px " & CStr(m_shadow_blur) & "px rgba(" & _
                    m_shadowcolor.R & "," & m_shadowcolor.G & "," & _
                    m_shadowcolor.B & "," & Replace(Format((m_shadowcolor.A / 255), "0.0"), ",", ".") & ");"
            CSSBoxShadow = strboxshadow & "-webkit-" & strboxshadow & "-moz-" & strboxshadow
        Else
            ' Without a shadow the local offsets become 0, so the inner sizes below are not
            ' reduced.
            shadow_horizontal = 0 : shadow_vertical = 0
        End If


        If Not CoreCtx.IsMobile AndAlso m_expandonclick Then
            fio.WriteString("#" & userid & "PopUp {display:none;overflow:hidden;z-index:999}")
            fio.WriteString("#" & userid & "PopUpInner {" & strCSSInner & "width:" & m_PopupW & "px;height:" & m_PopupH & "px;border:0px;overflow:hidden;}")
        End If

        ' Alignment mode 2 is written as centred text. The replacement acts on every "}" in the
        ' rule.
        If (CoreCtx.IsMobile And m_objectwrp.IsChildsAlign = 2) Then
            strCSSObj = strCSSObj.Replace("}", "text-align: center;}")
        End If
        ' min-width is the export width minus the element's left and right padding.
        strCSSObj = strCSSObj.Replace("}", "min-width:" & (w - m_objectwrp.padding_left - m_objectwrp.padding_right).ToString & "px;" & "}")

        If CoreCtx.IsMobile Then
            Dim dicoCss As New Dictionary(Of String, String)
            dicoCss.Add("padding-top", m_objectwrp.padding_top.ToString & "px")
            dicoCss.Add("padding-bottom", m_objectwrp.padding_bottom.ToString & "px")

            ' Mobile height is the element height minus vertical padding, never below 0.
            ' updateStrCSSObj merges these values into the rule.
            Dim newheight As Double = (m_objectwrp.h - m_objectwrp.padding_top - m_objectwrp.padding_bottom)
            If newheight < 0 Then
                newheight = 0
            End If

            dicoCss.Add("height", newheight.ToString & "px")
            dicoCss.Add("min-height", newheight.ToString & "px")

            strCSSObj = updateStrCSSObj(strCSSObj, dicoCss, Nothing)
        End If

        MyBase.ExportCSSObject(fio, strCSSObj, strCSSFrame, userid, zindex, visible, x, y, w, h)

        If CoreCtx.IsMobile Then
            Dim Innerleft As String = "left:0px;"
            Dim Innertop As String = "top:0px;"

            ' Ratios of the export box to the bitmap. The smaller ratio fits the image inside the
            ' box (BESTFIT, MAXWIDTH) and the larger one covers the box (ZOOM).
            Dim scaleWidth As Double = w / m_bmp.Width
            Dim scaleHeight As Double = h / m_bmp.Height
            Dim InnerSize As String = "width:" & m_bmp.Width & "px;"
            Dim InnerSizeH As String = "height:" & m_bmp.Height & "px;"
            Dim boxsizing As String = " box-sizing: border-box; -moz-box-sizing: border-box; -webkit-box-sizing: border-box; "
            Dim strCSSInn As String = ""
            Dim shadowSupp As String = ""

            Select Case m_imageSizing

                Case IMAGE_SIZING.NONE

                    strCSSInn &= ""

                ' A 300×300 box with a 400×200 bitmap gives 0.75 ≤ 1.5, so the width is 300, the
                ' height 150 and the top (300-150)/2 = 75, each size minus its shadow offset.
                Case IMAGE_SIZING.BESTFIT

                    If scaleWidth <= scaleHeight Then
                        InnerSize = "width:" & w - shadow_horizontal & "px;"
                        InnerSizeH = "height:" & (m_bmp.Height * scaleWidth - shadow_vertical) & "px;"
                        Innertop = "top:" & (h - m_bmp.Height * scaleWidth) / 2 & "px;"
                    Else
                        InnerSize = "width:" & (m_bmp.Width * scaleHeight - shadow_horizontal) & "px;"
                        InnerSizeH = "height:" & (h - shadow_vertical) & "px;"
                        Innerleft = "left:" & (w - m_bmp.Width * scaleHeight) / 2 & "px;"
                    End If

                    strCSSInn &= "margin:0 auto;display:block;"

                Case IMAGE_SIZING.STRETCH

                    ' IsFullWidth is -1 when true, which is converted to Boolean here. A
                    ' full-width element lets the image take 100% of the width.
                    If m_objectwrp.IsFullWidth Then
                        InnerSize = ("width:100%;")
                    Else
                        InnerSize = "width:" & w - shadow_horizontal & "px;"
                    End If

                    InnerSizeH = "height:" & h - shadow_vertical & "px;"
                Case IMAGE_SIZING.ZOOM

                    ' Same 300×300 box and 400×200 bitmap: 0.75 < 1.5 takes the Else branch, so
                    ' the width is 400×1.5 = 600, the height 300 and the left (300-600)/2 = -150.
                    If (scaleWidth >= scaleHeight) Then
                        InnerSize = "width:" & w - shadow_horizontal & "px;"
                        InnerSizeH = "height:" & (m_bmp.Height * scaleWidth - shadow_vertical) & "px;"
                        Innertop = "top:" & (h - m_bmp.Height * scaleWidth) / 2 & "px;"
                    Else
                        InnerSize = "width:" & (m_bmp.Width * scaleHeight - shadow_horizontal) & "px;"
                        InnerSizeH = "height:" & (h - shadow_vertical) & "px;"
                        Innerleft = "left:" & (w - m_bmp.Width * scaleHeight) / 2 & "px;"
                    End If
                    strCSSInn &= "margin:0 auto;display:block;"

                Case IMAGE_SIZING.MAXWIDTH
                    If scaleWidth <= scaleHeight Then
                        InnerSize = "width:" & w - shadow_horizontal & "px;"
                        InnerSizeH = "height:" & (m_bmp.Height * scaleWidth - shadow_vertical) & "px;"
                        Innertop = "top:" & (h - m_bmp.Height * scaleWidth) / 2 & "px;"
                    Else
                        InnerSize = "width:" & (m_bmp.Width * scaleHeight - shadow_horizontal) & "px;"
                        InnerSizeH = "height:" & (h - shadow_vertical) & "px;"
                        Innerleft = "left:" & (w - m_bmp.Width * scaleHeight) / 2 & "px;"
                    End If
                    strCSSInn &= "margin:0 auto;display:block;"


            End Select
            strCSSInn = strCSSInn & InnerSize & InnerSizeH & strCSSInner & Innertop & Innerleft & CSSBorder & CSSBorderRadius & CSSBoxShadow & boxsizing
            fio.WriteString("#" & userid & "Inner {" & strCSSInn & "}")
        Else
            ' On desktop the inner size is the export size minus both border widths and the shadow
            ' offset. 200×150 with thickness 2 and offsets of 10 gives 186×136.
            fio.WriteString("#" & userid & "Inner {" & strCSSInner & "width:" & w - borderInset - shadow_horizontal & "px;height:" & h - borderInset - shadow_vertical & "px;" & CSSBorder & CSSBorderRadius & CSSBoxShadow & "}")
        End If


        Return True
    End Function

    ''' <summary>
    ''' Writes a smaller copy beside the source when the element is shown much smaller than the
    ''' file, and returns that copy's path. In every other case, and on any error, it returns the
    ''' original filename.
    ''' </summary>
    Public Function GenerateSmallerImage(ByVal filename As String) As String

        Dim fileInfo As New FileInfo(filename)
        Dim ext As String = fileInfo.Extension.ToLower()
        If (Not validExtensions.Contains(ext)) Then Return filename
        If ext = ".gif" Then Return filename

        ' Without a positive element size, the displayed size cannot be judged.
        If (m_objectwrp.w <= 0) Or (m_objectwrp.h <= 0) Then Return filename

        Try
            Dim bitmp As Bitmap = New Bitmap(filename)
            If (bitmp.Height <= 0) Or (bitmp.Width <= 0) Then bitmp.Dispose() : Return filename
            Dim ratio As Double = bitmp.Width / bitmp.Height
            Dim isHeight As Boolean = False
            Dim displayedSize As Integer = 0
            Dim originalSize As Integer = 0

            ' Portrait and square images compare the element width with the bitmap width;
            ' landscape images compare heights.
            If (ratio <= 1) Then
                isHeight = False
                displayedSize = m_objectwrp.w
                originalSize = bitmp.Width
            Else
                isHeight = True
                displayedSize = m_objectwrp.h
                originalSize = bitmp.Height
            End If

            ' Don't resize if displayedSize is near to the original.
            If (displayedSize + BASESIZE_WIDTH) >= originalSize Then bitmp.Dispose() : Return filename

            ' Use BASESIZE as a reference to resize.
            ' Don't create images bigger than BASESIZE*NUMBER_RESIZES
            If (displayedSize > (BASESIZE_WIDTH * NumberOfResize)) Then bitmp.Dispose() : Return filename

            Dim resizeTo As Integer = 0
            Dim newFilenamePath As String = ""
            ' Picks the step just above the displayed size, as long as the original is bigger than
            ' that step. Displayed 300 and original 1200 stop at i=2 (300 > 240 and 1200 > 480),
            ' which gives 480 px and the suffix "_LMResized_2".
            For i As Integer = NumberOfResize To 1 Step -1
                ' First, find the displayed size that fits
                If (displayedSize > (BASESIZE_WIDTH * (i - 1))) And (originalSize > (BASESIZE_WIDTH * (i))) Then
                    resizeTo = BASESIZE_WIDTH * i
                    newFilenamePath = filename.Substring(0, filename.LastIndexOf(".")) & SIZE_STRING & i
                    Exit For
                End If
            Next
            If (resizeTo = 0) Then bitmp.Dispose() : Return filename

            Dim NewWidth As Integer = 0, NewHeight As Integer = 0

            ' The other side follows the ratio. A 1200×1600 portrait resized to a width of 480
            ' gets a height of 480/0.75 = 640.
            If isHeight Then
                NewHeight = resizeTo
                NewWidth = resizeTo * ratio
            Else
                NewWidth = resizeTo
                NewHeight = resizeTo / ratio
            End If


            Dim imgOutput As Bitmap = New Bitmap(NewWidth, NewHeight)
            Dim g As Graphics = Graphics.FromImage(imgOutput)

            ' set parameters to create a high quality thumbnail
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

            ' draw the source image scaled on the destination bitmap
            g.DrawImage(bitmp, New Rectangle(0, 0, NewWidth, NewHeight), New Rectangle(0, 0, bitmp.Width, bitmp.Height), GraphicsUnit.Pixel)
            g.Dispose()
            bitmp.Dispose()


            Dim ext_output As String = ext
            Dim fileFormat As Imaging.ImageFormat = Imaging.ImageFormat.Png

            Select Case ext
                Case ".jpg", ".jpeg"
                    fileFormat = Imaging.ImageFormat.Jpeg
                Case ".gif"  ' Saving as gif is bad for quality
                ' Everything that is not JPEG is saved as PNG with a .png extension.
                Case Else
                    ' Like gif could be animated, PNG format is the best format in this case. use it as default
                    ext_output = ".png"
                    fileFormat = Imaging.ImageFormat.Png
            End Select

            newFilenamePath = newFilenamePath & ext_output

            imgOutput.Save(newFilenamePath, fileFormat)
            imgOutput.Dispose()

            Return newFilenamePath

        Catch ex As Exception
            Return filename
        End Try

    End Function

    ''' <summary>
    ''' Used on mobile before saving. It makes sure the export copy of the image exists, then
    ''' shrinks that copy in place when its diagonal exceeds the limit for m_imgOutputSize. Every
    ''' error is silently ignored.
    ''' </summary>
    Public Sub ResizeImageFileForHTML()
        Dim filenameRelTo As String = ""

        Try
            If m_filename <> "" Then
                Dim f As Integer = GetFileLocation(m_filename)
                ' Locations other than local and UNC are left alone.
                If (f <> GFL_LOCAL) And (f <> GFL_UNC) Then Exit Sub
                Dim fileLoc As FileInfo = New FileInfo(m_filename) ' source
                Dim ext As String = fileLoc.Extension.ToLower()
                If Not (validExtensions.Contains(ext)) Then Exit Sub

                If (m_filename.IndexOf(m_kernel.WebPath) >= 0) Then
                    filenameRelTo = m_filename ' the file is already copied to the webpath
                Else
                    ' Result codes 0 and 1 skip the copy. Otherwise the source is copied when the
                    ' target is missing or its bytes differ.
                    Dim er As Integer = m_kernel.GetExportName(m_filename, filenameRelTo)
                    If (er <> 0) And (er <> 1) Then

                        fileLoc = New FileInfo(filenameRelTo)
                        IO.Directory.CreateDirectory(fileLoc.DirectoryName)
                        Dim ok As Boolean = False
                        If (IO.File.Exists(m_filename)) Then ok = True
                        If (IO.File.Exists(filenameRelTo)) Then
                            If CompareBinary(m_filename, filenameRelTo) Then ok = False
                        End If
                        If ok Then IO.File.Copy(m_filename, filenameRelTo, True)
                    End If
                End If

                ' ORIGINAL is 0 and so counts as False, and desktop has no dictionary entries, so
                ' only mobile quality levels go on.
                If (IO.File.Exists(filenameRelTo)) AndAlso (m_imgOutputSize) AndAlso (imgOutputSizes.ContainsKey(m_imgOutputSize)) Then
                    Dim resizeTo As Integer = imgOutputSizes(m_imgOutputSize)

                    Dim bitm As Bitmap = New Bitmap(filenameRelTo)

                    ' Scales by the diagonal. A 4000×3000 image has a diagonal of 5000, which
                    ' MEDIUM's 1024 turns into a ratio of 0.2048 and a 819×614 result. Images
                    ' already within the limit are left unchanged.
                    Dim oHipotenuse As Integer = Math.Sqrt((Math.Pow(bitm.Width, 2) + (Math.Pow(bitm.Height, 2))))
                    Dim ratioHipotenuse As Double = resizeTo / oHipotenuse

                    If (ratioHipotenuse < 1) And (ratioHipotenuse > 0) Then

                        Dim NewWidth As Integer = CInt(bitm.Width * ratioHipotenuse)
                        Dim NewHeight As Integer = CInt(bitm.Height * ratioHipotenuse)

                        Dim imgOutput As Bitmap = New Bitmap(NewWidth, NewHeight)
                        Dim g As Graphics = Graphics.FromImage(imgOutput)

                        ' set parameters to create a high quality thumbnail
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

                        ' draw the source image scaled on the destination bitmap
                        g.DrawImage(bitm, New Rectangle(0, 0, NewWidth, NewHeight), New Rectangle(0, 0, bitm.Width, bitm.Height), GraphicsUnit.Pixel)
                        g.Dispose()
                        bitm.Dispose()

                        Dim fileFormat As Imaging.ImageFormat = Imaging.ImageFormat.Png

                        Select Case ext
                            Case ".jpg", ".jpeg"
                                fileFormat = Imaging.ImageFormat.Jpeg
                            Case Else
                                ' Like gif could be animated, PNG format is the best format in this case. use it as default
                                ext = ".png"
                                fileFormat = Imaging.ImageFormat.Png
                        End Select

                        ' The name is cut at the first occurrence of ext and ext is appended
                        ' again, so the resized image overwrites the export file in place.
                        filenameRelTo = filenameRelTo.Substring(0, filenameRelTo.IndexOf(ext))
                        filenameRelTo = filenameRelTo & ext

                        imgOutput.Save(filenameRelTo, fileFormat)
                        imgOutput.Dispose()

                    Else
                        bitm.Dispose()
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the src path for the img tag. A local file with an accepted extension is copied to
    ''' its export location, preceded on desktop by a smaller variant. Other locations are returned
    ''' unchanged. Otherwise the element is rendered to a PNG next to the HTML page.
    ''' </summary>
    Public Function GetImageFilenameForHTML() As String
        Dim filenameAbs As String = ""
        Dim filenameRelTo As String = ""
        Dim filenameToCopy As String = ""
        Dim newFilenameRelTo As String = ""

        If m_filename <> "" Then

            Dim f As Integer = GetFileLocation(m_filename)
            If (f <> GFL_LOCAL) And (f <> GFL_UNC) Then Return m_filename
            Dim fileLoc As FileInfo = New FileInfo(m_filename)
            Dim ext As String = fileLoc.Extension.ToLower()

            'Check if extension is correct
            If (validExtensions.Contains(ext)) Then
                If (m_filename.IndexOf(m_kernel.WebPath) >= 0) Then
                    filenameAbs = m_filename ' the file is already copied to the webpath
                Else

                    Dim er As Integer = 0
                    ' Resize image to improve performance. Don't will resize in mobile supporting relative sizes
                    If (Not CoreCtx.IsMobile) Then filenameToCopy = GenerateSmallerImage(m_filename)

                    ' When a smaller variant was made, it is copied to its own export name and
                    ' then deleted from beside the source. The full file is still copied below.
                    If (filenameToCopy <> "") And (m_filename <> filenameToCopy) Then

                        ' copy this new smaller file instead the originalone
                        er = m_kernel.GetExportName(filenameToCopy, newFilenameRelTo)
                        If (er <> 0) And (er <> 1) Then
                            m_kernel.FCopyCheckDate(filenameToCopy, newFilenameRelTo)
                        End If
                        fileLoc = New FileInfo(filenameToCopy)
                        fileLoc.Delete()
                    End If

                    er = m_kernel.GetExportName(m_filename, filenameAbs)
                    If (er <> 0) And (er <> 1) Then
                        fileLoc = New FileInfo(filenameAbs)
                        IO.Directory.CreateDirectory(fileLoc.DirectoryName)
                        m_kernel.FCopyCheckDate(m_filename, filenameAbs)
                    End If
                End If

                If (filenameToCopy <> "") And (filenameToCopy <> m_filename) Then
                    Return m_kernel.FileToRelatifPathWeb(newFilenameRelTo)
                Else
                    Return m_kernel.FileToRelatifPathWeb(filenameAbs)
                End If
            End If
        End If
        ' The rendered file is <page name>_<object name>.png in an "images" folder beside the
        ' current HTML page.
        Dim htmlname As String
        m_kernel.GetCurrentHTMLName(htmlname)
        Dim fileLoc2 As FileInfo = New FileInfo(htmlname)
        '                                       relative path a current document            /images/XXXXX_objname.ext    XXXXX = Filename, objname = m_objectwrp.objectname
        IO.Directory.CreateDirectory(fileLoc2.DirectoryName & "\images")
        filenameAbs = fileLoc2.DirectoryName & "\images\" & fileLoc2.Name.Substring(0, fileLoc2.Name.Length - fileLoc2.Extension.Length) & "_" & m_objectwrp.objectname & ".png"
        Dim filenameTmp As String = fileLoc2.DirectoryName & "\images\" & fileLoc2.Name.Substring(0, fileLoc2.Name.Length - fileLoc2.Extension.Length) & "_" & m_objectwrp.objectname & "tmp.png"

        filenameRelTo = m_kernel.FileToRelatifPathWeb(filenameAbs)

        ' remove border
        Dim shadow As Boolean = m_shadow_check
        m_shadow_check = False
        Dim border As Boolean = m_border_radius_check
        m_border_radius_check = False
        Dim borderstyle As Integer = m_border_style
        m_border_style = 0
        Try

            Dim w As Integer = m_objectwrp.w, h As Integer = m_objectwrp.h
            Dim imageOut As CBmp = New CBmp(w, h, Imaging.PixelFormat.Format32bppArgb)
            Dim graf As Graphics = imageOut.GetGraphics
            Draw(graf, 0, 0, w, h)
            imageOut.Export(filenameTmp, Imaging.ImageFormat.Png)
            imageOut.Clear()
            imageOut = Nothing
        Catch ex As Exception
            Return ""
        Finally
            m_shadow_check = shadow
            m_border_radius_check = border
            m_border_style = borderstyle
        End Try
        Return m_vbh.OptimiseFileCompare(m_kernel, filenameAbs, filenameTmp)
    End Function

    ''' <summary>
    ''' Opens the element's div and writes the img tag. The div stays open until
    ''' ExportHTMLLayoutObjectNext closes it. The popup div comes first, when enabled, and shows the
    ''' same image.
    ''' </summary>
    Public Overrides Function ExportHTMLLayoutObjectPre(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameStart As String, ByVal strFrameEnd As String, ByVal alt As String, ByVal userid As String, ByRef tab As Integer) As Boolean
        Dim filenameRelTo1 As String = GetImageFilenameForHTML()
        If m_expandonclick Then
            fio.WriteString("<div id='" & userid & "PopUp'>")
            fio.WriteString("  <img id='" & userid & "PopUpInner' src='" & filenameRelTo1 & "' alt='' />")
            fio.WriteString("</div>")
        End If


        If CoreCtx.IsMobile Then

            Dim str_link_start As String = "", str_link_end As String = ""
            If CoreCtx.IsMobile Then
                Dim br As LMHypKernelWrp11.CLMBranch = Nothing
                ' On mobile a link from branch 0 wraps the image, using the branch's transition
                ' effect.
                m_objectwrp.GetBranch(0, br)
                If br.IsBranchingSomewhere Then
                    Dim link_str As String = br.GetLinkToForjQuery
                    str_link_start = "<a href=""" & link_str & """ data-transition=""" & br.jQEffect & """ >"
                    str_link_end = "</a>"
                End If
            End If

            Dim sFullWidthCSS As String = ""
            ' Only full-width elements get layout classes, and NONE and STRETCH add none.
            If (m_objectwrp.IsFullWidth) Then
                Select Case m_imageSizing
                    Case IMAGE_SIZING.BESTFIT
                        sFullWidthCSS = "class='img-full-width img-bestfit object-is-container'"
                    Case IMAGE_SIZING.ZOOM
                        sFullWidthCSS = "class='img-full-width img-zoom object-is-container'"
                    Case IMAGE_SIZING.MAXWIDTH
                        sFullWidthCSS = "class='img-full-width img-maxwidth object-is-container'"

                End Select
            End If


            fio.WriteString("<div id='" & userid & "' " & sFullWidthCSS & ">")
            ' The data attributes carry the bitmap's own pixel size.
            fio.WriteString("   " & str_link_start & "<img id='" & userid & "Inner' src='" & filenameRelTo1 & "' data-img-width='" & m_bmp.Width & "px' data-img-height='" & m_bmp.Height & "px' alt=""" & alt & """ />" & str_link_end)
            Return True
        End If

        If strFrameStart.Count > 0 Then
            fio.WriteString("<div id='" & userid & "'>")
            fio.WriteString("    " & strFrameStart)
            fio.WriteString("       <img id='" & userid & "Inner' src='" & filenameRelTo1 & "' alt=""" & alt & """ />")
            fio.WriteString("    " & strFrameEnd)
            ' Two extra indent levels account for the frame markup wrapped around the img.
            tab += 2
        Else
            fio.WriteString("<div id='" & userid & "'>")
            fio.WriteString("   <img id='" & userid & "Inner' src='" & filenameRelTo1 & "' alt=""" & alt & """ />")
        End If
        Return True
    End Function

    Public Overrides Function ExportHTMLLayoutObjectNext(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameEnd As String, ByRef tab As Integer) As Boolean
        fio.WriteString("</div>")
        Return True
    End Function

    ''' <summary>
    ''' Registers the element with the page script on desktop. When expand-on-click is on, it
    ''' defines &lt;name&gt;.PopUp, which the OnClick action added by ExpandPopupSyncroJavscript
    ''' calls with the popup size.
    ''' </summary>
    Public Overrides Function ExportToDHTML(ByVal fio As KernFileIO.KernFileIO, ByVal userid As String, ByVal strBaseParam As String) As Boolean
        If Not CoreCtx.IsMobile Then
            fio.WriteString("LMObjects[objindex++] = LMImage(" & strBaseParam & ");")
            fio.WriteString("if(is.ns) " & userid & "=FindTagFromId('" & userid & "');")
        Else
            fio.WriteString(strBaseParam)
        End If
        If m_expandonclick Then fio.WriteString(ObjectName & ".PopUp=new Function(""LMImageOpenPopUp('" & userid & "'," & m_PopupW & "," & m_PopupH & ");"");")
        Return True
    End Function

    Public Overrides Function GetPresetName() As String
        Return "Img"
    End Function

    ''' <summary>
    ''' Fits the bitmap into the element box with the ratio kept and resizes it in memory. The
    ''' result can be smaller than the element on one axis.
    ''' </summary>
    Public Sub ResizeBMPFormMemmory()
        Dim xx As Integer = 0, yy As Integer = 0, ww As Integer = m_objectwrp.w, hh As Integer = m_objectwrp.h
        GetBestFitRectMobile(m_bmp.Width, m_bmp.Height, ww, hh, xx, yy, ww, hh)
        m_bmp.BitmapResize(ww, hh)
    End Sub

    ''' <summary>
    ''' With a file, the bitmap is loaded or reloaded whenever its size differs from the element.
    ''' Starting again from the file avoids resizing an already resized bitmap. A letterboxed result
    ''' never matches exactly, so such elements reload on each call.
    ''' </summary>
    Public Overrides Sub ReGenerate()


        If m_filename <> "" Then
            If Not m_bmp.Active Then
                m_bmp = New LMUtilRes11.CBmp(m_filename)
                If m_bmp.Width <> m_objectwrp.w Or m_bmp.Height <> m_objectwrp.h Then
                    ResizeBMPFormMemmory()
                End If
            Else
                If m_bmp.Width <> m_objectwrp.w Or m_bmp.Height <> m_objectwrp.h Then
                    m_bmp.Clear()
                    m_bmp = New LMUtilRes11.CBmp(m_filename)
                    ResizeBMPFormMemmory()
                End If
            End If
        Else
            ' Without a file the bitmap is rebuilt from the masks. With no masks it stays cleared
            ' and inactive, so Draw shows the placeholder.
            m_bmp.Clear()
            Dim count As Integer = m_masks.Count
            If count = 0 Then Exit Sub
            Dim i As Integer
            For i = 0 To count - 1
                Dim rr As Integer, gg As Integer, bb As Integer, alpha As Double, cmodifier As Integer
                ' Each mask's colour name is resolved through the palette into transparency and
                ' RGB before ApplyMaskColor uses it at the element's size.
                m_kernel.FindColorInPalette(m_masks(i).maskcolor.name, alpha, rr, gg, bb, cmodifier, -1)

                m_masks(i).maskcolor.transparence = alpha
                m_masks(i).maskcolor.r = rr
                m_masks(i).maskcolor.g = gg
                m_masks(i).maskcolor.b = bb
            Next
            m_bmp.ApplyMaskColor(m_objectwrp.w, m_objectwrp.h, m_masks, m_srcfilename)
        End If
    End Sub

    Public Overrides Function GetPropertyClass() As Object
        Return m_netcomclass
    End Function

    ''' <summary>
    ''' Returns only the file name, and only for an existing local file. It is empty for no file,
    ''' web addresses or missing files.
    ''' </summary>
    Public Overrides Function GetInfo() As String
        If m_filename = "" Then
            Return ""
        End If
        If m_filename.ToUpper.StartsWith("HTTP") Then
            Return ""
        End If
        If Not File.Exists(m_filename) Then
            Return ""
        End If
        Try
            Dim fi As System.IO.FileInfo
            fi = New FileInfo(m_filename)
            Return fi.Name
        Catch ex As Exception
            Return m_kernel.FileToRelatifPath(m_filename)
        End Try

    End Function

    ''' <summary>
    ''' Copies every setting from another image element and rebuilds its own bitmap. m_masks is an
    ''' array reference, so both elements then share the same CMask objects.
    ''' </summary>
    Public Overrides Sub CopyFrom(ByVal obj As KernelManageObject.CLMManageObject)
        Dim img As OBJImg = DirectCast(obj, OBJImg)

        m_filename = img.m_filename
        m_keepratio = img.m_keepratio
        m_expandonclick = img.m_expandonclick
        m_srcfilename = img.m_srcfilename
        m_PopupW = img.m_PopupW
        m_PopupH = img.m_PopupH
        m_masks = img.m_masks
        m_border_style = img.m_border_style
        m_border_thickness = img.m_border_thickness
        m_border_color = img.m_border_color
        m_border_radius_check = img.m_border_radius_check
        m_border_radius = img.m_border_radius
        m_shadow_check = img.m_shadow_check
        m_shadow_horizontal = img.m_shadow_horizontal
        m_shadow_vertical = img.m_shadow_vertical
        m_shadow_blur = img.m_shadow_blur
        m_shadowcolor = img.m_shadowcolor
        m_imageSizing = img.m_imageSizing
        m_imgOutputSize = img.m_imgOutputSize
        ' The copy gets its own bitmap, so a regenerate of one object leaves the other's alone.
        m_bmp = New LMUtilRes11.CBmp()
        ReGenerate()

    End Sub

    ''' <summary>
    ''' Fits the bitmap inside nDestWidth×nDestHeight with centring offsets; ReGenerate runs first
    ''' if needed. With keep-ratio off, no bitmap or any zero size, the full destination rectangle
    ''' at 0,0 is returned.
    ''' </summary>
    Public Sub GetBmpBestFitRect(ByVal nDestWidth As Integer, ByVal nDestHeight As Integer, ByRef rect As Rectangle)
        rect.X = 0
        rect.Y = 0
        rect.Width = nDestWidth
        rect.Height = nDestHeight
        If m_keepratio = 0 Then Exit Sub
        If Not m_bmp.Active Then ReGenerate()
        If Not m_bmp.Active Then Exit Sub
        Dim nSrcWidth As Integer = m_bmp.Width
        Dim nSrcHeight As Integer = m_bmp.Height
        If nSrcWidth = 0 Or nSrcHeight = 0 Or nDestWidth = 0 Or nDestHeight = 0 Then Exit Sub
        If (nDestWidth / nSrcWidth = nDestHeight / nSrcHeight) Then Exit Sub
        If (nDestWidth / nSrcWidth > nDestHeight / nSrcHeight) Then
            rect.Width = Int(nDestHeight * nSrcWidth / nSrcHeight + 0.5)
            rect.X = Int((nDestWidth - rect.Width) / 2)
        Else
            rect.Height = Int(nDestWidth * nSrcHeight / nSrcWidth + 0.5)
            rect.Y = Int((nDestHeight - rect.Height) / 2)
        End If
    End Sub

    ''' <summary>
    ''' On desktop with keep-ratio, a requested size is replaced by the bitmap fitted inside it, so
    ''' dragging a 400×200 image to 300×300 gives 300×150. The position is not changed.
    ''' </summary>
    Public Overrides Sub SizeChange(ByRef xi As Integer, ByRef yi As Integer, ByRef wi As Integer, ByRef hi As Integer)
        If CoreCtx.IsMobile Then Exit Sub
        If m_keepratio = 1 Then
            Dim rect As New Rectangle
            GetBmpBestFitRect(wi, hi, rect)
            If (wi = rect.Width) And (hi = rect.Height) Then
                Exit Sub
            End If
            wi = rect.Width
            hi = rect.Height
        End If
    End Sub

    ''' <summary>
    ''' Desktop defaults to 240×180 and mobile to 200×150. An existing element size wins when either
    ''' side is nonzero.
    ''' </summary>
    Public Overrides Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
        If Not CoreCtx.IsMobile Then
            w = BASESIZE_WIDTH : h = 180
        Else
            w = 200 : h = 150
        End If

        If (m_objectwrp.w <> 0 Or m_objectwrp.h <> 0) Then
            w = m_objectwrp.w
            h = m_objectwrp.h
        End If

    End Sub

    Public Overrides Function WantLink() As Integer
        Return 1
    End Function

    Public Overrides Function WantDefaultMouseEvents() As Boolean
        Return True
    End Function

    Public Overrides Function WantDefaultVisualActions() As Boolean
        Return True
    End Function

    Public Overrides Function WantDefaultControlBarActions() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' On mobile the anchors come from the sizing mode converted to Boolean. NONE (0) anchors no
    ''' side, MAXWIDTH anchors only left and right, and the other modes anchor all four.
    ''' </summary>
    Public Overrides Sub GetAnchorFlags(ByRef bMove As Boolean, ByRef bForceProportional As Boolean, ByRef bLeft As Boolean, ByRef bTop As Boolean, ByRef bRight As Boolean, ByRef bBottom As Boolean)
        bMove = True
        bForceProportional = m_keepratio
        bLeft = True : bRight = True : bTop = True : bBottom = True
        If CoreCtx.IsMobile Then
            bForceProportional = False
            bLeft = m_imageSizing
            bRight = m_imageSizing
            bTop = Not (m_imageSizing = IMAGE_SIZING.MAXWIDTH) And m_imageSizing
            bBottom = Not (m_imageSizing = IMAGE_SIZING.MAXWIDTH) And m_imageSizing
        End If
    End Sub

    ''' <summary>
    ''' Keeps one TabImage per dll name in m_tabelems. Later calls Reset it for this element instead
    ''' of creating a new one.
    ''' </summary>
    Public Overrides Sub ShowTabElement(ByVal tab As TabPage)
        Dim tabimg As TabImage
        If Not m_tabelems.ContainsKey(m_objectwrp.dllname) Then
            tabimg = New TabImage(Me, m_objectwrp)
            tabimg.BackColor = Color.FromKnownColor(KnownColor.Control)
            tabimg.ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            tabimg.Init()
            m_tabelems.Add(m_objectwrp.dllname, tabimg)
        Else
            tabimg = DirectCast(m_tabelems(m_objectwrp.dllname), TabImage)
            tabimg.Reset(Me, m_objectwrp)
        End If
        tab.Controls.Add(tabimg)
    End Sub

    Public Overrides Sub SetTabOptions(ByVal tab As Object)
        tab.Init(m_objectwrp, "Img")
        tab.Visible = True
    End Sub

    Public Overrides Sub SetTabActions(ByVal tab As Object)
        Dim eventsName() As String, eventsDescription() As String
        m_objectwrp.GetEventsName(eventsName)
        m_objectwrp.GetEventsDescription(eventsDescription)
        tab.Init(m_objectwrp, "", True, True, eventsName, eventsDescription)
        tab.Visible = True
    End Sub

    Public Overrides Sub SetTabRollOver(ByVal tab As Object)
        tab.Init(m_objectwrp, "")
        tab.Visible = True
    End Sub

    Public Overrides Function GetTabLink(ByVal tab As Object) As Object
        Return tab
    End Function

    Public Overrides Sub SetTabPosition(ByVal tab As Object)
        ' With keep-ratio the position tab gets the proportion from GetProp, so width and height
        ' stay tied.
        If m_keepratio = 1 Then
            Dim prop As Double = GetProp()
            tab.InitTP(m_objectwrp, True, True, True, False, True, True, True, True, True, True, prop)
        Else
            tab.InitTP(m_objectwrp, True, True, True, False, True, True, True, True, True)
        End If
        tab.Visible = True
    End Sub

    ''' <summary>
    ''' Width over height of the bitmap, or of the element when no bitmap is loaded.
    ''' </summary>
    Public Function GetProp() As Double
        If m_bmp.Active Then Return m_bmp.Width / m_bmp.Height
        Return m_objectwrp.w / m_objectwrp.h
    End Function

    ''' <summary>
    ''' Accepts a dropped file when its lower-cased extension is in the list.
    ''' </summary>
    Public Overrides Function SupportFileDropped(ByVal filename As String) As Boolean
        Dim fileo As New FileInfo(filename), ext As String
        ext = fileo.Extension.ToLower
        Dim listImportExt As String() = ".bmp,.cut,.dcx,.dcm,.dds,.exr,.fits,.fit,.ftx,.hdr,.icns,.ico,.cur,.iff,.iwi,.gif,.jpg,.jpe,.jpeg,.jp2,.lbm,.lif,.mdl,.pal,.pcd,.pcx,.pic,.png,.pbm,.pgm,.pnm,.pnm,.pix,.psd,.psp,.pxr,.raw,.rot,.sgi,.bw,.rgb,.rgba,.texture,.tga,.tif,.tpl,.utx,.wal,.vtf,.wdp,.hdp,.xpm".Split(","c)
        For Each sExt As String In listImportExt
            If sExt = ext Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Applies the property-bag JSON after the base class. "imgFile" becomes an absolute path with
    ''' backslashes, and a failure there is ignored.
    ''' </summary>
    Protected Overrides Sub ApplyPropertyBagToObject(ByRef jsonDataContent As LitJson.JsonData)
        MyBase.ApplyPropertyBagToObject(jsonDataContent)

        Try
            ' case of default image
            If jsonDataContent.Contains("imgFile") AndAlso CStr(jsonDataContent("imgFile")) <> "NULL" Then
                m_filename = m_kernel.FileToAbsolutePath(CStr(jsonDataContent("imgFile")))
                m_filename = m_filename.Replace("/", "\")
            End If
        Catch ex As Exception
        End Try

        ' Each mask's file name is reduced to its last part and looked up under ./masks/, and its
        ' colour is resolved through the palette. m_masks is replaced only after every entry has
        ' been read, so an error or an empty list keeps the old masks.
        If jsonDataContent.Contains("masks") Then
            Dim newMasks() As LMUtilRes11.CMask
            Dim mData As LitJson.JsonData = jsonDataContent("masks")

            Try
                If mData.Count > 0 Then
                    ReDim newMasks(mData.Count - 1)
                    Dim imask As Integer = 0
                    For imask = 0 To newMasks.Length - 1
                        newMasks(imask) = New LMUtilRes11.CMask()

                        Dim maskfilename As String = mData(imask)("mskFile").ToString()
                        newMasks(imask).filename = m_kernel.FileToAbsolutePath("./masks/" & Path.GetFileName(maskfilename))

                        Dim valuehexColor As String = mData(imask)("color").ToString()
                        Dim alpha As Double, rr As Integer, gg As Integer, bb As Integer, cmodifier As Integer
                        m_kernel.FindColorInPalette(valuehexColor, alpha, rr, gg, bb, cmodifier, 0)

                        newMasks(imask).maskcolor.r = rr
                        newMasks(imask).maskcolor.g = gg
                        newMasks(imask).maskcolor.b = bb
                        newMasks(imask).maskcolor.name = valuehexColor

                    Next
                    m_masks = newMasks

                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

End Class
