' Stand-in for Windows Notepad (notepad.exe), which the program starts through Shell to show its log
' files and pelsazo.ini: a plain window that shows the text of the file it is given, not an editor.
' The file name is the whole command line, as Notepad takes it; "\" in it is read as "/".
' Run: mono notepad.exe <file>
Imports System.IO
Imports System.Windows.Forms

Module NOTEPAD1

    Sub Main(ByVal args() As String)
        Dim f As String = Join(args, " ").Replace("\"c, "/"c)
        Dim box As New TextBox With {.Multiline = True, .ReadOnly = True, .WordWrap = False,
                                     .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
        If File.Exists(f) Then box.Text = File.ReadAllText(f)
        Dim w As New Form With {.Text = Path.GetFileName(f) & " - Notepad", .Width = 800, .Height = 600}
        w.Controls.Add(box)
        AddHandler w.Shown, Sub() box.Select(0, 0)
        Application.Run(w)
    End Sub

End Module
