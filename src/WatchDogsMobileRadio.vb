' Adds a phone radio control to the game: hotkeys or controller buttons turn the mobile phone
' radio on and off, retune it and skip tracks, and a HUD panel shows the station and the current
' song. The constructor only sets the tick interval, and the first ticks call loadMod, which reads
' settings, builds the menu, registers with a mod-list script and loads the texture, sound and
' font. After loading, general_tick polls controller buttons and the hold-to-toggle key and runs
' MRadioTick every 200 ms, while fakeKeyDown routes keys, buttons and menu actions alike. The
' shared lists radioNames and radioTracks are filled from radioTracks.txt and turn game station
' ids and track codes into display text.
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA

Public Class WatchDogsMobileRadio
    Inherits Script

    Dim scriptDisplayName As String = "Watch Dogs Mobile Radio"
    Dim scriptCommandLine As String = "wdradio"
    Dim sGUID As String = "697cce2f-bb6c-46e8-bfde-c1ecd09943c1"

    ''' <summary>
    ''' Relative to the game's working directory; holds mradio.png, w_wheel_tick.wav and
    ''' radioTracks.txt, and loadMod creates it if it is missing.
    ''' </summary>
    Dim scriptFilesFolder As String = ".\scripts\Watch Dogs Mobile Radio files"

    ''' <summary>
    ''' Stays False until loadMod checks the session type; every handler returns early while it is
    ''' False, so a refused session leaves the script inert.
    ''' </summary>
    Dim bModOK As Boolean = False
    Private Shared myRandom As Random
    Private Shared myNative As SomeNativeCalls
    Private Shared OH As ObjectsHandler
    Private Shared myControl As XControls

    Dim bModLoaded As Boolean = False
    ''' <summary>
    ''' Set in the constructor; loadMod does nothing until 300 ms have passed since this time.
    ''' </summary>
    Dim timerLoadMod As Date

    Private Shared DisplayMessage As SomeNativeCalls.TDisplayMsg

    Dim mMenu As Menuz
    Dim bModEnabled As Boolean = True
    Dim bTexturesOk As Boolean = False

    Dim texMRadio As Texture
    ''' <summary>
    ''' Anchor of the panel in screen pixels: the sprite is drawn here and the text starts 85
    ''' width-scaled pixels to its left.
    ''' </summary>
    Dim MRadioPos As Vector2
    ''' <summary>
    ''' Start of the 4-second window during which the panel stays visible.
    ''' </summary>
    Dim timerShowingMRadio As Date = Now
    Dim bShowMRadio As Boolean = False

    'settings
    Dim hkHoldToggleRadio As Keys
    Dim hkNextStation As Keys
    Dim hkPreviousStation As Keys
    Dim hkSkipTrack As Keys
    Dim hkMoveRadioLeft As Keys
    Dim hkMoveRadioRight As Keys
    Dim hkMoveRadioTop As Keys
    Dim hkMoveRadioBottom As Keys

    ''' <summary>
    ''' Controller button codes read from the xbox_buttons section, defaulting to myControl's
    ''' BUTTON_ constants and tested through myControl.
    ''' </summary>
    Dim xhkHoldToggleRadio As Short
    Dim xhkNextStation As Short
    Dim xhkPreviousStation As Short
    Dim xhkSkipTrack As Short

    Dim bAddedToModsList As Boolean = False


    ''' <summary>
    ''' timerToggleRadio is reset on every tick while the toggle key and button are both up, so its
    ''' age is how long they have been held; timerWaitToggleRadio marks the last toggle and keeps a
    ''' 2-second gap between toggles.
    ''' </summary>
    Dim timerToggleRadio As Date = Now
    Dim timerWaitToggleRadio As Date = Now

    ''' <summary>
    ''' Filled from the alias lines of radioTracks.txt; each TRadioName adds itself to this list in
    ''' its constructor.
    ''' </summary>
    Private Shared radioNames As New List(Of TRadioName)
    Private Class TRadioName
        Public id As String
        Public name As String
        ''' <summary>
        ''' The id is lowercased to match fixRadioName's lookup. An empty name falls back to
        ''' fixRadioName(id), which runs before this entry is added, so it comes from an earlier
        ''' alias with the same id or from fixName.
        ''' </summary>
        Sub New(sId As String, sName As String)
            id = sId.ToLower
            If sName <> "" Then name = sName Else name = fixRadioName(id)
            radioNames.Add(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Filled by getRadioTrack; while it is empty, each call reads the file again.
    ''' </summary>
    Private Shared radioTracks As New List(Of TRadioTrack)
    Private Class TRadioTrack
        Public id As Integer
        Public songName As String
        Public artist As String
        ''' <summary>
        ''' The track is added only when pID parses as Int32. It is split at the first " - ": "Some
        ''' Artist - Some Song" has it at index 11, giving artist "Some Artist" and, from index 13
        ''' trimmed, "Some Song". Without " - " the whole text is songName and artist stays Nothing.
        ''' </summary>
        Sub New(pID As String, sTrack As String)
            If Int32.TryParse(pID, id) Then

                If sTrack.IndexOf(" - ") > -1 Then
                    artist = sTrack.Substring(0, sTrack.IndexOf(" - ")).Trim
                    songName = sTrack.Substring(sTrack.IndexOf(" - ") + 2, sTrack.Length - sTrack.IndexOf(" - ") - 2).Trim
                Else
                    songName = sTrack
                End If

                radioTracks.Add(Me)

            End If
        End Sub
    End Class

    ''' <summary>
    ''' MRadioText1 is an action prefix shown before the station name MRadioText2 on the first panel
    ''' line; MRadioText3 is the track on the second line.
    ''' </summary>
    Dim MRadioText1 As String = "Play - "
    Dim MRadioText2 As String = ""
    Dim MRadioText3 As String = ""
    ''' <summary>
    ''' Holds the state chosen by the last toggleRadio instead of being polled; the menu's station
    ''' and skip entries act only while it is True.
    ''' </summary>
    Dim bRadioOn As Boolean = False
    ''' <summary>
    ''' When True, the panel stays up for as long as the phone radio is active instead of hiding
    ''' after 4 seconds.
    ''' </summary>
    Dim dontHideHUD As Boolean = False
    Dim ignorelist As New List(Of Integer)
    Dim bArtistFirst As Boolean = False

    Dim soundsOk As Boolean = False
    Dim radioTickSound As SomeNativeCalls.NIBSoundPlayer

    Private Sub loadMod()
        ' Loading waits at least 300 ms after construction and runs once: a refused session sets
        ' bModLoaded too, and bModOK then keeps the mod idle.
        If Not bModLoaded AndAlso Now.Subtract(timerLoadMod).TotalMilliseconds > 300 Then

            myRandom = New Random(Now.Millisecond)
            ' Waits 110 to 199 ms, since Next(10, 100) returns 10 to 99.
            Wait(100 + myRandom.Next(10, 100))
            SomeNativeCalls.getMyHash()

            Try
                If Not IO.Directory.Exists(scriptFilesFolder) Then
                    IO.Directory.CreateDirectory(scriptFilesFolder)
                End If
            Catch ex As Exception
                Game.Console.Print(scriptDisplayName & " - Error creating the directory:")
                Game.Console.Print(scriptFilesFolder)
                Game.Console.Print(ex.Message)
            End Try

            DisplayMessage = New SomeNativeCalls.TDisplayMsg

            ' Allowed outside network sessions, or inside one when it is in party or LAN mode.
            bModOK = Not GTA.Native.[Function].Call(Of Boolean)("IS_NETWORK_SESSION") OrElse GTA.Native.[Function].Call(Of Boolean)("IS_PARTY_MODE") OrElse GTA.Native.[Function].Call(Of Boolean)("IS_IN_LAN_MODE")

            myRandom = New Random(Now.Millisecond)
            myNative = New SomeNativeCalls
            myControl = New XControls

            ' A refused session gets myNative and myControl but no settings, menu or font, which
            ' is why the handlers test bModOK before using them.
            If Not bModOK Then
                msg(myNative.getScriptName & ": You can't use this script in this kind of MP mode, only in party mode.", 3000)
                Game.Console.Print(myNative.getScriptName & ": You can't use this script in multiplayer because this is considered cheating.")
                bModLoaded = True

                Return
            End If

            'settings

            hkHoldToggleRadio = myNative.mainSettings.settingsGetKey("hkHoldToggleRadio", "hotkeys", Keys.R, True)
            hkNextStation = myNative.mainSettings.settingsGetKey("hkNextStation", "hotkeys", Keys.Right, True)
            hkPreviousStation = myNative.mainSettings.settingsGetKey("hkPreviousStation", "hotkeys", Keys.Left, True)
            hkSkipTrack = myNative.mainSettings.settingsGetKey("hkSkipTrack", "hotkeys", Keys.NumPad0, True)

            hkMoveRadioLeft = myNative.mainSettings.settingsGetKey("hkMoveRadioLeft", "hotkeys", Keys.NumPad4, True)
            hkMoveRadioRight = myNative.mainSettings.settingsGetKey("hkMoveRadioRight", "hotkeys", Keys.NumPad6, True)
            hkMoveRadioTop = myNative.mainSettings.settingsGetKey("hkMoveRadioTop", "hotkeys", Keys.NumPad8, True)
            hkMoveRadioBottom = myNative.mainSettings.settingsGetKey("hkMoveRadioBottom", "hotkeys", Keys.NumPad2, True)

            xhkHoldToggleRadio = myNative.mainSettings.settingsGetInt32("xhkHoldToggleRadio", "xbox_buttons", myControl.BUTTON_DPAD_DOWN, True)
            xhkPreviousStation = myNative.mainSettings.settingsGetInt32("xhkPreviousStation", "xbox_buttons", myControl.BUTTON_BUMPER_LEFT, True)
            xhkNextStation = myNative.mainSettings.settingsGetInt32("xhkNextStation", "xbox_buttons", myControl.BUTTON_BUMPER_RIGHT, True)
            xhkSkipTrack = myNative.mainSettings.settingsGetInt32("xhkSkipTrack", "xbox_buttons", myControl.BUTTON_STICK_RIGHT, True)

            ' Flags are stored as "1" or "0"; any other value reads as False.
            bModEnabled = myNative.mainSettings.settingsGetString("bModEnabled", "general", "1", True) = "1"
            ' Default anchor is 48% across and 52% down, e.g. 614.4 x 374.4 at 1280x720; saved
            ' MRadioPos_x and MRadioPos_y values then override it.
            MRadioPos.X = Game.Resolution.Width * 0.48
            MRadioPos.Y = Game.Resolution.Height * 0.52

            MRadioPos.X = myNative.mainSettings.settingsGetDouble("MRadioPos_x", "general", MRadioPos.X, True)
            MRadioPos.Y = myNative.mainSettings.settingsGetDouble("MRadioPos_y", "general", MRadioPos.Y, True)

            dontHideHUD = myNative.mainSettings.settingsGetString("dontHideHUD", "general", "0", True) = "1"
            bArtistFirst = myNative.mainSettings.settingsGetString("bArtistFirst", "general", "0", True) = "1"

            'menu

            mMenu = New Menuz(scriptDisplayName)

            ' Item names are the keys that fakeKeyDown matches on actualItem.name; the value after
            ' each label shows the current setting.
            mMenu.addItem("bModEnabled", "Mod enabled: ", bModEnabled)
            mMenu.addItem("hkHoldToggleRadio", "Turn radio on/off: ", hkHoldToggleRadio.ToString & " (X: " & myControl.getButtonName(xhkHoldToggleRadio) & ")")

            mMenu.addItem("hkNextStation", "Next station: ", hkNextStation.ToString & " (X: " & myControl.getButtonName(xhkNextStation) & ")")
            mMenu.addItem("hkPreviousStation", "Previous station: ", hkPreviousStation.ToString & " (X: " & myControl.getButtonName(xhkPreviousStation) & ")")
            mMenu.addItem("hkSkipTrack", "Next track: ", hkSkipTrack.ToString & " (X: " & myControl.getButtonName(xhkSkipTrack) & ")")

            mMenu.addItem("MRadioPos", "Set HUD position: ", MRadioPos.ToString)
            mMenu.addItem("dontHideHUD", "Don't hide HUD: ", dontHideHUD)

            mMenu.addItem("bArtistFirst", "Show artist/music name: ", bArtistFirst)

            mMenu.addItem("close", "Close")

            mMenu.startUp(myNative.getWidthCoef, myNative.getHeightCoef)

            ' The position controls are added to the item's full description after startUp and
            ' found again by name.
            mMenu.findItem("MRadioPos").description_full.Add("Controls:")
            mMenu.findItem("MRadioPos").description_full.Add(" " & hkMoveRadioLeft.ToString & ": move to left")
            mMenu.findItem("MRadioPos").description_full.Add(" " & hkMoveRadioRight.ToString & ": move to right")
            mMenu.findItem("MRadioPos").description_full.Add(" " & hkMoveRadioTop.ToString & ": move to top")
            mMenu.findItem("MRadioPos").description_full.Add(" " & hkMoveRadioBottom.ToString & ": move to bottom")
            mMenu.findItem("MRadioPos").description_full.Add(" " & Keys.ControlKey.ToString & ": hold to move slower")

            ' Commands that other scripts can send: menu and closemenu open and close the menu,
            ' and added confirms registration in the mod list.
            BindScriptCommand("menu", AddressOf mainMenuShow)
            BindScriptCommand("closemenu", AddressOf mainMenuClose)

            BindScriptCommand("added", AddressOf modMenuAdded)

            myNative.mainSettings.settingsGetString("Help", "hotkeys", "http://modhelp.example/2014/04/how-to-customize-keyboard-controls.html", True)
            myNative.mainSettings.settingsGetString("Help", "xbox_buttons", "http://modhelp.example/2014/04/how-to-customize-xbox-controlls.html", True)

            'graphics
            Try
                ' If the texture cannot be read, bTexturesOk stays False and the panel draws only
                ' its text, without sprite or backing bars.
                texMRadio = New Texture(IO.File.ReadAllBytes(scriptFilesFolder & "\mradio.png"))
                bTexturesOk = True
            Catch
            End Try

            'sounds
            Try
                ' If the sound cannot be loaded, soundsOk stays False and station changes play no
                ' tick.
                radioTickSound = New SomeNativeCalls.NIBSoundPlayer(scriptFilesFolder & "\w_wheel_tick.wav", "wtick")
                soundsOk = True
            Catch
            End Try

            MRadioFont = New GTA.Font(20 * myNative.getHeightCoef, FontScaling.FontSize)

            ' Blocks loading for up to about a second while registration is attempted.
            waitForModMenuResponse()
            bModLoaded = True

        End If
    End Sub

    Sub New()

        ' Ticks every 10 ms; all loading is deferred to the tick handler.
        Interval = 10

        bModLoaded = False
        timerLoadMod = Now

    End Sub

    ''' <summary>
    ''' Sets the script's GUID from sGUID, then sends "add" with that GUID and the display name to a
    ''' fixed script id every 100 ms until modMenuAdded sets bAddedToModsList or 1000 ms pass; on
    ''' timeout loading continues without registration, and errors only go to debugMsg.
    ''' </summary>
    Private Sub waitForModMenuResponse()
        Try
            Me.GUID = New Guid(sGUID)


            Dim tWait As Date = Now
            While Not bAddedToModsList AndAlso Now.Subtract(tWait).TotalMilliseconds < 1000
                SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", GUID.ToString, scriptDisplayName, "")
                Wait(100)
            End While
        Catch ex As Exception
            SomeNativeCalls.debugMsg(myNative.getScriptName & " error adding menu item: " & ex.Message)
        End Try

    End Sub
    Private Sub modMenuAdded(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        bAddedToModsList = True
    End Sub


    Private Sub showMenu()
        mMenu.Show()
    End Sub

    Private Sub mainMenuShow(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        showMenu()
    End Sub

    Private Sub mainMenuClose(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        mMenu.Hide()
    End Sub
    ''' <summary>
    ''' Uses the shared DisplayMessage, which exists only after loadMod; the drawing handler's
    ''' DisplayMessage.Tick shows it.
    ''' </summary>
    Public Shared Sub msg(smsg As String, Optional ByVal time As Integer = 3000)
        DisplayMessage.Display(smsg, time)
    End Sub
    Private Sub msgEx(smsg As String, Optional ByVal time As Integer = 3000)
        GTA.Native.[Function].Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    ''' <summary>
    ''' Looks up the lowercased id in radioNames, where the first match wins. Otherwise underscores
    ''' become spaces and fixName capitalises the words, e.g. "jazz_nation" gives "Jazz Nation".
    ''' </summary>
    Public Shared Function fixRadioName(sRadio As String) As String
        Dim sR As String = ""
        Dim bNotFound As Boolean = True
        If radioNames.Count > 0 Then
            For Each r As TRadioName In radioNames
                If r.id = sRadio.ToLower Then
                    sR = r.name
                    bNotFound = False
                    Exit For
                End If
            Next
        End If
        If bNotFound Then sR = fixName(sRadio.Replace("_", " "))
        Return sR
    End Function

    ''' <summary>
    ''' Decides from the game's radio state, not from bRadioOn. Inactive radio is enabled for
    ''' gameplay and switched on, and active radio is switched off; either way the panel shows "Play
    ''' - " or "Stop - " with station and track and its 4-second window restarts.
    ''' </summary>
    Private Sub toggleRadio()
        bRadioOn = Not GTA.Native.[Function].Call(Of Boolean)("IS_MOBILE_PHONE_RADIO_ACTIVE")
        If bRadioOn Then
            GTA.Native.[Function].Call("SET_MOBILE_RADIO_ENABLED_DURING_GAMEPLAY", 1)
            GTA.Native.[Function].Call("SET_MOBILE_PHONE_RADIO_STATE", 1)
            MRadioText1 = "Play - "

            MRadioText2 = fixRadioName(GTA.Native.[Function].Call(Of String)("GET_PLAYER_RADIO_STATION_NAME"))
            MRadioText3 = getRadioTrack()
            bShowMRadio = True
            timerShowingMRadio = Now

        Else
            GTA.Native.[Function].Call("SET_MOBILE_PHONE_RADIO_STATE", 0)
            MRadioText1 = "Stop - "

            MRadioText2 = fixRadioName(GTA.Native.[Function].Call(Of String)("GET_PLAYER_RADIO_STATION_NAME"))

            MRadioText3 = getRadioTrack()
            bShowMRadio = True
            timerShowingMRadio = Now

        End If

    End Sub

    Dim MRadioFont As GTA.Font

    ''' <summary>
    ''' Keys go through fakeKeyDown, the same path used by controller buttons and the menu's Enter.
    ''' </summary>
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If Not bModOK OrElse Not bModLoaded Then Return

        fakeKeyDown(e.Key)
    End Sub

    ''' <summary>
    ''' Lowercases the text, then uppercases the first character and each character after a
    ''' separator (space, _, -, . or ,), keeping the separators: "SOME artist - some song" gives
    ''' "Some Artist - Some Song".
    ''' </summary>
    Public Shared Function fixName(sName As String) As String
        Dim sF As String = ""
        sName = sName.ToLower
        Dim bLastCharSpace As Boolean = False
        For i As Int16 = 0 To sName.Length - 1
            If sName.Chars(i) <> " " AndAlso sName.Chars(i) <> "_" AndAlso _
                sName.Chars(i) <> "-" AndAlso sName.Chars(i) <> "." AndAlso _
                sName.Chars(i) <> "," Then
                If i = 0 OrElse bLastCharSpace Then
                    bLastCharSpace = False
                    sF &= sName.Chars(i).ToString.ToUpper
                Else
                    sF &= sName.Chars(i)
                End If
            Else
                bLastCharSpace = True
                sF &= sName.Chars(i)
            End If
        Next
        Return sF
    End Function

    Private Function getRadioTrack() As String
        ' The file is read only while the list is empty; a missing file or one without numeric
        ' codes leaves it empty, so the read is repeated on every call.
        If radioTracks.Count = 0 Then
            Try
                Dim MyFile As New IO.StreamReader(scriptFilesFolder & "\radioTracks.txt")
                Dim sLine, sCode, sTrackName, sAlias As String
                While Not MyFile.EndOfStream
                    sLine = MyFile.ReadLine.Trim
                    ' First pass: the first word is the code and the rest, run through fixName,
                    ' the track. TRadioTrack drops non-numeric codes, which excludes alias lines,
                    ' and the inner Try skips bad lines.
                    If sLine <> "" AndAlso sLine.IndexOf(" ") > -1 Then
                        Try
                            sCode = sLine.Substring(0, sLine.IndexOf(" ")).Trim
                            sTrackName = sLine.Substring(sLine.IndexOf(" "), sLine.Length - sLine.IndexOf(" ")).Trim
                            Dim t As New TRadioTrack(sCode, fixName(sTrackName))
                        Catch
                        End Try
                    End If

                End While
                MyFile.Close()
                MyFile.Dispose()
                ' Second pass reopens the file for alias lines: "alias " is removed wherever it
                ' occurs, then the first word is the station id and the rest its name; a bare id
                ' gets its name from fixRadioName.
                MyFile = New IO.StreamReader(scriptFilesFolder & "\radioTracks.txt")
                While Not MyFile.EndOfStream
                    sLine = MyFile.ReadLine.Trim
                    If sLine <> "" AndAlso sLine.IndexOf("alias ") > -1 Then
                        sLine = sLine.Replace("alias ", "")
                        If sLine.IndexOf(" ") > -1 Then
                            sCode = sLine.Substring(0, sLine.IndexOf(" ")).Trim
                            sAlias = sLine.Substring(sLine.IndexOf(" "), sLine.Length - sLine.IndexOf(" ")).Trim
                            Dim t As New TRadioName(sCode, sAlias)
                        Else
                            Dim t As New TRadioName(sLine, "")
                        End If
                    End If
                End While
                MyFile.Close()
                MyFile.Dispose()
            Catch
            End Try
        End If

        ' The game's current track code is matched against the ids; with no match the result is an
        ' empty string.
        Dim code As Integer = GTA.Native.[Function].Call(Of Integer)("GET_AUDIBLE_MUSIC_TRACK_TEXT_ID")

        Dim sT As String = ""
        For Each t As TRadioTrack In radioTracks
            If t.id = code Then
                ' Artist first gives "Some Artist - Some Song", otherwise "Some Song - Some
                ' Artist"; a Nothing artist equals "" in VB comparison, so songs without an artist
                ' show only the song name.
                If bArtistFirst AndAlso t.artist <> "" Then
                    sT = t.artist & " - " & t.songName
                Else
                    sT = t.songName
                    If t.artist <> "" Then sT &= " - " & t.artist
                End If
                Exit For
            End If
        Next
        Return sT
    End Function


    ''' <summary>
    ''' Throttles MRadioTick to one run per 200 ms from general_tick.
    ''' </summary>
    Dim time200Ms As Date = Now

    ''' <summary>
    ''' Retunes up, ticks, and refreshes the panel with the "Radio: " prefix and a new 4-second
    ''' window; previousStation and skipTrack follow the same steps with their own native call and
    ''' prefix.
    ''' </summary>
    Private Sub nextStation()
        GTA.Native.[Function].Call("RETUNE_RADIO_UP")
        If soundsOk Then radioTickSound.play(True)
        MRadioText1 = "Radio: "

        MRadioText2 = fixRadioName(GTA.Native.[Function].Call(Of String)("GET_PLAYER_RADIO_STATION_NAME"))

        MRadioText3 = getRadioTrack()
        bShowMRadio = True
        timerShowingMRadio = Now
    End Sub

    Private Sub previousStation()
        GTA.Native.[Function].Call("RETUNE_RADIO_DOWN")
        If soundsOk Then radioTickSound.play(True)
        MRadioText1 = "Radio: "

        MRadioText2 = fixRadioName(GTA.Native.[Function].Call(Of String)("GET_PLAYER_RADIO_STATION_NAME"))

        MRadioText3 = getRadioTrack()
        bShowMRadio = True
        timerShowingMRadio = Now
    End Sub

    Private Sub skipTrack()
        GTA.Native.[Function].Call("SKIP_RADIO_FORWARD")
        If soundsOk Then radioTickSound.play(True)
        MRadioText1 = "Skip track - "

        MRadioText2 = fixRadioName(GTA.Native.[Function].Call(Of String)("GET_PLAYER_RADIO_STATION_NAME"))

        MRadioText3 = getRadioTrack()
        bShowMRadio = True
        timerShowingMRadio = Now
    End Sub



    ''' <summary>
    ''' One path for keyboard keys, controller buttons mapped to keyboard hotkeys and the menu's
    ''' Enter. Radio hotkeys act only while the mod is enabled and the phone radio is active, which
    ''' is asked of the game on each call; the menu is handled whether or not the mod is enabled.
    ''' </summary>
    Private Sub fakeKeyDown(key As Keys)
        If Not bModOK OrElse Not bModLoaded Then Return
        If bModEnabled Then

            If GTA.Native.[Function].Call(Of Boolean)("IS_MOBILE_PHONE_RADIO_ACTIVE") Then

                If key = hkPreviousStation Then
                    previousStation()
                ElseIf key = hkNextStation Then
                    nextStation()
                ElseIf key = hkSkipTrack Then
                    skipTrack()
                End If
            End If
        End If

        If mMenu.bMenuON Then
            ' True means the highlighted item was activated; toggles are saved to the settings at
            ' once.
            If mMenu.keydown(key) Then
                If mMenu.actualItem.name = "close" Then
                    mMenu.Hide()
                ElseIf mMenu.actualItem.name = "dontHideHUD" Then
                    dontHideHUD = Not dontHideHUD
                    If dontHideHUD Then myNative.mainSettings.WriteINI("dontHideHUD", "general", "1") Else myNative.mainSettings.WriteINI("dontHideHUD", "general", "0")
                    mMenu.actualItem.descriptionAdd = dontHideHUD
                    ' Turning the option on while the radio is on shows the panel straight away.
                    If dontHideHUD AndAlso bRadioOn Then
                        bShowMRadio = True
                        timerShowingMRadio = Now
                    End If
                ElseIf mMenu.actualItem.name = "hkHoldToggleRadio" Then
                    toggleRadio()
                ElseIf mMenu.actualItem.name = "hkNextStation" Then
                    ' These entries act as test buttons for the matching hotkeys, and only while
                    ' bRadioOn is True.
                    If bRadioOn Then nextStation()
                ElseIf mMenu.actualItem.name = "hkPreviousStation" Then
                    If bRadioOn Then previousStation()
                ElseIf mMenu.actualItem.name = "hkSkipTrack" Then
                    If bRadioOn Then skipTrack()
                ElseIf mMenu.actualItem.name = "bModEnabled" Then
                    bModEnabled = Not bModEnabled
                    If bModEnabled Then myNative.mainSettings.WriteINI("bModEnabled", "general", "1") Else myNative.mainSettings.WriteINI("bModEnabled", "general", "0")
                    ' If the phone radio is active at that moment it is switched off, whichever
                    ' way the flag went.
                    If GTA.Native.[Function].Call(Of Boolean)("IS_MOBILE_PHONE_RADIO_ACTIVE") Then toggleRadio()
                    mMenu.actualItem.descriptionAdd = bModEnabled
                ElseIf mMenu.actualItem.name = "bArtistFirst" Then
                    bArtistFirst = Not bArtistFirst
                    If bArtistFirst Then myNative.mainSettings.WriteINI("bArtistFirst", "general", "1") Else myNative.mainSettings.WriteINI("bArtistFirst", "general", "0")
                    mMenu.actualItem.descriptionAdd = bArtistFirst
                End If
            Else
                ' When the menu did not use the key, Back closes it.
                If key = Keys.Back Then
                    mMenu.Hide()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs every 200 ms. After 4000 ms the panel hides unless dontHideHUD is set, and the prefix
    ''' is cleared so a kept panel shows the station alone. While the radio is active the track is
    ''' polled, and a new non-empty track reopens the window, so each song change shows the panel
    ''' for 4 seconds.
    ''' </summary>
    Private Sub MRadioTick()
        Dim bRadioActive As Boolean = GTA.Native.[Function].Call(Of Boolean)("IS_MOBILE_PHONE_RADIO_ACTIVE")
        If bShowMRadio AndAlso Now.Subtract(timerShowingMRadio).TotalMilliseconds > 4000 Then
            bShowMRadio = dontHideHUD
            MRadioText1 = ""
        End If
        If dontHideHUD AndAlso bRadioActive Then bShowMRadio = True
        If bShowMRadio Then MRadioText2 = fixRadioName(GTA.Native.[Function].Call(Of String)("GET_PLAYER_RADIO_STATION_NAME"))
        If bRadioActive Then
            Dim s As String = MRadioText3
            MRadioText3 = getRadioTrack()
            If s <> MRadioText3 AndAlso MRadioText3 <> "" Then
                bShowMRadio = True
                timerShowingMRadio = Now
            End If
        End If
    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp
        If Not bModOK OrElse Not bModLoaded Then Return

    End Sub

    ''' <summary>
    ''' Until bModLoaded is set, each tick only calls loadMod.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Tick
        If Not bModLoaded Then
            loadMod()
            Return
        Else
            If Not bModOK OrElse Not bModLoaded Then Return
        End If
        ' A True main_tick is handled as an Enter press on the menu.
        If mMenu.main_tick Then fakeKeyDown(Keys.Enter)


        ' The skip button works anywhere; the station buttons work only while the player has no
        ' current vehicle.
        If myControl.usingController Then
            If myControl.isButtonJustPressed(xhkSkipTrack) Then
                fakeKeyDown(hkSkipTrack)
            ElseIf Not Exists(Player.Character.CurrentVehicle) Then
                If myControl.isButtonJustPressed(xhkNextStation) Then
                    ' When next station is mapped to the right bumper, the player character's
                    ' tasks are cleared first.
                    If xhkNextStation = myControl.BUTTON_BUMPER_RIGHT Then
                        Player.Character.Task.ClearAll()
                    End If
                    fakeKeyDown(hkNextStation)
                ElseIf myControl.isButtonJustPressed(xhkPreviousStation) Then
                    fakeKeyDown(hkPreviousStation)
                End If
            End If
        End If


        ' While the position item is highlighted, held keys move the panel 10 px per tick, or 1 px
        ' with Ctrl, and each move is saved at once; the panel is kept visible as a preview.
        If mMenu.bMenuON Then
            If mMenu.actualItem.name = "MRadioPos" Then
                Dim fStep = 10.0
                If Game.isKeyPressed(Keys.ControlKey) Then fStep = 1
                If Game.isKeyPressed(hkMoveRadioLeft) Then
                    MRadioPos.X -= fStep
                    myNative.mainSettings.WriteINI("MRadioPos_x", "general", MRadioPos.X)
                ElseIf Game.isKeyPressed(hkMoveRadioRight) Then
                    MRadioPos.X += fStep
                    myNative.mainSettings.WriteINI("MRadioPos_x", "general", MRadioPos.X)
                End If
                If Game.isKeyPressed(hkMoveRadioTop) Then
                    MRadioPos.Y -= fStep
                    myNative.mainSettings.WriteINI("MRadioPos_y", "general", MRadioPos.Y)
                ElseIf Game.isKeyPressed(hkMoveRadioBottom) Then
                    MRadioPos.Y += fStep
                    myNative.mainSettings.WriteINI("MRadioPos_y", "general", MRadioPos.Y)
                End If
                bShowMRadio = True
                timerShowingMRadio = Now
                mMenu.actualItem.descriptionAdd = MRadioPos.ToString
            End If
        End If
        If bModEnabled Then
            If Now.Subtract(time200Ms).TotalMilliseconds > 200 Then
                time200Ms = Now
                MRadioTick()
            End If
            ' Hold-to-toggle: with the radio off the key must be held over 500 ms, with it on over
            ' 1000 ms. Held from off, the radio turns on at about 500 ms, then off at about 2500
            ' ms, when the 2-second gap since the last toggle runs out.
            If Not Game.isKeyPressed(hkHoldToggleRadio) AndAlso Not myControl.isButtonDown(xhkHoldToggleRadio) Then
                timerToggleRadio = Now
            Else
                Dim fMs As Short = 500
                If bRadioOn Then fMs = 1000
                If Now.Subtract(timerToggleRadio).TotalMilliseconds > fMs AndAlso Now.Subtract(timerWaitToggleRadio).TotalMilliseconds > 2000 Then
                    timerWaitToggleRadio = Now
                    toggleRadio()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' "?" lists the command, and the command string opens the menu.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As GTA.ConsoleEventArgs) Handles Me.ConsoleCommand
        If Not bModOK OrElse Not bModLoaded Then Return

        If e.Command = "?" Then
            Game.Console.Print(scriptCommandLine & " - Show " & scriptDisplayName & " menu")
        ElseIf e.Command = scriptCommandLine Then
            showMenu()
        End If
    End Sub


    ''' <summary>
    ''' Long texts get their width estimated at 8.5 px per character for the track or 13 px for the
    ''' station, scaled by the height coefficient. If the right end passes the screen, the panel
    ''' shifts left by 35% of that width: a 40-character track at X=1100 on a 1280-wide screen
    ''' reaches 1355, so X drops by 119 to 981.
    ''' </summary>
    Private Sub radioGE(g As GTA.Graphics)
        If bShowMRadio AndAlso bModEnabled Then
            Dim p As Vector2 = MRadioPos

            If MRadioText3.Length > 29 Then
                If p.X - 85 * myNative.getWidthCoef + MRadioText3.Length * 8.5 * myNative.getHeightCoef > Game.Resolution.Width Then
                    p.X -= MRadioText3.Length * 8.5 * myNative.getHeightCoef * 0.35
                End If
            End If
            If MRadioText2.Length > 17 Then
                If p.X - 85 * myNative.getWidthCoef + MRadioText2.Length * 13 * myNative.getHeightCoef > Game.Resolution.Width Then
                    p.X -= MRadioText2.Length * 13 * myNative.getHeightCoef * 0.35
                End If
            End If
            If bTexturesOk Then
                g.DrawSprite(texMRadio, p.X, p.Y, 400 * myNative.getHeightCoef, 100 * myNative.getHeightCoef)

                ' Only drawn with the sprite: thick 65 px black bars widen the backdrop behind
                ' long texts.
                If MRadioText3.Length > 29 Then
                    g.DrawLine(p.X - 90 * myNative.getWidthCoef, p.Y + 2 * myNative.getHeightCoef, p.X - 90 * myNative.getWidthCoef + MRadioText3.Length * 8.5 * myNative.getHeightCoef, p.Y + 2 * myNative.getHeightCoef, 65 * myNative.getHeightCoef, Color.Black)
                End If
                If MRadioText2.Length > 17 Then
                    g.DrawLine(p.X - 85 * myNative.getWidthCoef, p.Y + 2 * myNative.getHeightCoef, p.X - 85 * myNative.getWidthCoef + MRadioText2.Length * 13 * myNative.getHeightCoef, p.Y + 2 * myNative.getHeightCoef, 65 * myNative.getHeightCoef, Color.Black)
                End If
            End If

            g.DrawText(MRadioText1 & MRadioText2, p.X - 85 * myNative.getWidthCoef, p.Y - 20 * myNative.getHeightCoef, MRadioFont)
            g.DrawText(MRadioText3, p.X - 85 * myNative.getWidthCoef, p.Y + 4 * myNative.getHeightCoef, Color.FromArgb(255, 200, 200, 200), MRadioFont)
        End If
    End Sub

    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs) Handles Me.PerFrameDrawing
        ' The menu and display objects exist only after loading, so nothing is drawn before then;
        ' a refused session shows its message alone.
        If bModLoaded Then
            DisplayMessage.Tick(e)
            If Not bModOK Then Return

            ' Menu and panel are drawn only in an allowed session.
            mMenu.Tick(e.Graphics)
            radioGE(e.Graphics)
        End If
    End Sub
End Class
