Public Class SaveLoadTests

    <Fact>
    Public Sub SavedElementLoadsBackWithEverySetting()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "renvodor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim png As String = Path.Combine(folder, "photo.png")
        Using bmp As New Bitmap(40, 20)
            bmp.Save(png, Imaging.ImageFormat.Png)
        End Using
        Dim kernel As New CLMKernel With {.ProjectPath = folder, .PageFile = Path.Combine(folder, "page.txt")}
        Dim first As New RenvoDor.OBJImg()
        first.Init(New CLMObject With {.objectname = "Img1", .Kernel = kernel})
        first.Filename = png
        first.m_keepratio = 0 : first.m_expandonclick = True : first.m_border_style = 6 : first.m_border_thickness = 4
        first.m_border_color = "GlobalColor2" : first.m_border_radius_check = True : first.m_border_radius = 7
        first.m_shadow_check = True : first.m_shadow_hozizontal = 3 : first.m_shadow_vertical = 4 : first.m_shadow_blur = 9
        first.m_shadowcolor = Color.FromArgb(90, 1, 2, 3) : first.m_imgOutputSize = RenvoDor.OBJImg.IMAGE_OUTPUT_SIZE.LOW_QUALITY

        Dim file As String = Path.Combine(folder, "element.txt")
        Dim fio As New KernFileIO.KernFileIO(file, True)
        first.Save(fio)
        fio.Close()
        Dim second As New RenvoDor.OBJImg()
        second.Init(New CLMObject With {.objectname = "Img1", .Kernel = kernel})
        fio = New KernFileIO.KernFileIO(file, False)
        Assert.True(second.Load(fio))
        fio.Close()

        For Each field As Reflection.FieldInfo In GetType(RenvoDor.OBJImg).GetFields().Where(Function(f) f.FieldType.IsValueType OrElse f.FieldType Is GetType(String))
            Assert.Equal(field.GetValue(first), field.GetValue(second))
        Next
        Assert.Contains("Img1.PopUp();", kernel.LMScript)
    End Sub

End Class
