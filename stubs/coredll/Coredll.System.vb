''' <summary>
''' Stand-in for Windows CE's coredll.dll: sound and volume, power status, notifications, the
''' device ID and starting programs, done on this machine.
''' </summary>
Partial Public Class Coredll
    Private Const VolumeKey As String = "HKEY_CURRENT_USER\ControlPanel\Volume"
    Private Const EventsKey As String = "HKEY_LOCAL_MACHINE\Notifications\RunAppAtEvent"
    ''' <summary>The programs that CeRunAppAtTime scheduled, each with its timer.</summary>
    Private Shared ReadOnly Scheduled As New Dictionary(Of String, Threading.Timer)

    ''' <summary>
    ''' There is no speaker: the sound's RIFF/WAVE header is read and written to the log. A file
    ''' (SND_FILENAME) or a WAV image in memory (SND_MEMORY, 4); FALSE for anything else.
    ''' </summary>
    Public Shared Function PlaySound(ByVal sound As IntPtr, ByVal flags As Integer) As Integer
        Dim source As String = "memory"
        Dim wav(11) As Byte
        If (flags And 4) <> 0 Then
            Marshal.Copy(sound, wav, 0, 12)
            If Encoding.ASCII.GetString(wav, 0, 4) <> "RIFF" Then Return 0
            ReDim wav(BitConverter.ToInt32(wav, 4) + 7)
            Marshal.Copy(sound, wav, 0, wav.Length)
        Else
            source = Text(sound)
            If Not File.Exists(source) Then Return 0
            wav = File.ReadAllBytes(source)
        End If
        If wav.Length < 12 OrElse Encoding.ASCII.GetString(wav, 0, 4) <> "RIFF" OrElse Encoding.ASCII.GetString(wav, 8, 4) <> "WAVE" Then Return 0
        Dim format As Integer = -1, length As Integer = -1, chunk As Integer = 12
        Do While chunk + 8 <= wav.Length
            Dim size As Integer = BitConverter.ToInt32(wav, chunk + 4)
            Select Case Encoding.ASCII.GetString(wav, chunk, 4)
                Case "fmt " : format = chunk + 8
                Case "data" : length = size
            End Select
            chunk += 8 + size + (size And 1)
        Loop
        If format < 0 OrElse length < 0 Then Return 0
        Dim tag As Integer = BitConverter.ToInt16(wav, format)
        Log(String.Format(CultureInfo.InvariantCulture, "PlaySound: {0}, {1}, {2} Hz, {3} bits, {4} channels, {5:0.000} s{6}",
                          source, If(tag = 1, "PCM", "format " & tag), BitConverter.ToInt32(wav, format + 4), BitConverter.ToInt16(wav, format + 14),
                          BitConverter.ToInt16(wav, format + 2), length / BitConverter.ToInt32(wav, format + 8), If((flags And 1) <> 0, ", async", "")))
        Return 1
    End Function

    ''' <summary>The device's volume is kept in the registry; full volume where none is set.</summary>
    Public Shared Function waveOutGetVolume(ByVal volume As IntPtr) As Integer
        Dim keys = LoadRegistry()
        Marshal.WriteInt32(volume, If(keys.ContainsKey(VolumeKey) AndAlso keys(VolumeKey).ContainsKey("Volume"), CInt(keys(VolumeKey)("Volume")), -1))
        Return 0
    End Function

    Public Shared Function waveOutSetVolume(ByVal volume As Integer) As Integer
        Dim keys = LoadRegistry()
        CreateKey(keys, VolumeKey)("Volume") = volume
        SaveRegistry(keys)
        Return 0
    End Function

    ''' <summary>
    ''' Fills SYSTEM_POWER_STATUS_EX from the power supply as Linux shows it (COREDLL_POWER_SUPPLY,
    ''' else /sys/class/power_supply): a Mains entry gives the AC line, a Battery entry the battery.
    ''' Without them: AC unknown (255), no battery (128). There is no backup battery.
    ''' </summary>
    Public Shared Function GetSystemPowerStatusEx(ByVal status As IntPtr) As Integer
        Dim ac As Integer = 255, flag As Integer = 128, percent As Integer = 255
        Dim folder As String = If(Environment.GetEnvironmentVariable("COREDLL_POWER_SUPPLY"), "/sys/class/power_supply")
        For Each supply As String In If(Directory.Exists(folder), Directory.GetDirectories(folder), New String() {})
            Select Case ReadSupply(supply, "type")
                Case "Mains"
                    ac = If(ReadSupply(supply, "online") = "1", 1, 0)
                Case "Battery"
                    flag = 255
                    If Integer.TryParse(ReadSupply(supply, "capacity"), percent) Then
                        flag = If(percent > 66, 1, If(percent < 5, 4, If(percent < 33, 2, 0)))
                        If ReadSupply(supply, "status") = "Charging" Then flag = flag Or 8
                    Else
                        percent = 255
                    End If
            End Select
        Next
        Dim fields As New MemoryStream
        Using writer As New BinaryWriter(fields)
            writer.Write(New Byte() {CByte(ac), CByte(flag), CByte(percent), 0})
            writer.Write(-1)
            writer.Write(-1)
            writer.Write(New Byte() {0, 128, 255, 0})
            writer.Write(-1)
            writer.Write(-1)
        End Using
        Marshal.Copy(fields.ToArray(), 0, status, 24)
        Return 1
    End Function

    Private Shared Function ReadSupply(ByVal supply As String, ByVal name As String) As String
        Dim path As String = IO.Path.Combine(supply, name)
        Return If(File.Exists(path), File.ReadAllText(path).Trim(), "")
    End Function

    ''' <summary>
    ''' Starts the program at the local time of the SYSTEMTIME; a null SYSTEMTIME cancels it. A
    ''' SYSTEMTIME that is no date (a zeroed one) fails and keeps the program's earlier request.
    ''' </summary>
    Public Shared Function CeRunAppAtTime(ByVal app As IntPtr, ByVal time As IntPtr) As Integer
        Dim program As String = Text(app)
        Dim part = Function(index As Integer) CInt(Marshal.ReadInt16(time, index * 2))
        Dim at As Date = If(time = IntPtr.Zero, Date.MinValue, New Date(part(0), part(1), part(3), part(4), part(5), part(6)))
        SyncLock Scheduled
            If Scheduled.ContainsKey(program) Then Scheduled(program).Dispose()
            Scheduled.Remove(program)
            If time = IntPtr.Zero Then
                Log("CeRunAppAtTime: " & program & " cancelled")
                Return 1
            End If
            Dim wait As Long = Math.Max(0, CLng((at - Date.Now).TotalMilliseconds))
            Scheduled(program) = New Threading.Timer(Sub() Start(program), Nothing, wait, Threading.Timeout.Infinite)
            Log("CeRunAppAtTime: " & program & " scheduled at " & at.ToString("s"))
        End SyncLock
        Return 1
    End Function

    ''' <summary>
    ''' Registers the program for the event, kept in the registry; event 0 removes all of that
    ''' program's registrations. The events don't happen here.
    ''' </summary>
    Public Shared Function CeRunAppAtEvent(ByVal app As IntPtr, ByVal which As Integer) As Integer
        Dim program As String = Text(app)
        Dim keys = LoadRegistry()
        Dim registrations = CreateKey(keys, EventsKey)
        If which = 0 Then
            registrations.Remove(program)
            Log("CeRunAppAtEvent: " & program & " removed from all events")
        Else
            Dim events As New List(Of String)(CStr(If(registrations.ContainsKey(program), registrations(program), "")).Split({","c}, StringSplitOptions.RemoveEmptyEntries))
            If Not events.Contains(CStr(which)) Then events.Add(CStr(which))
            registrations(program) = String.Join(",", events)
            Log("CeRunAppAtEvent: " & program & " registered for event " & which)
        End If
        SaveRegistry(keys)
        Return 1
    End Function

    ''' <summary>
    ''' IOCTL_HAL_GET_DEVICEID: a DEVICE_ID built from /etc/machine-id, its first 10 bytes as the
    ''' preset ID and the last 6 as the platform ID. Answers with the last error: 0, 122 where the
    ''' buffer is too small (its size goes into the first four bytes), 50 for any other code.
    ''' </summary>
    Public Shared Function KernelIoControl(ByVal code As Integer, ByVal output As IntPtr, ByVal outputSize As Integer, ByVal returned As IntPtr) As Integer
        If code <> &H1010054 Then Return 50
        Dim id As String = File.ReadAllText("/etc/machine-id").Trim()
        Dim deviceId As New List(Of Byte)
        For Each field As Integer In {36, 20, 10, 30, 6}
            deviceId.AddRange(BitConverter.GetBytes(field))
        Next
        For i As Integer = 0 To 15
            deviceId.Add(Convert.ToByte(id.Substring(i * 2, 2), 16))
        Next
        If outputSize < deviceId.Count Then
            If outputSize >= 4 Then Marshal.WriteInt32(output, deviceId.Count)
            Return 122
        End If
        Marshal.Copy(deviceId.ToArray(), 0, output, deviceId.Count)
        Marshal.WriteInt32(returned, deviceId.Count)
        Return 0
    End Function

    ''' <summary>Starts the program named by the UTF-16 path at SHELLEXECUTEINFO.lpFile.</summary>
    Public Shared Function ShellExecuteEx(ByVal info As IntPtr) As Integer
        Return If(Start(Marshal.PtrToStringUni(Marshal.ReadIntPtr(info, 8 + 2 * IntPtr.Size))), 1, 0)
    End Function

    ''' <summary>Starts a program (a file with its run bit); False where it can't be started.</summary>
    Private Shared Function Start(ByVal program As String) As Boolean
        Try
            Process.Start(New ProcessStartInfo(program) With {.UseShellExecute = False}).Dispose()
        Catch ex As ComponentModel.Win32Exception
            Log("start: " & program & " can't be started: " & ex.Message)
            Return False
        End Try
        Log("start: " & program & " started")
        Return True
    End Function
End Class
