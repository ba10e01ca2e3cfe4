Public Class Registry
    ''' <summary>
    ''' Hive handles as signed 32-bit values: -2147483647 is &amp;H80000001 and -2147483646 is
    ''' &amp;H80000002.
    ''' </summary>
    Public Const HKEY_CURRENT_USER As Integer = -2147483647
    Public Const HKEY_LOCAL_MACHINE As Integer = -2147483646

    Private Const NO_ERROR As Integer = 0

    Private Const ERROR_NONE As Integer = 0

    Private Const KEY_ALL_ACCESS As Integer = &H3F

    Private Const REG_OPTION_NON_VOLATILE As Integer = 0

    Public Const REG_DWORD As Integer = 4

    Public Const REG_SZ As Integer = 1

    Private Declare Function RegCloseKey Lib "Coredll" (ByVal hkey As Integer) As Integer

    ''' <summary>
    ''' Key handles are declared as Integer, so every handle travels as a 32-bit value.
    ''' </summary>
    Private Declare Function RegCreateKeyEx Lib "Coredll" Alias "RegCreateKeyExW" (ByVal hkey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As Integer, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByVal lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByVal lpdwDisposition As Integer) As Integer

    Private Declare Function RegDeleteKey Lib "Coredll" Alias "RegDeleteKeyW" (ByVal hkey As Integer, ByVal lpSubKey As String) As Integer

    Private Declare Function RegOpenKeyEx Lib "Coredll" Alias "RegOpenKeyExW" (ByVal hkey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

    Private Declare Function RegQueryValueExInt32 Lib "Coredll" Alias "RegQueryValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer

    Private Declare Function RegQueryValueEx Lib "Coredll" Alias "RegQueryValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer

    Private Declare Function RegQueryValueExString Lib "Coredll" Alias "RegQueryValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer

    Private Declare Function RegSetValueExInt32 Lib "Coredll" Alias "RegSetValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByRef cbData As Integer) As Integer

    Private Declare Function RegSetValueExString Lib "Coredll" Alias "RegSetValueExW" (ByVal hkey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpValue As String, ByVal cbData As Integer) As Integer
    ''' <summary>
    ''' Creates a new registry key.
    ''' </summary>
    ''' <param name="lSection">A long integer that specifies one of the registry "hive" constants which determines which section of the registry for the operation to be performed on.</param>
    ''' <param name="sNewKeyName">A string specifying the name of the new key.</param>
    Public Shared Sub CreateNewKey(ByVal lSection As Integer, ByVal sNewKeyName As String)
        Dim hNewKey As Integer
        Dim lRetVal As Integer
        ' lRetVal is still 0 here and goes by value, so a null disposition pointer is passed and
        ' whether the key already existed is not reported. The status code is not passed back to
        ' the caller.
        lRetVal = RegCreateKeyEx(lSection, sNewKeyName, 0, 0, REG_OPTION_NON_VOLATILE, 0, 0, hNewKey, lRetVal)
        RegCloseKey(hNewKey)
    End Sub

    ''' <summary>
    ''' Read a value in registry
    ''' </summary>
    ''' <param name="lSection">A long integer that specifies one of the registry "hive" constants which determines which section of the registry for the operation to be performed on. Can be a custom value such as 0x80000003 for HKEY_CURRENT_CONFIG.</param> 
    ''' <param name="sKeyName">A string value that specifies the full path to the key in the registry that you wish to read the value from.</param>
    ''' <param name="sValueName">A string value that specifies the name of the value you wish to read.</param>
    ''' <returns>A string containing the contents of the value read.</returns>
    ''' <example> Me.MenCountry = ReadValue(HKEY_LOCAL_MACHINE, "System\GDI\Country", "ctry")) </example>
    Public Shared Function ReadValue(ByVal lSection As Integer, ByVal sKeyName As String, ByVal sValueName As String) As String
        Dim hKey As Integer
        Dim lRetVal As Integer
        Dim sValue As String
        lRetVal = RegOpenKeyEx(lSection, sKeyName, 0, 0, hKey)
        lRetVal = QueryValueEx(hKey, sValueName, sValue)
        ' Nothing comes back when the value is neither REG_SZ nor REG_DWORD, because QueryValueEx
        ' then leaves sValue unassigned.
        ReadValue = sValue
        RegCloseKey(hKey)
    End Function
    ''' <summary>
    ''' Write in Registry
    ''' </summary>
    ''' <param name="lSection">A long integer that specifies one of the registry "hive" constants which determines which section of the registry for the operation to be performed on. Can be a custom value such as 0x80000003 for HKEY_CURRENT_CONFIG.</param>
    ''' <param name="sKeyName">A string value that specifies the full path to the key in the registry that wish to write the value to.</param>
    ''' <param name="sValueName">A string value that specifies the name of the value wish to write.</param>
    ''' <param name="vValueSetting">A string containing the setting data for the value.</param>
    Public Shared Sub WriteValue(ByVal lSection As Integer, ByVal sKeyName As String, ByVal sValueName As String, ByVal vValueSetting As String)
        Dim hKey As Integer
        Dim lRetVal As Integer
        ' The key is only opened, never created, so it must already exist; CreateNewKey can make
        ' it first.
        lRetVal = RegOpenKeyEx(lSection, sKeyName, 0, 0, hKey)
        ' Values are always written as REG_SZ here, even numeric text.
        lRetVal = SetValueEx(hKey, sValueName, REG_SZ, vValueSetting)
        RegCloseKey(hKey)
    End Sub

    Private Shared Function SetValueEx(ByVal hkey As Integer, ByVal sValueName As String, ByVal lType As Integer, ByVal vValue As String) As Integer
        Dim lValue As Integer
        Dim lRetVal As Integer
        Select Case lType
            Case REG_SZ
                Dim sValue As String
                ' The stored string needs its terminator, and the size is counted in UTF-16 bytes:
                ' "abc" becomes 4 characters, so 8 bytes.
                sValue = vValue & vbNullChar
                lRetVal = RegSetValueExString(hkey, sValueName, 0, lType, sValue, Len(sValue) * 2)
            Case REG_DWORD
                ' Text that is not a number makes CType throw, so nothing is written.
                lValue = CType(vValue, Integer)
                lRetVal = RegSetValueExInt32(hkey, sValueName, 0, lType, lValue, 4)
        End Select
        Return lRetVal
    End Function

    Private Shared Function QueryValueEx(ByVal lhKey As Integer, ByVal szValueName As String, ByRef vValue As String) As Integer
        Dim cch As Integer
        Dim lrc As Integer
        Dim lType As Integer
        Dim lValue As Integer
        ' Passing 0 as the data pointer asks only for the type and the size in bytes, which choose
        ' the branch and the buffer below.
        lrc = RegQueryValueEx(lhKey, szValueName, 0, lType, 0, cch)
        Select Case lType
            Case REG_SZ
                ' The buffer is counted in characters while cch is in bytes, so it has about twice
                ' the room needed plus 10. The text is returned up to its terminator.
                Dim sValue As String = New String(" "c, cch + 10)
                lrc = RegQueryValueExString(lhKey, szValueName, 0, lType, sValue, cch)
                If lrc = ERROR_NONE Then
                    vValue = Split(sValue, vbNullChar)(0)
                Else
                    vValue = ""
                End If
            Case REG_DWORD
                ' cch from the size query, 4 for a DWORD, is reused as the buffer size.
                lrc = RegQueryValueExInt32(lhKey, szValueName, 0, lType, lValue, cch)
                If lrc = ERROR_NONE Then
                    vValue = CType(lValue, String)
                Else
                    vValue = ""
                End If
            ' Other types give -1 and leave vValue as it was.
            Case Else
                lrc = -1
        End Select

        Return lrc
    End Function
End Class
