Imports GTA

Public Class SomeNativeCalls

    Private Shared myHash As Integer

    Public mainSettings As TSettings

    Sub New()
        mainSettings = New TSettings(".\scripts\" & getScriptName() & ".ini")
    End Sub

    Public Shared Function getScriptName() As String
        Return Reflection.Assembly.GetExecutingAssembly.GetName.Name
    End Function

    ' The screen is measured against 1280x720.
    Public Function getWidthCoef() As Single
        Return Game.Resolution.Width / 1280
    End Function

    Public Function getHeightCoef() As Single
        Return Game.Resolution.Height / 720
    End Function

    Public Shared Sub debugMsg(sMsg As String)
        Game.Console.Print(sMsg)
    End Sub

    Public Shared Sub getMyHash()
        myHash = GTA.Native.[Function].Call(Of Integer)("GET_HASH_KEY", getScriptName())
    End Sub

    ''' <summary>
    ''' The settings INI: "[section]" headers and "name=value" lines, read and written as text.
    ''' </summary>
    Public Class TSettings
        Private sFile As String

        Sub New(sPath As String)
            sFile = sPath
        End Sub

        Private Function readLines() As List(Of String)
            If IO.File.Exists(sFile) Then Return New List(Of String)(IO.File.ReadAllLines(sFile))
            Return New List(Of String)
        End Function

        ' Returns the index of the name's line in its section, or -1; sectionEnd is where a new
        ' name of that section goes, -1 where the section is missing.
        Private Function findLine(lines As List(Of String), sName As String, sSection As String, ByRef sectionEnd As Integer) As Integer
            Dim bInSection As Boolean = False
            sectionEnd = -1
            For i As Integer = 0 To lines.Count - 1
                Dim l As String = lines(i).Trim
                If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                    bInSection = l.Substring(1, l.Length - 2).Trim.ToLower = sSection.ToLower
                    If bInSection Then sectionEnd = i + 1
                ElseIf bInSection Then
                    If l <> "" Then sectionEnd = i + 1
                    If l.IndexOf("=") > -1 AndAlso l.Substring(0, l.IndexOf("=")).Trim.ToLower = sName.ToLower Then Return i
                End If
            Next
            Return -1
        End Function

        Public Sub WriteINI(sName As String, sSection As String, sValue As String)
            Dim lines As List(Of String) = readLines()
            Dim sectionEnd As Integer
            Dim i As Integer = findLine(lines, sName, sSection, sectionEnd)
            If i > -1 Then
                lines(i) = sName & "=" & sValue
            ElseIf sectionEnd > -1 Then
                lines.Insert(sectionEnd, sName & "=" & sValue)
            Else
                lines.Add("[" & sSection & "]")
                lines.Add(sName & "=" & sValue)
            End If
            IO.File.WriteAllLines(sFile, lines)
        End Sub

        ' The stored value, or Nothing where the name is missing; with bWrite a missing name is
        ' written with its default.
        Private Function readINI(sName As String, sSection As String, sDefault As String, bWrite As Boolean) As String
            Dim lines As List(Of String) = readLines()
            Dim i As Integer = findLine(lines, sName, sSection, 0)
            If i > -1 Then Return lines(i).Substring(lines(i).IndexOf("=") + 1).Trim
            If bWrite Then WriteINI(sName, sSection, sDefault)
            Return Nothing
        End Function

        Public Function settingsGetString(sName As String, sSection As String, sDefault As String, Optional bWrite As Boolean = False) As String
            Dim s As String = readINI(sName, sSection, sDefault, bWrite)
            If s Is Nothing Then Return sDefault
            Return s
        End Function

        Public Function settingsGetInt32(sName As String, sSection As String, iDefault As Integer, Optional bWrite As Boolean = False) As Integer
            Dim i As Integer
            If Int32.TryParse(readINI(sName, sSection, iDefault, bWrite), i) Then Return i
            Return iDefault
        End Function

        Public Function settingsGetDouble(sName As String, sSection As String, dDefault As Double, Optional bWrite As Boolean = False) As Double
            Dim d As Double
            If Double.TryParse(readINI(sName, sSection, dDefault, bWrite), d) Then Return d
            Return dDefault
        End Function

        Public Function settingsGetKey(sName As String, sSection As String, kDefault As Keys, Optional bWrite As Boolean = False) As Keys
            Dim k As Keys
            If [Enum].TryParse(readINI(sName, sSection, kDefault.ToString, bWrite), True, k) Then Return k
            Return kDefault
        End Function
    End Class

    ''' <summary>
    ''' On-screen messages, one at a time: a message shows at once when none is up, else after the
    ''' ones before it.
    ''' </summary>
    Public Class TDisplayMsg
        Private queue As New Queue(Of KeyValuePair(Of String, Integer))
        Private timerShowing As Date = Now

        Public Sub Display(sMsg As String, time As Integer)
            queue.Enqueue(New KeyValuePair(Of String, Integer)(sMsg, time))
            showNext()
        End Sub

        Public Sub Tick(e As GTA.GraphicsEventArgs)
            showNext()
        End Sub

        Private Sub showNext()
            If queue.Count > 0 AndAlso Now >= timerShowing Then
                Dim m As KeyValuePair(Of String, Integer) = queue.Dequeue
                GTA.Native.[Function].Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", m.Key, m.Value, 1)
                timerShowing = Now.AddMilliseconds(m.Value)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A wav file, loaded at once so a missing file throws here.
    ''' </summary>
    Public Class NIBSoundPlayer
        Private player As Media.SoundPlayer

        Sub New(sFile As String, sAlias As String)
            player = New Media.SoundPlayer(sFile)
            player.Load()
        End Sub

        ' Play always starts from the beginning, on its own thread, so the tick goes on.
        Public Sub play(bFromStart As Boolean)
            player.Play()
        End Sub
    End Class

End Class
