' Test helper: each start appends a line to started.txt beside the program.
Module StartMarker
    Sub Main()
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "started.txt"), "started" & vbLf)
    End Sub
End Module
