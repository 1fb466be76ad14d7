Imports GTA

''' <summary>
''' A list menu: a title, items with a text and a value after it, and help lines for the
''' selected item.
''' </summary>
Public Class Menuz

    Public Class TMenuItem
        Public name As String
        Public text As String
        Public descriptionAdd As Object
        Public description_full As New List(Of String)
    End Class

    Private title As String
    Private items As New List(Of TMenuItem)
    Private selected As Integer = 0
    Public bMenuON As Boolean = False

    Private myControl As New XControls
    Private widthCoef As Single = 1
    Private heightCoef As Single = 1
    Private menuFont As GTA.Font = New GTA.Font(20, FontScaling.FontSize)

    Sub New(sTitle As String)
        title = sTitle
    End Sub

    Public Sub addItem(sName As String, sText As String, Optional descriptionAdd As Object = "")
        items.Add(New TMenuItem With {.name = sName, .text = sText, .descriptionAdd = descriptionAdd})
    End Sub

    Public Sub startUp(fWidthCoef As Single, fHeightCoef As Single)
        widthCoef = fWidthCoef
        heightCoef = fHeightCoef
        menuFont = New GTA.Font(20 * heightCoef, FontScaling.FontSize)
    End Sub

    Public Function findItem(sName As String) As TMenuItem
        Return items.Find(Function(i) i.name = sName)
    End Function

    Public ReadOnly Property actualItem As TMenuItem
        Get
            Return items(selected)
        End Get
    End Property

    Public Sub Show()
        selected = 0
        bMenuON = True
    End Sub

    Public Sub Hide()
        bMenuON = False
    End Sub

    ' Moves the selection, wrapping at both ends.
    Private Sub moveSelection(iStep As Integer)
        selected = (selected + iStep + items.Count) Mod items.Count
    End Sub

    ' Up and Down move the selection; True when Enter activates the selected item.
    Public Function keydown(key As Keys) As Boolean
        If key = Keys.Up Then
            moveSelection(-1)
        ElseIf key = Keys.Down Then
            moveSelection(1)
        End If
        Return key = Keys.Enter
    End Function

    ' The pad's D-pad moves the selection; True when A activates the selected item.
    Public Function main_tick() As Boolean
        If Not bMenuON OrElse Not myControl.usingController Then Return False
        If myControl.isButtonJustPressed(XControls.BUTTON_DPAD_UP) Then moveSelection(-1)
        If myControl.isButtonJustPressed(XControls.BUTTON_DPAD_DOWN) Then moveSelection(1)
        Return myControl.isButtonJustPressed(XControls.BUTTON_A)
    End Function

    Public Sub Tick(g As GTA.Graphics)
        If Not bMenuON Then Return
        Dim x As Single = 60 * widthCoef
        Dim y As Single = 60 * heightCoef
        Dim lineHeight As Single = 26 * heightCoef
        Dim lines As Integer = items.Count + actualItem.description_full.Count + 1
        ' A thick black line is the menu's background.
        g.DrawLine(x - 10 * widthCoef, y + lines * lineHeight / 2, x + 420 * widthCoef, y + lines * lineHeight / 2, lines * lineHeight + 10 * heightCoef, Color.FromArgb(200, 0, 0, 0))
        g.DrawText(title, x, y, Color.Orange, menuFont)
        For i As Integer = 0 To items.Count - 1
            y += lineHeight
            Dim bSelected As Boolean = i = selected
            g.DrawText(If(bSelected, "> ", "  ") & items(i).text & items(i).descriptionAdd, x, y, If(bSelected, Color.White, Color.Gray), menuFont)
        Next
        For Each s As String In actualItem.description_full
            y += lineHeight
            g.DrawText(s, x, y, Color.LightGray, menuFont)
        Next
    End Sub

End Class
