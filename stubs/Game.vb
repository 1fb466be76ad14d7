' Stand-in of the game's .NET script host (not the real host): the game, its natives and the
' drawing calls, with only the members the mod calls. Drawing is recorded, not rendered.

Namespace GTA

    Public Class GameConsole
        Public Sub Print(text As String)
            System.Console.WriteLine(text)
        End Sub
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Console As New GameConsole

        Public Shared ReadOnly Property Resolution As Size
            Get
                Return Host.resolution
            End Get
        End Property

        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return Host.keysDown.Contains(key)
        End Function
    End Class

    Public Class Texture
        Sub New(bytes As Byte())
        End Sub
    End Class

    Public Enum FontScaling
        FontSize
    End Enum

    Public Class Font
        Sub New(size As Single, scaling As FontScaling)
        End Sub
    End Class

    Public Structure Vector2
        Public X As Single
        Public Y As Single
        Public Overrides Function ToString() As String
            Return "X:" & X & " Y:" & Y
        End Function
    End Structure

    ' Records what one frame draws, a line each.
    Public Class Graphics
        Friend ReadOnly drawn As New List(Of String)

        Private Sub add(kind As String, text As String, ParamArray values() As Single)
            Dim parts As New List(Of String) From {kind}
            For Each v As Single In values
                parts.Add(v.ToString("0.##", CultureInfo.InvariantCulture))
            Next
            If text IsNot Nothing Then parts.Add(text)
            drawn.Add(String.Join(" ", parts))
        End Sub

        Public Sub DrawSprite(tex As Texture, x As Single, y As Single, width As Single, height As Single)
            add("sprite", Nothing, x, y, width, height)
        End Sub

        Public Sub DrawLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single, width As Single, color As Color)
            add("line", Nothing, x1, y1, x2, y2, width)
        End Sub

        Public Sub DrawText(text As String, x As Single, y As Single, font As Font)
            add("text", text, x, y)
        End Sub

        Public Sub DrawText(text As String, x As Single, y As Single, color As Color, font As Font)
            add("text", text, x, y)
        End Sub
    End Class

End Namespace

Namespace GTA.Native

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](name As String, ParamArray args() As Object)
            Host.native(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args() As Object) As T
            Return DirectCast(Host.native(name, args), T)
        End Function
    End Class

End Namespace
