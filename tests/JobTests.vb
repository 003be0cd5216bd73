Imports System.ComponentModel
Imports System.Reflection
Imports LMWebCreatorKernelRes11

''' <summary>One test a job of ../shared/JOBS.md, started from HostApp as a user would.</summary>
Public Class JobTests
    Inherits HostTest

    ''' <summary>The value-type and text settings of an element, by field name.</summary>
    Private Shared Function Settings(ByVal img As RenvoDor.OBJImg) As Dictionary(Of String, Object)
        ' Only fields whose type is a value type or String are collected, so reference-typed
        ' fields are left out. Assert.Equal on two such dictionaries then compares the settings
        ' value by value. Color is a structure, so a shadow colour's alpha is compared too.
        Return GetType(RenvoDor.OBJImg).GetFields().Where(Function(f) f.FieldType.IsValueType OrElse f.FieldType Is GetType(String)).
            ToDictionary(Function(f) f.Name, Function(f) f.GetValue(img))
    End Function

    ''' <summary>Picks a colour in a palette combo as a user does.</summary>
    Private Shared Sub Choose(ByVal combo As UCLibColorCombo, ByVal name As String)
        ' The palette combo is a user control wrapping a plain ComboBox, and the first inner
        ' ComboBox found is the list a user picks from.
        Dim inner As ComboBox = combo.Controls.OfType(Of ComboBox)().First()
        inner.SelectedItem = name
        ' In WinForms, setting SelectedItem from code does not raise SelectionChangeCommitted. The
        ' protected OnSelectionChangeCommitted is therefore invoked through reflection so the
        ' palette reacts as it would to a user's pick.
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(inner, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' A colour is dark only when all three channels are below 100. Yellow (R and G at 255) and
    ''' white fail this, so a dark pixel on a yellow picture can only come from a border.
    ''' </summary>
    Private Shared Function IsDark(ByVal c As Color) As Boolean
        Return c.R < 100 AndAlso c.G < 100 AndAlso c.B < 100
    End Function

    <Fact>
    Public Sub Job01_InsertImageShowsPlaceholderBox()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Assert.Equal({"Img1", "RENVODOR.DLL", "240", "180"}, {obj.objectname, obj.dllname, CStr(obj.w), CStr(obj.h)})
        Assert.IsType(Of RenvoDor.TabImage)(Host.m_UcElement.TabImage.Controls(0))
        ' (120, 90) is the centre of the default 240 x 180 element. With no file chosen, it must
        ' render as the flat grey 185, 185, 185 rather than the white Render clears to.
        Assert.Equal(Color.FromArgb(185, 185, 185).ToArgb(), Render(obj).GetPixel(120, 90).ToArgb())
    End Sub

    <Fact>
    Public Sub Job02_ChosenFileIsDrawnWithItsRatioAndPopupSize()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Dim photo As String = WriteImage("photo.png", 400, 200)
        ' The answer must be queued before the click, because PerformClick shows the open dialog
        ' modally. Only the timer started by Answer can then fill it in and close it.
        AnswerFile(photo)
        Ctl(Of Button)("butFNSelUp").PerformClick()
        Assert.Equal(photo, Img(obj).Filename)
        ' The 400 x 200 picture is fitted to the element's 240 width keeping its 2:1 ratio, so the
        ' height becomes 240 / 2 = 120. The popup size takes the picture's own 400 x 200.
        Assert.Equal({240, 120, 400, 200}, {obj.w, obj.h, Img(obj).m_PopupW, Img(obj).m_PopupH})
        ' (120, 60) is the centre of the resized 240 x 120 element. It shows the picture's
        ' SteelBlue, the fill WriteImage uses when no colour is given.
        Assert.Equal(Color.SteelBlue.ToArgb(), Render(obj).GetPixel(120, 60).ToArgb())

        ' An empty URL answered with OK leaves the earlier file in place, so empty input is not
        ' taken as a filename.
        Answer(Of FormURL)(Sub(d) d.txtURL.Text = "")
        Ctl(Of Button)("butUrl").PerformClick()
        Assert.Equal(photo, Img(obj).Filename)
        ' A URL is stored as given. A CBmp built from it stays inactive, since GetFileLocation
        ' returns 2 for any text containing "://".
        Answer(Of FormURL)(Sub(d) d.txtURL.Text = "http://example.com/a.png")
        Ctl(Of Button)("butUrl").PerformClick()
        Assert.Equal("http://example.com/a.png", Img(obj).Filename)
    End Sub

    <Fact>
    Public Sub Job03_DroppedImageIsTakenOtherFilesRefused()
        StartHost()
        Dim photo As String = WriteImage("drop.jpg", 300, 300)
        ' No element is inserted first, yet after the drop the selected element holds the photo.
        ' DropFile's result tells whether the file was taken.
        Assert.True(Host.DropFile(photo))
        Assert.Equal(photo, Img(Host.Selected).Filename)
        Dim notes As String = Path.Combine(Folder, "notes.txt")
        File.WriteAllText(notes, "not an image")
        ' A text file is refused, and the selected element keeps the earlier photo.
        Assert.False(Host.DropFile(notes))
        Assert.Equal(photo, Img(Host.Selected).Filename)
    End Sub

    <Fact>
    Public Sub Job04_EachBorderStyleCornersAndShadowAreDrawn()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Host.DropFile(WriteImage("photo.png", 240, 180, Color.Yellow))
        Dim thickness As TextBox = Ctl(Of TextBox)("TextBorderThickness")
        ' Enter commits "6". The non-numeric "thick" with Enter is not stored, and Escape after
        ' "9" puts the box text back to the stored 6; the assert below checks both.
        Key(thickness, "6", Keys.Enter)
        Key(thickness, "thick", Keys.Enter)
        Key(thickness, "9", Keys.Escape)
        Assert.Equal({6, 6}, {Img(obj).m_border_thickness, CInt(thickness.Text)})
        ' Each of the line styles 1 to 8 must draw something dark in column x = 2, which lies
        ' inside the 6-pixel border. The centre must stay the picture's yellow, so no style paints
        ' over the middle.
        For style As Integer = 1 To 8
            Ctl(Of ComboBox)("ComboBorderLineStyle").SelectedIndex = style
            Dim drawn As Bitmap = Render(obj)
            Assert.Equal(style, Img(obj).m_border_style)
            Assert.True(Enumerable.Range(0, obj.h).Any(Function(y) IsDark(drawn.GetPixel(2, y))), "style " & style)
            Assert.Equal(Color.Yellow.ToArgb(), drawn.GetPixel(120, 90).ToArgb())
        Next
        ' The border colour is kept as the palette entry's name, not as RGB values.
        Choose(Ctl(Of UCLibColorCombo)("UcLibColorBorder"), "GlobalColor2")
        Assert.Equal("GlobalColor2", Img(obj).m_border_color)

        Ctl(Of ComboBox)("ComboBorderLineStyle").SelectedIndex = 0
        Ctl(Of CheckBox)("CheckBorderRadius").Checked = True
        ' With the border style back at 0 and rounded corners on, the corner pixel (0, 0) is left
        ' as the white background Render starts from.
        Assert.Equal(Color.White.ToArgb(), Render(obj).GetPixel(0, 0).ToArgb())
        Ctl(Of CheckBox)("CheckShadow").Checked = True
        Dim shadowed As Bitmap = Render(obj)
        ' Five pixels in from the right edge, the shadow must give a red channel between 100 and
        ' 160. Both yellow and white have red 255, so only a greyed pixel passes.
        Assert.InRange(CInt(shadowed.GetPixel(obj.w - 5, 90).R), 100, 160)
        Assert.Equal(Color.Yellow.ToArgb(), shadowed.GetPixel(120, 90).ToArgb())
    End Sub

    <Fact>
    Public Sub Job05_HeightFollowsWidthWhileRatioIsKept()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Host.DropFile(WriteImage("photo.png", 400, 200))
        Dim position As LMTabPosition = DirectCast(Host.m_UcElement.TabPosition.Controls(0), LMTabPosition)
        Key(position.txtW, "300", Keys.Enter)
        ' The picture is 2:1, so typing width 300 with the ratio kept gives height 300 / 2 = 150.
        Assert.Equal({300, 150}, {obj.w, obj.h})

        Ctl(Of CheckBox)("chkKeepAspect").Checked = False
        Key(position.txtH, "250", Keys.Enter)
        ' With keep-aspect off, the height is set on its own and m_keepratio drops to 0.
        Assert.Equal({300, 250, 0}, {obj.w, obj.h, Img(obj).m_keepratio})
        Ctl(Of CheckBox)("chkKeepAspect").Checked = True
        ' Turning keep-aspect back on recomputes the height from the width: 300 / 2 = 150.
        Assert.Equal({300, 150}, {obj.w, obj.h})

        ' The element's property-grid rows are read through TypeDescriptor. The Width row takes a
        ' string and converts it, so "400" gives 400 x 200 while the ratio is kept.
        Dim rows As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Host.m_UcElement.Grid.SelectedObject)
        Assert.True(rows("AspectRatio").IsReadOnly)
        rows("Width").SetValue(Host.m_UcElement.Grid.SelectedObject, "400")
        Assert.Equal({400, 200}, {obj.w, obj.h})
        Img(obj).m_keepratio = 0
        ' IsReadOnly is read again from the same descriptor after m_keepratio changes, so the
        ' row's read-only state follows the field rather than being fixed when the rows were
        ' collected.
        Assert.False(rows("AspectRatio").IsReadOnly)
    End Sub

    <Fact>
    Public Sub Job06_SavedPageOpensWithEverySetting()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Host.DropFile(WriteImage("photo.png", 40, 20))
        Ctl(Of CheckBox)("chkKeepAspect").Checked = False
        Ctl(Of CheckBox)("chkExpandOnClick").Checked = True
        Ctl(Of ComboBox)("ComboBorderLineStyle").SelectedIndex = 6
        Key(Ctl(Of TextBox)("TextBorderThickness"), "4", Keys.Enter)
        Ctl(Of CheckBox)("CheckBorderRadius").Checked = True
        Ctl(Of CheckBox)("CheckShadow").Checked = True
        Dim image As RenvoDor.OBJImg = Img(obj)
        ' These two fields have no control in this test and are set directly. The shadow colour
        ' has alpha 90 to check that transparency survives the save.
        image.m_shadowcolor = Color.FromArgb(90, 1, 2, 3) : image.m_imgOutputSize = RenvoDor.OBJImg.IMAGE_OUTPUT_SIZE.LOW_QUALITY
        ' The snapshot is taken before saving. After reopening, the page's single element must
        ' give an equal dictionary.
        Dim saved As Dictionary(Of String, Object) = Settings(image)

        Host.SavePage()
        Host.OpenPage()
        Dim opened As CLMObject = Kernel.Objects.Single()
        Assert.Equal(saved, Settings(Img(opened)))
        Assert.Equal({obj.objectname, CStr(obj.w), CStr(obj.h)}, {opened.objectname, CStr(opened.w), CStr(opened.h)})
        ' Expand-on-click was turned on, so the reopened kernel script must still call the popup.
        Assert.Contains("Img1.PopUp();", Kernel.LMScript)
    End Sub

    <Fact>
    Public Sub Job07_PublishedPageShowsStyledReducedAndRenderedImages()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Host.DropFile(WriteImage("big.jpg", 2000, 1500))
        Ctl(Of ComboBox)("ComboBorderLineStyle").SelectedIndex = 1
        Key(Ctl(Of TextBox)("TextBorderThickness"), "2", Keys.Enter)
        Ctl(Of CheckBox)("CheckBorderRadius").Checked = True
        Ctl(Of CheckBox)("CheckShadow").Checked = True
        ' A second element with no file is inserted, so publishing also covers an element that is
        ' drawn rather than copied.
        Host.InsertImage()

        Dim html As String = File.ReadAllText(Host.Publish())
        ' For the 240 x 180 element with a 2-pixel solid border, the inner box is published as 226
        ' x 166, with the border colour written as rgba.
        Assert.Contains("#Img1Inner {position: absolute;width:226px;height:166px;border: 2px solid rgba(0,0,0,1.0);border-radius:10px;", html)
        Assert.Contains("box-shadow:10px 10px 5px rgba(0,0,0,0.5);", html)
        Assert.Contains("<img id='Img1Inner' src='images/big_LMResized_1.jpg'", html)
        Using reduced As New Bitmap(Path.Combine(Folder, "web", "images", "big_LMResized_1.jpg"))
            Assert.Equal(240, reduced.Height)
        End Using
        ' The reduced copy is written only under the web images folder, never beside the source
        ' picture.
        Assert.False(File.Exists(Path.Combine(Folder, "big_LMResized_1.jpg")))
        Assert.Contains("<img id='Img2Inner' src='images/page_Img2.png'", html)
        ' The element without a file is published as a PNG named from the page and the element.
        Assert.True(File.Exists(Path.Combine(Folder, "web", "images", "page_Img2.png")))
    End Sub

    <Fact>
    Public Sub Job08_ExpandOnClickWritesThePopUpScript()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Host.DropFile(WriteImage("photo.png", 400, 200))
        Ctl(Of CheckBox)("chkExpandOnClick").Checked = True
        ' The pattern allows any whitespace between the tokens of the generated click handler.
        Assert.Matches("function Img1_OnClick\(\)\s*\{\s*Img1\.PopUp\(\);\s*\}", Kernel.LMScript)
        Key(Ctl(Of TextBox)("TextExpWidth"), "480", Keys.Enter)
        Assert.Equal({480, 360}, {Img(obj).m_PopupW, Img(obj).m_PopupH})

        Dim html As String = File.ReadAllText(Host.Publish())
        Assert.Contains("<div id='Img1PopUp'>", html)
        Assert.Contains("Img1.PopUp=new Function(""LMImageOpenPopUp('Img1',480,360);"");", html)
        Assert.Contains("FindTagFromId('Img1').onclick = Img1_OnClick;", html)
        Ctl(Of CheckBox)("chkExpandOnClick").Checked = False
        ' Unchecking expand-on-click removes every mention of PopUp from the kernel script.
        Assert.DoesNotContain("PopUp", Kernel.LMScript)
    End Sub

    <Fact>
    Public Sub Job09_MaskedImageIsBuiltFromSourceAndColouredMasks()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        WriteImage("library/shape.png", 60, 40, Color.White)
        ' The mask sits beside its source in the library folder, with ".mask1" before the
        ' extension.
        WriteImage("library/shape.mask1.png", 60, 40, Color.White)
        Answer(Of FormSelectImage)(Sub(d) d.lstImages.SelectedIndex = 0)
        Ctl(Of Button)("btnSelFromLib").PerformClick()
        ' A library pick leaves Filename empty and keeps the picture as the mask source in
        ' m_srcfilename.
        Assert.Equal({"", Path.Combine(Folder, "library", "shape.png")}, {Img(obj).Filename, Img(obj).m_srcfilename})
        ' The mask is all white, so in ApplyMaskColor a = 765 / 765 × 255 / 255 × 1 = 1 and oa =
        ' 1. Each channel becomes exactly the mask colour, so the centre shows the palette colour
        ' with no trace of the source.
        Assert.Equal(Color.FromArgb(200, 30, 30).ToArgb(), Render(obj).GetPixel(obj.w \ 2, obj.h \ 2).ToArgb())

        Choose(Ctl(Of UCLibColorCombo)("UcLibColorCombo1"), "GlobalColor2")
        Assert.Equal(Color.FromArgb(30, 120, 200).ToArgb(), Render(obj).GetPixel(obj.w \ 2, obj.h \ 2).ToArgb())
        Ctl(Of UCLibColorCombo)("UcLibColorCombo1").EditPalette("GlobalColor2", Color.Lime)
        ' Editing a palette entry's colour redraws elements that use that entry by name.
        Assert.Equal(Color.Lime.ToArgb(), Render(obj).GetPixel(obj.w \ 2, obj.h \ 2).ToArgb())

        Dim second As String = WriteImage("m2.png", 60, 40, Color.Black)
        Answer(Of FormMaskAdmin)(Sub(d) d.PushMask("GlobalColor3", second))
        Ctl(Of Button)("butMask").PerformClick()
        ' Masks keep the order they were added in.
        Assert.Equal({"GlobalColor2", "GlobalColor3"}, Img(obj).m_masks.Select(Function(m) m.maskcolor.name).ToArray())
        Assert.True(Ctl(Of UCLibColorCombo)("UcLibColorCombo2").Visible)
        ' The second mask is black, so a = 0 at every pixel and ApplyMaskColor skips it. The
        ' centre therefore stays Lime.
        Assert.Equal(Color.Lime.ToArgb(), Render(obj).GetPixel(obj.w \ 2, obj.h \ 2).ToArgb())
    End Sub

    <Fact>
    Public Sub Job10_MobileEditionSizesNestsAndPublishes()
        StartHost(mobile:=True)
        Dim parent As CLMObject = Host.InsertImage()
        ' The mobile edition inserts at 200 x 150 instead of 240 x 180.
        Assert.Equal({200, 150}, {parent.w, parent.h})
        Host.DropFile(WriteImage("wide.png", 800, 400))
        Render(parent)
        ' The 800 x 400 picture makes the element full-width at 320 wide, with height 320 / 2 =
        ' 160.
        Assert.Equal({320, 160, -1}, {parent.w, parent.h, parent.IsFullWidth})
        Assert.Equal(RenvoDor.OBJImg.IMAGE_SIZING.MAXWIDTH, Img(parent).m_imageSizing)
        Ctl(Of CheckBox)("chkKeepAspect").Checked = False
        ' On mobile, keep-aspect switches the sizing mode between MAXWIDTH and STRETCH.
        Assert.Equal(RenvoDor.OBJImg.IMAGE_SIZING.STRETCH, Img(parent).m_imageSizing)
        Ctl(Of CheckBox)("chkKeepAspect").Checked = True
        Ctl(Of ComboBox)("ComboBoxOutputSize").SelectedIndex = 3
        Key(DirectCast(Host.m_UcElement.TabPosition.Controls(0), LMTabPosition).txtH, "300", Keys.Enter)
        ' With the ratio kept, typing height 300 is not taken, and the height stays 160.
        Assert.Equal(160, parent.h)
        Host.m_UcElement.Link.txtLink.Text = "page2.html"
        ' Setting Text does not move focus, so OnLeave is invoked through reflection to commit the
        ' link as leaving the box would.
        GetType(Control).GetMethod("OnLeave", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Host.m_UcElement.Link.txtLink, New Object() {EventArgs.Empty})
        Assert.True(Ctl(Of CheckBox)("chkCanBeParent").Checked)

        Dim child As CLMObject = Host.InsertImage()
        Host.DropFile(WriteImage("small.png", 100, 100))
        ' An element inserted while the container is selected is nested under it.
        Assert.Same(parent, child.Parent)
        Assert.Equal({160, 80}, {child.w, child.h})

        Dim html As String = File.ReadAllText(Host.Publish())
        ' The container's div holds the linked image and then the child's div, with any whitespace
        ' between them.
        Assert.Matches("<div id='Img1' class='img-full-width img-maxwidth object-is-container'>\s*<a href=""page2.html"" data-transition=""fade"" ><img id='Img1Inner'[^\n]*</a>\s*<div id='Img2'", html)
        Using output As New Bitmap(Path.Combine(Folder, "web", "images", "wide.png"))
            Assert.Equal(573, output.Width)
        End Using
    End Sub

    <Fact>
    Public Sub Job11_PropertyGridRowsEditTheElementWithUndo()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Dim grid As Object = Host.m_UcElement.Grid.SelectedObject
        ' Only browsable rows are listed. On the desktop edition started here, ImageSizing is not
        ' among them.
        Dim rows As PropertyDescriptorCollection = TypeDescriptor.GetProperties(grid, New Attribute() {BrowsableAttribute.Yes})
        Assert.False(rows.Cast(Of PropertyDescriptor).Any(Function(r) r.Name = "ImageSizing"))
        Dim undo As Integer = Kernel.UndoList.Count
        rows("AspectRatio").SetValue(grid, False)
        rows("Padding_Left").SetValue(grid, 5)
        rows("Width").SetValue(grid, "305")
        rows("IsChildsAlign").SetValue(grid, "2")
        Assert.Equal({0, 5, 300, 2}, {Img(obj).m_keepratio, obj.padding_left, obj.w, obj.IsChildsAlign})
        ' Each of the four grid edits adds exactly one undo entry. The width typed as 305 is
        ' asserted to end up at 300.
        Assert.Equal(undo + 4, Kernel.UndoList.Count)
    End Sub

    <Fact>
    Public Sub Job12_DuplicateCopiesEverySettingAndInfoShowsTheFile()
        StartHost()
        Dim obj As CLMObject = Host.InsertImage()
        Host.DropFile(WriteImage("photo.png", 400, 200))
        Dim number As Integer = 2
        ' Each Integer or enum field gets its own value counting up from 3. Enums take the count
        ' Mod 4, so the first field gets 3 and the next gets 4, or 0 if it is an enum.
        For Each field In GetType(RenvoDor.OBJImg).GetFields().Where(Function(f) f.FieldType Is GetType(Integer) OrElse f.FieldType.IsEnum)
            number += 1
            field.SetValue(Img(obj), If(field.FieldType.IsEnum, [Enum].ToObject(field.FieldType, number Mod 4), CObj(number)))
        Next
        Img(obj).m_border_radius_check = True : Img(obj).m_shadow_check = True : Img(obj).m_expandonclick = True
        Img(obj).m_border_color = "GlobalColor3" : Img(obj).m_shadowcolor = Color.Teal : Img(obj).m_srcfilename = "source.png"
        Assert.Contains("photo.png", Host.StatusLabel.Text)
        Dim copy As CLMObject = Host.Duplicate()
        Assert.Equal("Img2", copy.objectname)
        ' The copy is named Img2 and must match the original in every value-type and text field.
        Assert.Equal(Settings(Img(obj)), Settings(Img(copy)))
        ' GetInfo returns the file name without its folder.
        Assert.Equal("photo.png", copy.Manage.GetInfo())
    End Sub

    <Fact>
    Public Sub Job13_PresetGivesFileAndColouredMasks()
        StartHost()
        Dim photo As String = WriteImage("photo.png", 40, 20)
        Dim preset As String = Path.Combine(Folder, "preset.json")
        ' The preset gives a position, an image path relative to the preset, and one mask naming a
        ' palette colour.
        File.WriteAllText(preset, "{""x"": 30, ""imgFile"": ""photo.png"", ""masks"": [{""mskFile"": ""lib/m1.png"", ""color"": ""GlobalColor2""}]}")
        Dim obj As CLMObject = Host.InsertFromPreset(preset)
        Dim image As RenvoDor.OBJImg = Img(obj)
        ' Backslashes are turned into slashes, so the check holds whichever separator the resolved
        ' path uses.
        Assert.Equal(photo, image.Filename.Replace("\", "/"))
        Assert.True(obj.x = 30 And image.m_bmp.Active)
        Dim mask As LMUtilRes11.CMask = image.m_masks.Single()
        ' The mask's "lib/m1.png" is resolved to the masks folder under the page's folder, keeping
        ' the file name.
        Assert.Equal(Path.Combine(Folder, "masks", "m1.png"), mask.filename)
        ' The palette name is resolved to RGB 30, 120, 200, the same values GlobalColor2 gives in
        ' the mask test above.
        Assert.Equal({"GlobalColor2", "30", "120", "200"}, {mask.maskcolor.name, CStr(mask.maskcolor.r), CStr(mask.maskcolor.g), CStr(mask.maskcolor.b)})
    End Sub

    <Fact>
    Public Sub Job14_OtherTabsAreSetUpAndTheImageTabIsReused()
        StartHost()
        Dim first As CLMObject = Host.InsertImage()
        Dim photo As String = WriteImage("photo.png", 40, 20)
        Host.DropFile(photo)
        Dim tab As Control = Host.m_UcElement.TabImage.Controls(0)
        Host.InsertImage()
        ' The second element reuses the same image tab control. Its fields are refilled: empty for
        ' the new element, and the photo's path again when the first is reselected.
        Assert.Same(tab, Host.m_UcElement.TabImage.Controls(0))
        Assert.Equal("", Ctl(Of TextBox)("txtFilename").Text)
        Host.SelectElement(first)
        Assert.Equal(photo, Ctl(Of TextBox)("txtFilename").Text)

        ' The other tabs are filled for the selected element: its click event, its name with type
        ' and DLL, and its roll-over state.
        Assert.Contains("Img1_OnClick - When the element is clicked", Host.m_UcElement.Actions.lstEvents.Items.Cast(Of String)())
        Assert.Equal("Element Img1 (Img, RENVODOR.DLL)", Host.m_UcElement.Options.lblInfo.Text)
        Assert.Equal("No roll-over image for Img1", Host.m_UcElement.RollOver.lblInfo.Text)
    End Sub
End Class
