Public Class SettingsAndRegistryTests
    Inherits StandInTest

    <Fact>
    Public Sub SettingsComeBackAndAMissingOneGivesTheDefault()
        Tools.SaveSetting("App", "Sec", "Key", "Val")
        Tools.SaveSetting("App", "Sec", "Other", "Ünïcode text")
        Assert.Equal("Val", Tools.GetSetting("App", "Sec", "Key"))
        Assert.Equal("Ünïcode text", Tools.GetSetting("App", "Sec", "Other"))
        Assert.Equal("none", Tools.GetSetting("App", "Sec", "Missing", "none"))
        ' After an empty value is saved, reading it is expected to give the caller's default, just
        ' as a missing value does.
        Tools.SaveSetting("App", "Sec", "Key", "")
        Assert.Equal("default", Tools.GetSetting("App", "Sec", "Key", "default"))
    End Sub

    <Fact>
    Public Sub ValuesAreWrittenOnlyIntoKeysThatExist()
        Registry.CreateNewKey(Registry.HKEY_CURRENT_USER, "Software\Test")
        Registry.WriteValue(Registry.HKEY_CURRENT_USER, "Software\Test", "Name", "42")
        Assert.Equal("42", Registry.ReadValue(Registry.HKEY_CURRENT_USER, "Software\Test", "Name"))
        ' Software\None was never created, so this write must not create it, and the read gives
        ' Nothing.
        Registry.WriteValue(Registry.HKEY_CURRENT_USER, "Software\None", "Name", "42")
        Assert.Null(Registry.ReadValue(Registry.HKEY_CURRENT_USER, "Software\None", "Name"))
    End Sub
End Class

Public Class SoundTests
    Inherits StandInTest

    <Fact>
    Public Sub SoundsPlayFromAFileAStreamAndTheResource()
        Dim file As String = Path.Combine(Folder, "beep.wav")
        ' The embedded beep is copied to a file so the same bytes can be played from a file, from
        ' a stream and through Beep.
        Using resource As Stream = GetType(Sound).Assembly.GetManifestResourceStream("NorriNor.General.beep.wav"), output As Stream = IO.File.Create(file)
            resource.CopyTo(output)
        End Using
        ' The 0.150 s is the data chunk length divided by the byte rate: 8000 bytes per second for
        ' 8-bit mono means a 1200-byte data chunk.
        Dim format As String = ", PCM, 8000 Hz, 8 bits, 1 channels, 0.150 s"
        Call New Sound(file).Play(False)
        ' A synchronous play logs the file path as the source and no ", async"; the log line ends
        ' in vbLf on Linux.
        Assert.Contains("PlaySound: " & file & format & vbLf, LogText())
        Call New Sound(New MemoryStream(IO.File.ReadAllBytes(file))).Play()
        Sound.Beep()
        ' Split gives one more piece than there are matches, so 2 means the stream play and Beep
        ' each logged one asynchronous memory play.
        Assert.Equal(2, Split(LogText(), "PlaySound: memory" & format & ", async").Length - 1)
        ' PlaySound returns before logging when the file doesn't exist.
        Call New Sound(Path.Combine(Folder, "missing.wav")).Play()
        Assert.DoesNotContain("missing.wav", LogText())
    End Sub

    <Fact>
    Public Sub VolumeComesBackAsSet()
        For Each level As Sound.SoundVolumeEnum In {Sound.SoundVolumeEnum.Bas, Sound.SoundVolumeEnum.MoyenHaut}
            Sound.SetVolume(level)
            Assert.Equal(level, Sound.GetVolume())
        Next
    End Sub
End Class

Public Class PowerTests
    Inherits StandInTest

    <Fact>
    Public Sub StatusComesFromThePowerSupplyFolder()
        Dim mains As String = Path.Combine(Folder, "power", "AC")
        Dim battery As String = Path.Combine(Folder, "power", "BAT0")
        ' The power folder is still empty, so AC is 255 (unknown) and the battery flag is 128 (no
        ' battery).
        Assert.True(SystemPower.Read())
        Assert.Equal(SystemPower.ACLineStatusEnum.UnknowStatus, SystemPower.ACLineStatus)
        Assert.Equal(SystemPower.BatteryFlagEnum.NoSystemBattery, SystemPower.BatteryFlag)
        Directory.CreateDirectory(mains)
        Directory.CreateDirectory(battery)
        File.WriteAllText(Path.Combine(mains, "type"), "Mains" & vbLf)
        File.WriteAllText(Path.Combine(mains, "online"), "1" & vbLf)
        File.WriteAllText(Path.Combine(battery, "type"), "Battery" & vbLf)
        File.WriteAllText(Path.Combine(battery, "capacity"), "50" & vbLf)
        File.WriteAllText(Path.Combine(battery, "status"), "Charging" & vbLf)
        Assert.True(SystemPower.Read())
        Assert.Equal(SystemPower.ACLineStatusEnum.Online, SystemPower.ACLineStatus)
        ' A capacity of 50 is neither above 66 nor below 33, so the flag is 0; "Charging" ORs in
        ' 8.
        Assert.Equal(SystemPower.BatteryFlagEnum.Charging, SystemPower.BatteryFlag)
        Assert.Equal(50, SystemPower.BatteryLifePercent)
        Assert.Equal(SystemPower.BatteryFlagEnum.NoSystemBattery, SystemPower.BackupBatteryFlag)
        Assert.InRange(SystemPower.Ticks, Now.AddMinutes(-1).Ticks, Now.Ticks)
    End Sub
