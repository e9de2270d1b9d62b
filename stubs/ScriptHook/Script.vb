' Stand-in for the game's script hook: the Script base class, its settings file, event arguments and Graphics.
Imports System.IO

Namespace GTA

    Public Delegate Sub KeyEventHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
    Public Delegate Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs)
    Public Delegate Sub ConsoleEventHandler(ByVal sender As Object, ByVal e As ConsoleEventArgs)

    Public Class Script
        ''' <summary>
        ''' The stub's tick loop never reads Interval: HostWorld.Tick raises Tick on every call,
        ''' where the real hook spaces a script's Tick events by Interval milliseconds.
        ''' </summary>
        Public Property Interval As Integer = 100
        Public ReadOnly Settings As SettingsFile
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler
        Public Event PerFrameDrawing As GraphicsEventHandler
        Public Event ConsoleCommand As ConsoleEventHandler

        Public Sub New()
            Settings = New SettingsFile(Path.ChangeExtension(Me.GetType.Assembly.Location, ".ini"))
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        ''' <summary>Nothing is False; a world entity exists until deleted; any other object is True.</summary>
        Public Shared Function Exists(ByVal obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If TypeOf obj Is HandleObject Then Return Not DirectCast(obj, HandleObject).Deleted
            Return True
        End Function

        ''' <summary>Sleeps while the world goes on.</summary>
        Public Sub Wait(ByVal ms As Integer)
            Threading.Thread.Sleep(ms)
            HostWorld.Advance()
        End Sub

        Public Sub SendScriptCommand(ByVal scriptGuid As String, ByVal command As String, ParamArray args() As Object)
            ' The command is only printed and its arguments are ignored, so no script receives
            ' anything, unlike the real hook, which passes the command on to the script with that
            ' GUID.
            HostWorld.Print("script command " & command & " sent to " & scriptGuid)
        End Sub

        Friend Sub DoTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub DoDraw(ByVal g As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(g))
        End Sub

        Friend Sub DoKey(ByVal down As Boolean, ByVal key As Keys)
            If down Then RaiseEvent KeyDown(Me, New KeyEventArgs(key)) Else RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Friend Sub DoConsole(ByVal text As String)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(text))
        End Sub
    End Class

    ''' <summary>An ini file: [category] lines, then name=value lines.</summary>
    Public Class SettingsFile
        Private ReadOnly file As String
        Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal file As String)
            Me.file = file
            If Not IO.File.Exists(file) Then Return
            Dim category As String = ""
            For Each line As String In IO.File.ReadAllLines(file)
                line = line.Trim
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim, category, line.Substring(line.IndexOf("=") + 1).Trim)
                End If
            Next
        End Sub

        Public Function GetValueString(ByVal name As String, ByVal category As String, ByVal defaultValue As String) As String
            If values.ContainsKey(category) AndAlso values(category).ContainsKey(name) Then Return values(category)(name)
            Return defaultValue
        End Function

        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As String)
            If Not values.ContainsKey(category) Then values(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values(category)(name) = value
        End Sub

        Public Sub Save()
            Using w As New StreamWriter(file)
                For Each c As KeyValuePair(Of String, Dictionary(Of String, String)) In values
                    w.WriteLine("[" & c.Key & "]")
                    For Each v As KeyValuePair(Of String, String) In c.Value
                        w.WriteLine(v.Key & "=" & v.Value)
                    Next
                Next
            End Using
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Friend Sub New(ByVal key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String
        Friend Sub New(ByVal command As String)
            Me.Command = command
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Friend Sub New(ByVal g As Graphics)
            Graphics = g
        End Sub
    End Class

    ''' <summary>Records each draw call in the frame's draw list.</summary>
    Public Class Graphics
        Private Shared Function F(ByVal ParamArray values() As Object) As String
            Return String.Join(" ", values.Select(Function(v) If(TypeOf v Is Single OrElse TypeOf v Is Double, CDbl(v).ToString("0.##", Globalization.CultureInfo.InvariantCulture), If(TypeOf v Is Color, DirectCast(v, Color).Name, v.ToString))))
        End Function

        Public Sub DrawLine(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal width As Single, ByVal color As Color)
            HostWorld.Frame.Add(F("line", x1, y1, x2, y2, width, color))
        End Sub

        ''' <summary>
        ''' DrawSprite ignores its texture, and no method of this Graphics draws anything on screen
        ''' as the real class does; each call only appends one text line to HostWorld.Frame.
        ''' </summary>
        Public Sub DrawSprite(ByVal texture As Texture, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal rotation As Single)
            HostWorld.Frame.Add(F("sprite", x, y, width, height, rotation))
        End Sub

        Public Sub DrawRectangle(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal color As Color)
            HostWorld.Frame.Add(F("rectangle", x, y, width, height, color))
        End Sub

        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Color)
            HostWorld.Frame.Add(F("text", x, y, color, """" & text & """"))
        End Sub
    End Class

End Namespace
