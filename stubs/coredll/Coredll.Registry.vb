''' <summary>
''' Stand-in for Windows CE's coredll.dll: the registry, kept in one XML file (COREDLL_REGISTRY, by
''' default .coredll-registry.xml in the home folder) so that it lasts between runs. A value is a
''' String (REG_SZ) or an Integer (REG_DWORD).
''' </summary>
Partial Public Class Coredll
    Private Const ERROR_FILE_NOT_FOUND As Integer = 2
    Private Const ERROR_INVALID_HANDLE As Integer = 6
    Private Const ERROR_INVALID_PARAMETER As Integer = 87
    Private Const ERROR_MORE_DATA As Integer = 234

    Private Shared Function RegistryPath() As String
        Return If(Environment.GetEnvironmentVariable("COREDLL_REGISTRY"), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".coredll-registry.xml"))
    End Function

    ''' <summary>Every key by its full name ("HKEY_LOCAL_MACHINE\Software\App"), with its values.</summary>
    Friend Shared Function LoadRegistry() As Dictionary(Of String, Dictionary(Of String, Object))
        Dim keys As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)
        CreateKey(keys, "HKEY_CURRENT_USER")
        CreateKey(keys, "HKEY_LOCAL_MACHINE")
        If File.Exists(RegistryPath()) Then
            For Each key As XElement In XElement.Load(RegistryPath()).<key>
                Dim values = CreateKey(keys, key.@name)
                For Each value As XElement In key.<value>
                    values(value.@name) = If(value.@type = "4", CObj(CInt(value.Value)), value.Value)
                Next
            Next
        End If
        Return keys
    End Function

    Friend Shared Sub SaveRegistry(ByVal keys As Dictionary(Of String, Dictionary(Of String, Object)))
        Dim document = <registry>
                           <%= From key In keys Select
                               <key name=<%= key.Key %>>
                                   <%= From value In key.Value Select
                                       <value name=<%= value.Key %> type=<%= If(TypeOf value.Value Is Integer, 4, 1) %>><%= value.Value %></value> %>
                               </key> %>
                       </registry>
        document.Save(RegistryPath())
    End Sub

    ''' <summary>Creates the key, and any missing parent keys, and gives its values.</summary>
    Friend Shared Function CreateKey(ByVal keys As Dictionary(Of String, Dictionary(Of String, Object)), ByVal name As String) As Dictionary(Of String, Object)
        Dim parts As String() = name.Split("\"c)
        For i As Integer = 1 To parts.Length
            Dim path As String = String.Join("\", parts, 0, i)
            If Not keys.ContainsKey(path) Then keys(path) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Next
        Return keys(name)
    End Function

    ''' <summary>The full name of a subkey of a hive or an open key; Nothing for an unknown handle.</summary>
    Private Shared Function KeyName(ByVal hkey As Integer, ByVal subkey As IntPtr) As String
        Dim parent As String = TryCast(Lookup(hkey), String)
        If hkey = &H80000001 Then parent = "HKEY_CURRENT_USER"
        If hkey = &H80000002 Then parent = "HKEY_LOCAL_MACHINE"
        If parent Is Nothing Then Return Nothing
        Return (parent & "\" & Text(subkey)).TrimEnd("\"c).Replace("\\", "\")
    End Function

    ''' <summary>The values of the key open under hkey; Nothing for an unknown handle or key.</summary>
    Private Shared Function OpenValues(ByVal keys As Dictionary(Of String, Dictionary(Of String, Object)), ByVal hkey As Integer) As Dictionary(Of String, Object)
        Dim key As String = TryCast(Lookup(hkey), String)
        If key Is Nothing OrElse Not keys.ContainsKey(key) Then Return Nothing
        Return keys(key)
    End Function

    Public Shared Function RegCreateKeyExW(ByVal hkey As Integer, ByVal subkey As IntPtr, ByVal result As IntPtr) As Integer
        Dim name As String = KeyName(hkey, subkey)
        If name Is Nothing Then Return ERROR_INVALID_HANDLE
        Dim keys = LoadRegistry()
        CreateKey(keys, name)
        SaveRegistry(keys)
        Marshal.WriteInt32(result, NewHandle(name))
        Return 0
    End Function

    Public Shared Function RegOpenKeyExW(ByVal hkey As Integer, ByVal subkey As IntPtr, ByVal result As IntPtr) As Integer
        Dim name As String = KeyName(hkey, subkey)
        If name Is Nothing Then Return ERROR_INVALID_HANDLE
        If Not LoadRegistry().ContainsKey(name) Then Return ERROR_FILE_NOT_FOUND
        Marshal.WriteInt32(result, NewHandle(name))
        Return 0
    End Function

    Public Shared Function RegCloseKey(ByVal hkey As Integer) As Integer
        SyncLock OpenHandles
            Return If(TypeOf Lookup(hkey) Is String AndAlso OpenHandles.Remove(hkey), 0, ERROR_INVALID_HANDLE)
        End SyncLock
    End Function

    ''' <summary>data points at UTF-8 text for REG_SZ (1) and at an Integer for REG_DWORD (4).</summary>
    Public Shared Function RegSetValueExW(ByVal hkey As Integer, ByVal name As IntPtr, ByVal type As Integer, ByVal data As IntPtr) As Integer
        Dim keys = LoadRegistry()
        Dim values = OpenValues(keys, hkey)
        If values Is Nothing Then Return ERROR_INVALID_HANDLE
        Select Case type
            Case 1 : values(Text(name)) = Text(data)
            Case 4 : values(Text(name)) = Marshal.ReadInt32(data)
            Case Else : Return ERROR_INVALID_PARAMETER
        End Select
        SaveRegistry(keys)
        Return 0
    End Function

    ''' <summary>
    ''' With data 0 only the type and the size come back, the size counted as Windows does (REG_SZ
    ''' in UTF-16 bytes with the terminator). REG_SZ data is copied as UTF-8 into the caller's buffer.
    ''' </summary>
    Public Shared Function RegQueryValueExW(ByVal hkey As Integer, ByVal name As IntPtr, ByVal type As IntPtr, ByVal data As IntPtr, ByVal size As IntPtr) As Integer
        Dim values = OpenValues(LoadRegistry(), hkey)
        Dim value As Object = Nothing
        If values Is Nothing Then Return ERROR_INVALID_HANDLE
        If Not values.TryGetValue(Text(name), value) Then Return ERROR_FILE_NOT_FOUND
        Dim isNumber As Boolean = TypeOf value Is Integer
        Dim needed As Integer = If(isNumber, 4, (Len(value) + 1) * 2)
        If type <> IntPtr.Zero Then Marshal.WriteInt32(type, If(isNumber, 4, 1))
        If data <> IntPtr.Zero Then
            If Marshal.ReadInt32(size) < needed Then
                Marshal.WriteInt32(size, needed)
                Return ERROR_MORE_DATA
            End If
            Dim bytes As Byte() = If(isNumber, BitConverter.GetBytes(CInt(value)), Encoding.UTF8.GetBytes(value & vbNullChar))
            Marshal.Copy(bytes, 0, data, Math.Min(bytes.Length, Marshal.ReadInt32(size)))
        End If
        Marshal.WriteInt32(size, needed)
        Return 0
    End Function
End Class
