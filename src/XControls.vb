''' <summary>
''' The game pad, as the game reports it through its natives.
''' </summary>
Public Class XControls

    Public ReadOnly BUTTON_A As Integer = 16
    Public ReadOnly BUTTON_B As Integer = 17

    ' Filled by UpdateAnalogueSticksData.
    Public leftStick As Drawing.Point
    Public rightStick As Drawing.Point

    ' The state each button had when isButtonJustPressed last looked at it.
    Dim wasDown As New Dictionary(Of Integer, Boolean)

    Public Function isButtonDown(ByVal button As Integer, ByVal pad As Integer) As Boolean
        Return Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", pad, button)
    End Function

    ''' <summary>
    ''' True only on the first look at a button after it went down.
    ''' </summary>
    Public Function isButtonJustPressed(ByVal button As Integer, ByVal pad As Integer) As Boolean
        Dim bDown = isButtonDown(button, pad)
        Dim bWasDown As Boolean = False
        wasDown.TryGetValue(pad * 256 + button, bWasDown)
        wasDown(pad * 256 + button) = bDown
        Return bDown AndAlso Not bWasDown
    End Function

    Public Sub UpdateAnalogueSticksData(ByVal pad As Integer)
        Dim s() As Pointer = {New Pointer(GetType(Integer)), New Pointer(GetType(Integer)), New Pointer(GetType(Integer)), New Pointer(GetType(Integer))}
        Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", pad, s(0), s(1), s(2), s(3))
        leftStick = New Drawing.Point(s(0).Value, s(1).Value)
        rightStick = New Drawing.Point(s(2).Value, s(3).Value)
    End Sub

End Class
