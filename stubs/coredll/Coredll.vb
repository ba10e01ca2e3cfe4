''' <summary>
''' Stand-in for Windows CE's coredll.dll. libcoredll.so (coredll.c) hands each native call to the
''' Shared method of the same name here, which does the work on this machine. Settings, all read
''' from the environment at each call: COREDLL_REGISTRY (the registry file), COREDLL_POWER_SUPPLY
''' (the power-supply folder), COREDLL_LOG (where each outside effect is written, else standard
''' error) and COREDLL_PASSWORD (the device password, else empty).
''' </summary>
Partial Public Class Coredll
    ''' <summary>Open handles: registry keys (their full names) and crypto contexts.</summary>
    Private Shared ReadOnly OpenHandles As New Dictionary(Of Integer, Object)
    Private Shared LastHandle As Integer

    Private Shared Function NewHandle(ByVal target As Object) As Integer
        SyncLock OpenHandles
            LastHandle += 1
            OpenHandles(LastHandle) = target
            Return LastHandle
        End SyncLock
    End Function

    Private Shared Function Lookup(ByVal handle As Integer) As Object
        Dim target As Object = Nothing
        SyncLock OpenHandles
            OpenHandles.TryGetValue(handle, target)
        End SyncLock
        Return target
    End Function

    ''' <summary>A string argument arrives as UTF-8 (Ansi under Mono).</summary>
    Private Shared Function Text(ByVal pointer As IntPtr) As String
        Return Marshal.PtrToStringAnsi(pointer)
    End Function

    Friend Shared Sub Log(ByVal line As String)
        Dim path As String = Environment.GetEnvironmentVariable("COREDLL_LOG")
        SyncLock OpenHandles
            If path Is Nothing Then
                Console.Error.WriteLine("coredll: " & line)
            Else
                File.AppendAllText(path, "coredll: " & line & Environment.NewLine)
            End If
        End SyncLock
    End Sub

    Public Shared Function LocalAlloc(ByVal flags As Integer, ByVal size As Integer) As IntPtr
        Dim memory As IntPtr = Marshal.AllocHGlobal(size)
        If (flags And &H40) <> 0 Then Marshal.Copy(New Byte(size - 1) {}, 0, memory, size)
        Return memory
    End Function

    Public Shared Sub LocalFree(ByVal memory As IntPtr)
        Marshal.FreeHGlobal(memory)
    End Sub

    Public Shared Sub SystemIdleTimerReset()
        Log("SystemIdleTimerReset: idle timer reset")
    End Sub

    ''' <summary>Writes a Windows CE shortcut: the target's length, "#", the target.</summary>
    Public Shared Function SHCreateShortcut(ByVal shortcut As IntPtr, ByVal target As IntPtr) As Integer
        Dim path As String = Text(target)
        File.WriteAllText(Text(shortcut), path.Length & "#" & path)
        Log("SHCreateShortcut: " & Text(shortcut) & " -> " & path)
        Return 1
    End Function

    Public Shared Function CheckPassword(ByVal password As IntPtr) As Integer
        Return If(Text(password) = If(Environment.GetEnvironmentVariable("COREDLL_PASSWORD"), ""), 1, 0)
    End Function

    Public Shared Function CryptAcquireContext(ByVal provider As IntPtr) As Integer
        Marshal.WriteIntPtr(provider, New IntPtr(NewHandle(Security.Cryptography.RandomNumberGenerator.Create())))
        Return 1
    End Function

    Public Shared Function CryptGenRandom(ByVal provider As IntPtr, ByVal length As Integer, ByVal buffer As IntPtr) As Integer
        Dim generator = TryCast(Lookup(provider.ToInt32()), Security.Cryptography.RandomNumberGenerator)
        If generator Is Nothing Then Return 0
        Dim bytes(length - 1) As Byte
        generator.GetBytes(bytes)
        Marshal.Copy(bytes, 0, buffer, length)
        Return 1
    End Function

    Public Shared Function CryptReleaseContext(ByVal provider As IntPtr) As Integer
        SyncLock OpenHandles
            Return If(OpenHandles.Remove(provider.ToInt32()), 1, 0)
        End SyncLock
    End Function
End Class
