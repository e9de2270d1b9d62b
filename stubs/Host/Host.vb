' Stand-in for the game: loads the script DLL named on the command line and reads the host's commands from standard input.
Module Host
    Sub Main(ByVal args() As String)
        GTA.HostProgram.LoadScripts(Reflection.Assembly.LoadFrom(args(0)))
        GTA.HostProgram.Run(Console.In)
    End Sub
End Module
