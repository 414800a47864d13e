''' <summary>
''' A stand-in for xdg-open on a machine without a browser: it writes each address it is given to
''' xdg-open.log in the temporary folder and prints it.
''' </summary>
Module XdgOpen
    Sub Main(ByVal args() As String)
        For Each Address As String In args
            IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "xdg-open.log"), Address & Environment.NewLine)
            Console.WriteLine("xdg-open: " & Address)
        Next
    End Sub
End Module
