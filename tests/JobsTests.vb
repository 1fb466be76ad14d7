' The mod's jobs, one test each, through the mod as the host stand-in loads and drives it.
Public Class JobsTests

    <Fact>
    Public Sub LoadWritesDefaultsAndRegistersWithTheModsList()
        Dim dir As String = newGame()
        Directory.Delete(Path.Combine(dir, "scripts", "Watch Dogs Mobile Radio files"), True)
        Dim output As String = run(dir, "wait 1500;console mods")
        Assert.True(Directory.Exists(Path.Combine(dir, "scripts", "Watch Dogs Mobile Radio files")))
        Dim ini As String = File.ReadAllText(iniPath(dir))
        For Each line As String In {"[hotkeys]", "hkHoldToggleRadio=R", "hkNextStation=Right", "hkPreviousStation=Left", "hkSkipTrack=NumPad0",
                                    "hkMoveRadioLeft=NumPad4", "hkMoveRadioRight=NumPad6", "hkMoveRadioTop=NumPad8", "hkMoveRadioBottom=NumPad2",
                                    "[xbox_buttons]", "xhkHoldToggleRadio=9", "xhkPreviousStation=4", "xhkNextStation=6", "xhkSkipTrack=19",
                                    "[general]", "bModEnabled=1", "dontHideHUD=0", "bArtistFirst=0"}
            Assert.Contains(line, ini)
        Next
        Assert.Equal(614.4, Double.Parse(Regex.Match(ini, "MRadioPos_x=(\S+)").Groups(1).Value), 3)
        Assert.Equal(374.4, Double.Parse(Regex.Match(ini, "MRadioPos_y=(\S+)").Groups(1).Value), 3)
        Assert.Equal(2, Regex.Matches(ini, "Help=http").Count)
        Assert.Contains("1 Watch Dogs Mobile Radio", output)
    End Sub

    <Fact>
    Public Sub NetworkSessionIsRefusedAndWritesNothing()
        Dim dir As String = newGame()
        Dim output As String = run(dir, "wait 2000;hold R 700;console wdradio;console ?;screen", "--network")
        Assert.Contains("WatchDogsMobileRadio: You can't use this script in multiplayer because this is considered cheating.", output)
        Assert.Equal(output.IndexOf("considered cheating"), output.LastIndexOf("considered cheating")) ' loaded once, not retried
        Dim screen As String = screens(output)(0)
        Assert.Contains("message WatchDogsMobileRadio: You can't use this script in this kind of MP mode, only in party mode.", screen)
        Assert.Contains("radio off", screen)
        Assert.DoesNotContain("text ", screen)
        Assert.DoesNotContain("wdradio -", output)
        Assert.False(File.Exists(iniPath(dir)))
        Assert.False(Directory.Exists(Path.Combine(dir, "scripts", "scripts")))

        Assert.Contains("wdradio - Show", run(newGame(), "wait 1500;console ?", "--network --party"))
    End Sub

    <Fact>
    Public Sub ConsoleHelpAndMenuCommand()
        Dim output As String = run(newGame(), "wait 1500;console ?;console wdradio;screen")
        Assert.Contains("wdradio - Show Watch Dogs Mobile Radio menu", output)
        Assert.Contains("> Mod enabled: True", screens(output)(0))
    End Sub

    <Fact>
    Public Sub HoldTogglesThePhoneRadio()
        ' On after 0.5 s; a second hold within 2 s, and a 0.7 s one (off needs 1 s), leave it on.
        Dim s() As String = screens(run(newGame(), "wait 2000;hold R 700;screen;hold R 1200;screen;wait 600;hold R 700;screen;hold R 1200;screen"))
        Assert.Contains("radio on CITY_ROCK", s(0))
        Assert.Contains("sprite 614.4 374.4 400 100", s(0))
        Assert.Contains("text 529.4 354.4 Play - Liberty City Rock Radio", s(0))
        Assert.Contains("text 529.4 378.4 Loud Song - The Big Band", s(0))
        Assert.Contains("radio on", s(1))
        Assert.Contains("radio on", s(2))
        Assert.Contains("radio off", s(3))
        Assert.Contains("Stop - Liberty City Rock Radio", s(3))
    End Sub

    <Fact>
    Public Sub NextAndPreviousStationWhileTheRadioIsOn()
        Dim s() As String = screens(run(newGame(), "wait 2000;press Right;screen;hold R 700;press Right;screen;press Left;press Left;screen"))
        Assert.Contains("radio off CITY_ROCK", s(0))
        Assert.DoesNotContain("text ", s(0))
        Assert.Contains("radio on BEAT_FM", s(1))
        Assert.Contains("Radio: Beat Fm", s(1))
        Assert.Contains("Night Drive - Dj Beat", s(1))
        Assert.Contains("radio on JAZZ_NATION", s(2))
        Assert.Contains("Radio: Jazz Nation", s(2))
        Assert.Contains("Blue Notes - Smooth Trio", s(2))
    End Sub

    <Fact>
    Public Sub ToggleStationsAndSkipByPad()
        ' The right bumper clears the character's tasks; in a vehicle the bumpers do nothing.
        Dim s() As String = screens(run(newGame(), "wait 2000;padhold 9 700;pad 6;screen;pad 4;vehicle on;pad 6;screen;pad 19;screen"))
        Assert.Contains("radio on BEAT_FM 201, tasks cleared 1", s(0))
        Assert.Contains("Radio: Beat Fm", s(0))
        Assert.Contains("radio on CITY_ROCK 101, tasks cleared 1", s(1))
        Assert.Contains("radio on CITY_ROCK 102", s(2))
        Assert.Contains("Skip track - Liberty City Rock Radio", s(2))
    End Sub

    <Fact>
    Public Sub SkipTrack()
        Dim s() As String = screens(run(newGame(), "wait 2000;hold R 700;press NumPad0;screen;press NumPad0;screen"))
        Assert.Contains("radio on CITY_ROCK 102", s(0))
        Assert.Contains("Skip track - Liberty City Rock Radio", s(0))
        Assert.Contains("A Very Long Song Name That Goes On - The Big Band", s(0))
        Assert.Contains(" Instrumental Interlude" & vbLf, s(1).Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub PanelHidesAfter4sShowsOnTrackChangeAndShiftsLeft()
        ' Near the right edge the long track name shifts the panel 145.8 px left.
        Dim s() As String = screens(run(newGame("[general]" & vbLf & "MRadioPos_x=1100"), "wait 2000;hold R 700;press NumPad0;screen;wait 4600;screen;wait 4000;screen"))
        Assert.Contains("sprite 954.23 374.4", s(0))
        Assert.Contains("line ", s(0))
        Assert.DoesNotContain("sprite", s(1))
        Assert.Contains("radio on CITY_ROCK 103", s(2))
        Assert.Contains("text 910.35 354.4 Liberty City Rock Radio", s(2))

        s = screens(run(newGame("[general]" & vbLf & "dontHideHUD=1"), "wait 2000;hold R 700;wait 4500;screen"))
        Assert.Contains("sprite 614.4", s(0))
    End Sub

    <Fact>
    Public Sub ArtistFirstAndUnknownTrack()
        Dim s() As String = screens(run(newGame("[general]" & vbLf & "bArtistFirst=1"), "wait 2000;hold R 700;screen;press Left;press NumPad0;screen"))
        Assert.Contains("The Big Band - Loud Song", s(0))
        Assert.Contains("radio on JAZZ_NATION 302", s(1))
        Assert.Contains("text 529.4 378.4 " & vbLf, s(1).Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub MenuWrapsTogglesSavesAndCloses()
        Dim dir As String = newGame()
        Dim s() As String = screens(run(dir, "wait 1500;console wdradio;press Up;screen;press Down;press Down;screen;press Enter;press Up;press Up;press Up;press Up;screen;" &
                                        "press Enter;screen;press Back;screen;console mods 1;screen;console mods close;screen"))
        Assert.Contains("> Close", s(0))
        Assert.Contains("> Turn radio on/off: R (X: DPadDown)", s(1))
        Assert.Contains("radio on", s(2))
        Assert.Contains("> Don't hide HUD: False", s(2))
        Assert.Contains("> Don't hide HUD: True", s(3))
        Assert.Contains("dontHideHUD=1", File.ReadAllText(iniPath(dir)))
        Assert.DoesNotContain("Don't hide HUD", s(4))
        Assert.Contains("> Mod enabled: True", s(5))
        Assert.DoesNotContain("Mod enabled", s(6))
    End Sub

    <Fact>
    Public Sub MoveTheHudAndKeepItForTheNextStart()
        Dim dir As String = newGame()
        Dim pick As String = "wait 1500;console wdradio;press Down;press Down;press Down;press Down;press Down;"
        Dim s() As String = screens(run(dir, pick & "hold NumPad6 100;screen;hold ControlKey+NumPad8 50;screen"))
        Dim m As Match = Regex.Match(s(0), "> Set HUD position: X:([\d.]+) Y:374.4")
        Dim x As Double = Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        Assert.True(x >= 624.4 AndAlso Math.Round(x - 614.4, 3) Mod 10 = 0, x.ToString)
        Dim y As Double = Double.Parse(Regex.Match(s(1), "Y:([\d.]+)").Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        Assert.InRange(374.4 - y, 0.9, 9.1)
        Dim ini As String = File.ReadAllText(iniPath(dir))
        Assert.Contains("MRadioPos_x=" & m.Groups(1).Value, ini)
        Assert.Contains("MRadioPos_y=" & y, ini)

        Assert.Contains("> Set HUD position: X:" & m.Groups(1).Value & " Y:" & y, screens(run(dir, pick & "screen"))(0))
    End Sub

    <Fact>
    Public Sub CustomControlsReplaceTheDefaultsAndBadValuesFallBack()
        ' The INI rules too: a present value is read, a bad one gives the default and stays, a
        ' missing name is written into its own section, a missing section is added, other lines stay.
        Dim dir As String = newGame(String.Join(vbLf, {"[hotkeys]", "hkHoldToggleRadio=T", "hkSkipTrack=Nonsense", "; kept note", "",
                                                        "[xbox_buttons]", "xhkNextStation=11", "[other]", "x=1"}))
        Dim s() As String = screens(run(dir, "wait 2000;hold R 700;screen;hold T 700;pad 6;screen;pad 11;press NumPad0;screen;console wdradio;screen"))
        Assert.Contains("radio off", s(0))
        Assert.Contains("radio on CITY_ROCK 101", s(1))
        Assert.Contains("radio on BEAT_FM 202", s(2))
        Assert.Contains("Turn radio on/off: T (X: DPadDown)", s(3))
        Assert.Contains("Next station: Right (X: DPadRight)", s(3))
        Assert.Contains("Next track: NumPad0 (X: RightStick)", s(3))
        Dim ini As String = File.ReadAllText(iniPath(dir)).Replace(vbCr, "")
        Assert.Contains("hkSkipTrack=Nonsense" & vbLf & "; kept note" & vbLf & "hkNextStation=Right", ini)
        Assert.True(ini.IndexOf("Help=") < ini.IndexOf("[xbox_buttons]"))
        Assert.Contains("xhkNextStation=11" & vbLf & "xhkHoldToggleRadio=9", ini)
        Assert.Contains("[other]" & vbLf & "x=1" & vbLf, ini)
        Assert.Contains("[general]" & vbLf & "bModEnabled=1", ini)
    End Sub

    <Fact>
    Public Sub MenuByPad()
        Dim s() As String = screens(run(newGame(), "wait 1500;console wdradio;pad 9;screen;pad 16;screen;pad 8;pad 8;screen;pad 16;screen"))
        Assert.Contains("> Turn radio on/off", s(0))
        Assert.Contains("radio on", s(1))
        Assert.Contains("> Close", s(2))
        Assert.DoesNotContain("Close", s(3))
    End Sub

End Class
