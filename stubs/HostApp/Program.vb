' Stand-in for the web-page editor's program: HostApp.exe [--mobile] PAGEFILE.
Public Module Program
    Public Sub Main(ByVal args() As String)
        CoreCtx.IsMobile = args.Contains("--mobile")
        Dim page As String = args.Where(Function(a) a <> "--mobile").DefaultIfEmpty("page.txt").First()
        Application.EnableVisualStyles()
        Application.Run(New MainForm(page))
    End Sub
End Module
