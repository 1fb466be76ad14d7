Imports GTA

''' <summary>
''' The pad's buttons by the host's numbers, and their state for pad 0.
''' </summary>
Public Class XControls

    Public Const BUTTON_BUMPER_LEFT As Short = 4
    Public Const BUTTON_BUMPER_RIGHT As Short = 6
    Public Const BUTTON_DPAD_UP As Short = 8
    Public Const BUTTON_DPAD_DOWN As Short = 9
    Public Const BUTTON_A As Short = 16
    Public Const BUTTON_STICK_RIGHT As Short = 19

    ' Names of the buttons 4 to 19, in the host's order.
    Private Shared buttonNames() As String = {"LB", "LT", "RB", "RT", "DPadUp", "DPadDown", "DPadLeft", "DPadRight", "Start", "Back", "X", "Y", "A", "B", "LeftStick", "RightStick"}

    Public Function getButtonName(button As Short) As String
        If button >= BUTTON_BUMPER_LEFT AndAlso button <= BUTTON_STICK_RIGHT Then Return buttonNames(button - BUTTON_BUMPER_LEFT)
        Return button.ToString
    End Function

    Public Function usingController() As Boolean
        Return GTA.Native.[Function].Call(Of Boolean)("IS_USING_CONTROLLER")
    End Function

    Public Function isButtonDown(button As Short) As Boolean
        Return GTA.Native.[Function].Call(Of Boolean)("IS_BUTTON_PRESSED", 0, button)
    End Function

    Public Function isButtonJustPressed(button As Short) As Boolean
        Return GTA.Native.[Function].Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, button)
    End Function

End Class
