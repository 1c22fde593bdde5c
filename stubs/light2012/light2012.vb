' Stand-in for the main program light2012.exe: says that it started and with which version, and ends.
Module light2012
    Sub Main()
        Console.WriteLine("light2012 started, version " & FileVersionInfo.GetVersionInfo(GetType(light2012).Assembly.Location).FileVersion)
    End Sub
End Module
