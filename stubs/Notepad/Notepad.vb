' STAND-IN for Windows Notepad (a host program that is not to be had here): "notepad.exe <file>"
' shows the file, read-only, in a plain window titled with its name.
Module Notepad
    Sub Main(ByVal args As String())
        Dim name As String = String.Join(" ", args)
        Dim viewer As New Form With {.Text = IO.Path.GetFileName(name) & " - Notepad", .Width = 800, .Height = 600}
        Dim text As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill, .Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 9)}
        text.Text = If(IO.File.Exists(name), IO.File.ReadAllText(name), "")
        viewer.Controls.Add(text)
        Application.Run(viewer)
    End Sub
End Module
