<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the built host stand-in with the mod, each run in a game folder of its own.
Friend Module Host

    ' Copies the built game folder (host, mod and its files) into a new temporary one, with the
    ' settings INI written first where one is given.
    Function newGame(Optional ini As String = Nothing) As String
        Dim built As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "game"))
        Dim dir As String = Path.Combine(Path.GetTempPath, "wdradio-" & Guid.NewGuid.ToString("N"))
        For Each f As String In Directory.GetFiles(built, "*", SearchOption.AllDirectories)
            If f.EndsWith(".ini") Then Continue For
            Dim target As String = dir & f.Substring(built.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        If ini IsNot Nothing Then File.WriteAllText(iniPath(dir), ini)
        Return dir
    End Function

    Function iniPath(dir As String) As String
        Return Path.Combine(dir, "scripts", "WatchDogsMobileRadio.ini")
    End Function

    ' Runs the host in the folder with the commands, separated by ";", and returns what it printed.
    Function run(dir As String, commands As String, Optional options As String = "") As String
        Dim info As New ProcessStartInfo("mono", "ScriptHost.exe " & options) With {.WorkingDirectory = dir, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p As Process = Process.Start(info)
        p.BeginErrorReadLine()
        p.StandardInput.WriteLine(commands.Replace(";", vbLf) & vbLf & "quit")
        p.StandardInput.Close()
        Dim output As String = p.StandardOutput.ReadToEnd
        p.WaitForExit()
        Return output
    End Function

    ' What each "screen" command printed, in order.
    Function screens(output As String) As String()
        Dim parts() As String = output.Split(New String() {"screen:"}, StringSplitOptions.None)
        Return parts.Skip(1).ToArray
    End Function

End Module
