Imports GTA

''' <summary>
''' The pad's buttons, read through the game (pad 0 is the first controller).
''' </summary>
Public Class XControls

    Public ReadOnly BUTTON_BUMPER_LEFT As Int16 = 4
    Public ReadOnly BUTTON_BUMPER_RIGHT As Int16 = 6

    Public Function isButtonDown(button As Int16, pad As Integer) As Boolean
        Return Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", pad, CInt(button))
    End Function

    ''' <summary>True only on the tick the button went down.</summary>
    Public Function isButtonJustPressed(button As Int16, pad As Integer) As Boolean
        Return Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", pad, CInt(button))
    End Function

    Public Function usingController() As Boolean
        Return Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER")
    End Function

End Class
