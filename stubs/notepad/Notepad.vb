' Stand-in for Windows Notepad (c:\windows\notepad.exe), which "Afficher la notice" starts: it
' shows the text file named on its command line, read-only. A path written with "\" is read with
' "/".
Module Notepad

    Sub Main(args As String())
        Dim file As String = String.Join(" ", args).Trim(""""c).Replace("\", "/")
        Dim window As New Form With {.Text = System.IO.Path.GetFileName(file) & " - Notepad", .Width = 800, .Height = 600}
        window.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = System.IO.File.ReadAllText(file)})
        Application.Run(window)
    End Sub

End Module
