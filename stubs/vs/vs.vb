' Stand-in for vs.exe, the main program that StartApp starts; the real one is another program.
' It writes the arguments it was started with, one a line, into vs.log beside itself.
Module vs
    Sub Main(ByVal args As String())
        ' StartApp names this program with a backslash path, which Mono keeps in the location.
        Dim exe As String = System.Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c)
        IO.File.WriteAllLines(IO.Path.Combine(IO.Path.GetDirectoryName(exe), "vs.log"), args)
    End Sub
End Module