End Class

Public Class NotifyTests
    Inherits StandInTest

    <Fact>
    Public Sub AProgramRunsAtItsTimeUnlessCancelled()
        Dim ran As String = Path.Combine(Folder, "ran")
        Dim cancelled As String = Path.Combine(Folder, "cancelled")
        ' Both scripts are due 2 s from now; cancelling matches on the exact path string that
        ' Script returned.
        Assert.True(Notify.RunAppAtTime(Script("run.sh", ran), Now.AddSeconds(2)))
        Assert.True(Notify.RunAppAtTime(Script("cancel.sh", cancelled), Now.AddSeconds(2)))
        Assert.True(Notify.RunAppAtTime(Path.Combine(Folder, "cancel.sh"), Date.MinValue))
        Assert.False(File.Exists(ran))
        Assert.True(Appears(ran))
        ' The extra 500 ms lets the cancelled timer's time pass, so a missing marker file shows
        ' the cancel took effect.
        Threading.Thread.Sleep(500)
        Assert.False(File.Exists(cancelled))
        Assert.False(Notify.RunAppAtTime("", Now))
    End Sub

    <Fact>
    Public Sub EventRegistrationsAreKeptUntilNone()
        Dim program As String = Path.Combine(Folder, "app.sh")
        Assert.True(Notify.RunAppAtEvent(program, Notify.NotifyEventsEnum.WakeUp))
        Assert.True(Notify.RunAppAtEvent(program, Notify.NotifyEventsEnum.TimeChange))
        ' Events are stored comma-joined in the order they were registered: WakeUp then
        ' TimeChange.
        Assert.Equal("11,1", Registry.ReadValue(Registry.HKEY_LOCAL_MACHINE, "Notifications\RunAppAtEvent", program))
        Assert.True(Notify.RunAppAtEvent(program, Notify.NotifyEventsEnum.None))
        Assert.Null(Registry.ReadValue(Registry.HKEY_LOCAL_MACHINE, "Notifications\RunAppAtEvent", program))
        Assert.Contains("registered for event 11", LogText())
    End Sub
End Class

Public Class DeviceTests
    Inherits StandInTest

    <Fact>
    Public Sub DeviceIdShowsTheMachineId()
        Dim id As String = Tools.GetDeviceID()
        ' The 16 machine-id bytes give 32 hex digits plus one dash. The dash at index 20 follows
        ' the 10-byte preset ID, and the 6-byte platform ID comes after it.
        Assert.Equal(33, id.Length)
        Assert.Equal("-"c, id(20))
        Assert.Equal(File.ReadAllText("/etc/machine-id").Trim().ToUpperInvariant(), id.Replace("-", ""))
    End Sub

    <Fact>
    Public Sub ShellExecuteStartsTheProgram()
        Dim ran As String = Path.Combine(Folder, "ran")
        Tools.ShellExecute(Script("run.sh", ran))
        Assert.True(Appears(ran))
        Assert.Contains("run.sh started", LogText())
    End Sub

    <Fact>
    Public Sub NewGuidIsRandomVersion4()
        Dim first As Guid = Tools.NewGUID()
        Assert.Equal("4"c, first.ToString()(14))
        Assert.Contains(first.ToString().Substring(19, 1), "89ab")
        Assert.NotEqual(first, Tools.NewGUID())
    End Sub

    <Fact>
    Public Sub ShortcutPasswordAndIdleTimer()
        Dim shortcut As String = Path.Combine(Folder, "calc.lnk")
        Assert.True(Tools.CreateShortcut(shortcut, "\Windows\calc.exe"))
        ' "\Windows\calc.exe" has 17 characters, which gives the "17#" prefix.
        Assert.Equal("17#\Windows\calc.exe", File.ReadAllText(shortcut))
        ' The folder "none" doesn't exist, so writing the shortcut fails.
        Assert.False(Tools.CreateShortcut(Path.Combine(Folder, "none", "calc.lnk"), "\Windows\calc.exe"))
        Environment.SetEnvironmentVariable("COREDLL_PASSWORD", "secret")
        Assert.True(Tools.CheckPassword("secret"))
        Assert.False(Tools.CheckPassword("wrong"))
        ' Clearing the variable restores the empty default password for later tests.
        Environment.SetEnvironmentVariable("COREDLL_PASSWORD", Nothing)
        Tools.SystemIdleTimerReset()
        Assert.Contains("SystemIdleTimerReset", LogText())
    End Sub
End Class
