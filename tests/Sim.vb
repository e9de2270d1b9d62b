' Drives JetVStyle through the stand-in as the host program does.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Sim
    ''' <summary>A new world, the ini as given (Nothing: none), the script constructed by the host, then the commands.</summary>
    Public Function Start(ByVal ini As String, ByVal ParamArray commands() As String) As IO.StringWriter
        HostWorld.Reset()
        ' A new load of the script starts with no rockets of an earlier one in flight.
        Dim statics As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        GetType(JetVStyle).GetField("rocketList", statics).GetValue(Nothing).Clear()
        GetType(JetVStyle).GetField("bCheckForFrag", statics).SetValue(Nothing, False)
        Dim out As New IO.StringWriter
        HostWorld.Out = out
        Dim file As String = IO.Path.ChangeExtension(GetType(JetVStyle).Assembly.Location, ".ini")
        If ini Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, ini)
        HostProgram.LoadScripts(GetType(JetVStyle).Assembly)
        Run(commands)
        Return out
    End Function

    Public Sub Run(ByVal ParamArray commands() As String)
        For Each c As String In commands
            HostProgram.Execute(c)
        Next
    End Sub

    Public Function Jet() As Vehicle
        Return HostWorld.Vehicles(0)
    End Function

    Public Function Frame() As String
        Return String.Join(vbLf, HostWorld.LastFrame)
    End Function
End Module
