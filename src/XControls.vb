Imports GTA
Imports GTA.Native

''' <summary>
''' The controller: buttons as the game numbers them, and the left stick.
''' </summary>
Public Class XControls
    ''' <summary>
    ''' These numbers go unchanged as the button argument of the pad natives below.
    ''' </summary>
    Public ReadOnly BUTTON_BUMPER_LEFT As Integer = 4
    Public ReadOnly BUTTON_TRIGGER_LEFT As Integer = 5
    Public ReadOnly BUTTON_BUMPER_RIGHT As Integer = 6
    Public ReadOnly BUTTON_TRIGGER_RIGHT As Integer = 7
    Public ReadOnly BUTTON_X As Integer = 14
    Public ReadOnly BUTTON_Y As Integer = 15
    Public ReadOnly BUTTON_A As Integer = 16
    Public ReadOnly BUTTON_STICK_LEFT As Integer = 18

    ''' <summary>
    ''' These hold stale values until UpdateAnalogueSticksData has run for the current frame. Read
    ''' Value after calling it.
    ''' </summary>
    Public leftStick_x As New Pointer(GetType(Integer))
    Public leftStick_y As New Pointer(GetType(Integer))
    ''' <summary>
    ''' The right-stick pointers exist only because the native writes all four stick values at once.
    ''' </summary>
    Private rightStick_x As New Pointer(GetType(Integer))
    Private rightStick_y As New Pointer(GetType(Integer))

    Public ReadOnly Property usingController As Boolean
        Get
            Return [Function].Call(Of Boolean)("IS_USING_CONTROLLER")
        End Get
    End Property

    Public Function isButtonDown(ByVal button As Integer, ByVal pad As Integer) As Boolean
        ' The native takes the pad first and the button second, the reverse of this method's
        ' parameters.
        Return [Function].Call(Of Boolean)("IS_BUTTON_PRESSED", pad, button)
    End Function

    Public Function isButtonJustPressed(ByVal button As Integer, ByVal pad As Integer) As Boolean
        ' This reports only the frame in which the button went down, unlike isButtonDown, which
        ' holds for as long as the button is pressed.
        Return [Function].Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", pad, button)
    End Function

    Public Sub UpdateAnalogueSticksData(ByVal pad As Integer)
        [Function].Call("GET_POSITION_OF_ANALOGUE_STICKS", pad, leftStick_x, leftStick_y, rightStick_x, rightStick_y)
    End Sub
End Class
