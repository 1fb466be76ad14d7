' Stand-in of the game's .NET script host (not the real host): started in a game folder, it loads
' every Script class from the DLLs in .\scripts\ beside a stand-in of the mods list, runs their
' ticks and frames in real time and takes one command a line on standard input (see README).
' The game's state is a small made-up one: three radio stations and a few tracks.

Namespace GTA

    Public Module Host
        Friend scripts As New List(Of Script)
        Friend resolution As New Size(1280, 720)
        Friend keysDown As New HashSet(Of Keys)
        Friend playerVehicle As Vehicle
        Friend tasksCleared As Integer
        Private network, party, lan, usingPad As Boolean
        Private padDown As New HashSet(Of Integer), padJust As New HashSet(Of Integer)
        Private gate As New Object
        Private frame As New List(Of String)
        Private message As String = "", messageUntil As Date

        Private stations() As String = {"CITY_ROCK", "BEAT_FM", "JAZZ_NATION"}
        Private tracks()() As Integer = {New Integer() {101, 102, 103}, New Integer() {201, 202}, New Integer() {301, 302}}
        Private trackAt(2) As Integer
        Private station As Integer
        Private radioEnabled, radioOn As Boolean
        Private trackStart As Date
        Private Const trackLength As Integer = 6000

        Private Sub retune(stationStep As Integer, trackStep As Integer)
            station = (station + stationStep + stations.Length) Mod stations.Length
            trackAt(station) = (trackAt(station) + trackStep) Mod tracks(station).Length
            trackStart = Now
        End Sub

        Friend Function native(name As String, args() As Object) As Object
            SyncLock gate
                Select Case name
                    Case "IS_NETWORK_SESSION" : Return network
                    Case "IS_PARTY_MODE" : Return party
                    Case "IS_IN_LAN_MODE" : Return lan
                    Case "SET_MOBILE_RADIO_ENABLED_DURING_GAMEPLAY" : radioEnabled = CInt(args(0)) = 1
                    Case "SET_MOBILE_PHONE_RADIO_STATE"
                        radioOn = CInt(args(0)) = 1 AndAlso radioEnabled
                        trackStart = Now
                    Case "IS_MOBILE_PHONE_RADIO_ACTIVE" : Return radioOn
                    Case "GET_PLAYER_RADIO_STATION_NAME" : Return stations(station)
                    Case "RETUNE_RADIO_UP" : retune(1, 0)
                    Case "RETUNE_RADIO_DOWN" : retune(-1, 0)
                    Case "SKIP_RADIO_FORWARD" : retune(0, 1)
                    Case "GET_AUDIBLE_MUSIC_TRACK_TEXT_ID" : Return If(radioOn, tracks(station)(trackAt(station)), 0)
                    Case "PRINT_STRING_WITH_LITERAL_STRING_NOW"
                        message = CStr(args(1))
                        messageUntil = Now.AddMilliseconds(CInt(args(2)))
                    Case "IS_USING_CONTROLLER" : Return usingPad
                    Case "IS_BUTTON_PRESSED" : Return CInt(args(0)) = 0 AndAlso padDown.Contains(CInt(args(1)))
                    Case "IS_BUTTON_JUST_PRESSED" : Return CInt(args(0)) = 0 AndAlso padJust.Contains(CInt(args(1)))
                    Case "GET_HASH_KEY"
                        ' One-at-a-time hash of the lower-cased name, 32 bits.
                        Dim h As Long = 0
                        For Each c As Char In CStr(args(0)).ToLower
                            h = (h + AscW(c)) And &HFFFFFFFFL
                            h = (h + (h << 10)) And &HFFFFFFFFL
                            h = h Xor (h >> 6)
                        Next
                        h = (h + (h << 3)) And &HFFFFFFFFL
                        h = h Xor (h >> 11)
                        h = (h + (h << 15)) And &HFFFFFFFFL
                        Return CInt(If(h > Integer.MaxValue, h - &H100000000L, h))
                    Case Else : Throw New ArgumentException("unknown native " & name)
                End Select
            End SyncLock
            Return Nothing
        End Function

        Private Sub raise(kind As String, e As EventArgs, Optional only As Script = Nothing)
            SyncLock gate
                For Each s As Script In scripts.ToArray
                    If only IsNot Nothing AndAlso s IsNot only Then Continue For
                    Try
                        s.raise(kind, e)
                    Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
                        System.Console.WriteLine("host: " & s.GetType.Name & " " & kind & " error: " & ex.ToString)
                    End Try
                Next
            End SyncLock
        End Sub

        Private Sub gameLoop()
            Do
                SyncLock gate
                    If radioOn AndAlso Now.Subtract(trackStart).TotalMilliseconds > trackLength Then retune(0, 1)
                    For Each s As Script In scripts.ToArray
                        If Now.Subtract(s.lastTick).TotalMilliseconds >= s.Interval Then
                            s.lastTick = Now
                            raise("tick", EventArgs.Empty, s)
                        End If
                    Next
                    Dim g As New Graphics
                    raise("draw", New GraphicsEventArgs(g))
                    frame = g.drawn
                    padJust.Clear()
                End SyncLock
                Thread.Sleep(10)
            Loop
        End Sub

        Private Sub holdKeys(names As String, ms As Integer)
            Dim ks As New List(Of Keys)
            For Each n As String In names.Split("+"c)
                ks.Add([Enum].Parse(GetType(Keys), n, True))
            Next
            usingPad = False
            For Each k As Keys In ks
                SyncLock gate
                    keysDown.Add(k)
                End SyncLock
                raise("keydown", New KeyEventArgs(k))
            Next
            Thread.Sleep(ms)
            ks.Reverse()
            For Each k As Keys In ks
                SyncLock gate
                    keysDown.Remove(k)
                End SyncLock
                raise("keyup", New KeyEventArgs(k))
            Next
        End Sub

        Private Sub holdPad(button As Integer, ms As Integer)
            SyncLock gate
                usingPad = True
                padDown.Add(button)
                padJust.Add(button)
            End SyncLock
            Thread.Sleep(ms)
            SyncLock gate
                padDown.Remove(button)
            End SyncLock
        End Sub

        Private Sub command(line As String)
            Dim w() As String = line.Split(New Char() {" "c}, 2)
            Dim arg As String = If(w.Length > 1, w(1).Trim, "")
            Dim a() As String = arg.Split(" "c)
            Select Case w(0)
                Case "press" : holdKeys(arg, 30)
                Case "hold" : holdKeys(a(0), CInt(a(1)))
                Case "pad" : holdPad(CInt(arg), 30)
                Case "padhold" : holdPad(CInt(a(0)), CInt(a(1)))
                Case "console" : raise("console", New ConsoleEventArgs(arg))
                Case "vehicle" : playerVehicle = If(arg = "on", New Vehicle, Nothing)
                Case "wait" : Thread.Sleep(CInt(arg))
                Case "screen"
                    Thread.Sleep(30)
                    SyncLock gate
                        System.Console.WriteLine("screen:")
                        System.Console.WriteLine("radio " & If(radioOn, "on ", "off ") & stations(station) & " " & tracks(station)(trackAt(station)) & ", tasks cleared " & tasksCleared)
                        If Now < messageUntil Then System.Console.WriteLine("message " & message)
                        For Each d As String In frame
                            System.Console.WriteLine(d)
                        Next
                    End SyncLock
                Case Else : System.Console.WriteLine("host: unknown command " & line)
            End Select
        End Sub

        Sub Main(args() As String)
            For i As Integer = 0 To args.Length - 1
                Select Case args(i)
                    Case "--network" : network = True
                    Case "--party" : party = True
                    Case "--lan" : lan = True
                    Case "--resolution"
                        Dim wh() As String = args(i + 1).Split("x"c)
                        resolution = New Size(CInt(wh(0)), CInt(wh(1)))
                End Select
            Next
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(s, e) If(New Reflection.AssemblyName(e.Name).Name = "ScriptHost", Reflection.Assembly.GetExecutingAssembly, Nothing)
            scripts.Add(New ModsList)
            For Each dll As String In IO.Directory.GetFiles("scripts", "*.dll")
                For Each t As Type In Reflection.Assembly.LoadFrom(IO.Path.GetFullPath(dll)).GetTypes
                    If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then scripts.Add(Activator.CreateInstance(t))
                Next
            Next
            Dim loopThread As New Thread(AddressOf gameLoop) With {.IsBackground = True}
            loopThread.Start()
            Dim line As String = System.Console.ReadLine
            While line IsNot Nothing AndAlso line.Trim <> "quit"
                Try
                    If line.Trim <> "" Then command(line.Trim)
                Catch ex As Exception
                    System.Console.WriteLine("host: " & ex.Message)
                End Try
                line = System.Console.ReadLine
            End While
        End Sub
    End Module

    ' Stand-in of the mods list, a separate script the mod registers with.
    Friend Class ModsList
        Inherits Script
        Private mods As New List(Of String())

        Sub New()
            GUID = New Guid("54934b85-ffff-ffff-ffff-1051db2f6b29")
            BindScriptCommand("add", AddressOf add)
            AddHandler ConsoleCommand, AddressOf onConsole
        End Sub

        Private Sub add(sender As Script, Parameter As ObjectCollection)
            If Not mods.Exists(Function(m) m(0) = CStr(Parameter(0))) Then mods.Add({CStr(Parameter(0)), CStr(Parameter(1))})
            SendScriptCommand(CStr(Parameter(0)), "added")
        End Sub

        Private Sub onConsole(sender As Object, e As ConsoleEventArgs)
            Dim w() As String = e.Command.Split(" "c)
            If w(0) = "?" Then Game.Console.Print("mods - List the mods; mods N - Show mod N's menu; mods close - Close the menus")
            If w(0) <> "mods" Then Return
            For i As Integer = 0 To mods.Count - 1
                If w.Length = 1 Then
                    Game.Console.Print((i + 1) & " " & mods(i)(1))
                Else
                    SendScriptCommand(mods(i)(0), If(w(1) = (i + 1).ToString, "menu", "closemenu"))
                End If
            Next
        End Sub
    End Class

End Namespace
