' Stand-in for Document Pro, the application that the shell updates and starts. It records each
' start, with its arguments, as a line of DocuPro.started.txt beside itself, and exits.
Module DocuPro
    Sub Main(args() As String)
        IO.File.AppendAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DocuPro.started.txt"), {String.Join(" ", args)})
    End Sub
End Module
