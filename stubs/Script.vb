' Stand-in of the game's .NET script host (not the real host): the script base class and the
' player objects, with only the members the mod calls.
Namespace GTA

    Public Delegate Sub ScriptCommandDelegate(sender As Script, Parameter As ObjectCollection)

    Public Class ObjectCollection
        Inherits List(Of Object)
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Sub New(k As Keys)
            Key = k
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String
        Sub New(c As String)
            Command = c
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Sub New(g As Graphics)
            Graphics = g
        End Sub
    End Class

    Public Class Vehicle
    End Class

    Public Class TaskManager
        Public Sub ClearAll()
            Host.tasksCleared += 1
        End Sub
    End Class

    Public Class Ped
        Public ReadOnly Task As New TaskManager
        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return Host.playerVehicle
            End Get
        End Property
    End Class

    Public Class Player
        Public ReadOnly Character As New Ped
    End Class

    Public Class Script
        Public Interval As Integer = 100
        Public GUID As Guid
        Public ReadOnly Player As New Player
        Friend lastTick As Date = Now
        Private commands As New Dictionary(Of String, ScriptCommandDelegate)

        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)
        Public Event ConsoleCommand(sender As Object, e As ConsoleEventArgs)
        Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)

        Public Sub Wait(ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        Public Function Exists(obj As Object) As Boolean
            Return obj IsNot Nothing
        End Function

        Public Sub BindScriptCommand(name As String, handler As ScriptCommandDelegate)
            commands(name) = handler
        End Sub

        ' Calls the bound handler of the loaded script with that GUID at once.
        Public Sub SendScriptCommand(sGuid As String, command As String, ParamArray args() As Object)
            Dim target As New Guid(sGuid)
            For Each s As Script In Host.scripts
                If s.GUID = target AndAlso s.commands.ContainsKey(command) Then
                    Dim p As New ObjectCollection
                    p.AddRange(args)
                    s.commands(command)(Me, p)
                End If
            Next
        End Sub

        Friend Sub raise(kind As String, e As EventArgs)
            Select Case kind
                Case "tick" : RaiseEvent Tick(Me, e)
                Case "keydown" : RaiseEvent KeyDown(Me, e)
                Case "keyup" : RaiseEvent KeyUp(Me, e)
                Case "console" : RaiseEvent ConsoleCommand(Me, e)
                Case "draw" : RaiseEvent PerFrameDrawing(Me, e)
            End Select
        End Sub
    End Class

End Namespace
