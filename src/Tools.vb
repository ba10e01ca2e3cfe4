Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection

''' <summary>
''' Static helpers for Compact Framework applications, most of them wrapping native coredll calls.
''' </summary>
Public Class Tools

    Public Shared Function GetResource(ByVal wName As String) As Stream
        Dim CallAss As Assembly
        ' The calling assembly is used so resource names resolve in the application that calls
        ' this, not in this library. An unknown name gives Nothing.
        CallAss = Assembly.GetCallingAssembly()
        Return (CallAss.GetManifestResourceStream(wName))
    End Function

    Public Shared Function GetApplicationPath() As String
        ' Directory of the caller's CodeBase, not of this library. CodeBase is a URI, so its local
        ' path is taken.
        Return (System.IO.Path.GetDirectoryName(New Uri(Assembly.GetCallingAssembly().GetName().CodeBase).LocalPath))
    End Function

    Public Shared Function DateToString(ByVal wDate As Date) As String
        ' Eight digits with the year first, so sorting the strings sorts the dates. StringToDate
        ' reads this layout back.
        Return (Format(wDate, "yyyyMMdd"))
    End Function

    Public Shared Function StringToDate(ByVal wString As String) As Date
        Dim SysString As String
        ' Expects at least eight characters in yyyyMMdd order and rebuilds them as day/month/year,
        ' which is parsed with that exact layout whatever the current culture.
        SysString = Mid(wString, 7, 2) & "/" & Mid(wString, 5, 2) & "/" & Left(wString, 4)
        Return (Date.ParseExact(SysString, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
    End Function

    Public Shared Function GetDeviceID() As String


        Const IOCTL_HAL_GET_DEVICEID As Int32 = &H1010054
        Const ERROR_INVALID_FUNCTION As Int32 = &H32
        Const ERROR_INSUFFICIENT_BUFFER As Int32 = &H7A
        ' Allocate a buffer to receive output from the KernelIoControl function. It is safe to initialize
        ' the first four bytes of the buffer with the size of the buffer and then use that same buffer
        ' when calling the function.
        Dim pdi As Byte() = New Byte(19) {}
        Dim bytesReturned As Integer
        Dim fSuccess As Boolean = False
        ' Starts at 20 bytes, the size of the five Int32 header fields at offsets 0 to 16.
        Dim dwOutBytes As Int32 = pdi.Length
        Dim dwIndex As Int32

        BitConverter.GetBytes(dwOutBytes).CopyTo(pdi, 0)
        bytesReturned = 0

        ' Loop until able to successfully get data or an exception is thrown.
        While Not (fSuccess)

            'Call KernelIoControl to return the length of the data stored in the registry that stores the
            'device ID. If successful, the length will be returned in the bytesReturned variable.
            If (KernelIoControl(IOCTL_HAL_GET_DEVICEID, IntPtr.Zero, 0, pdi, dwOutBytes, bytesReturned)) Then
                fSuccess = True
            Else

                'An exception may have been thrown. If the length returned is greater than the size 
                'of the buffer, resize the buffer and call KernelIoControl again in order to 
                'retrieve the device ID. Otherwise, throw an exception.
                Dim errorCode As Integer = Marshal.GetLastWin32Error()

                Select Case errorCode
                    Case ERROR_INVALID_FUNCTION
                        Throw New NotSupportedException("IOCTL_HAL_GET_DEVICEID is not supported on this device", New Win32Exception(errorCode))

                    Case ERROR_INSUFFICIENT_BUFFER
                        ' If the length is greater than the size of the buffer allocated, resize the buffer 
                        ' and continue.
                        ' It is safe to cast this as an integer since the value won't be a number greater than 2^32.
                        ' The  maximum value the value can return is (8 + (4*255)).
                        dwOutBytes = BitConverter.ToInt32(pdi, 0)
                        ' The size read from offset 0 becomes the new length, and New Byte(n)
                        ' gives n + 1 bytes. The size is written back at offset 0 before the loop
                        ' retries.
                        pdi = New Byte(dwOutBytes) {}
                        BitConverter.GetBytes(dwOutBytes).CopyTo(pdi, 0)
                    Case Else
                        Throw New Win32Exception(errorCode, "Unexpected error")
                End Select
            End If

        End While

        ' The data is in a non-ASCII format. Pass this data into a StringBuilder object so that 
        ' an ASCII-formatted version of the data can be constructed and returned to the caller. 
        Dim dwPresetIdOffset As Int32 = BitConverter.ToInt32(pdi, 4)
        ' Offsets 4 and 8 give the position and length of the preset ID, and offsets 12 and 16
        ' those of the customer ID. All are counted in bytes from the start of pdi.
        Dim dwPresetId As Int32 = BitConverter.ToInt32(pdi, 8)
        Dim dwCustomIdOffset As Int32 = BitConverter.ToInt32(pdi, 12)
        Dim dwCustomId As Int32 = BitConverter.ToInt32(pdi, 16)

        Dim value As New System.Text.StringBuilder

        ' Append the preset ID to the string of data.
        For dwIndex = dwPresetIdOffset To dwPresetIdOffset + dwPresetId - 1
            ' Each byte becomes two uppercase hex digits, so a 4-byte ID adds 8 characters.
            value.Append(String.Format("{0:X2}", pdi(dwIndex)))
        Next

        ' Append the customer ID to the string of data.
        For dwIndex = dwCustomIdOffset To dwCustomIdOffset + dwCustomId - 1
            value.Append(String.Format("{0:X2}", pdi(dwIndex)))
        Next
        ' Keeps the first 20 and last 12 hex digits joined by a dash. With 32 digits in total the
        ' result is 33 characters; with fewer than 32 the two parts share digits.
        Return (Microsoft.VisualBasic.Left(value.ToString(), 20) & "-" & Microsoft.VisualBasic.Right(value.ToString(), 12))
    End Function

    Public Shared Sub ShellExecute(ByVal wDocument As String)
        Dim MyL As Integer
        ' Byte count for the UTF-16 text plus a two-byte terminator: "a.txt" needs 12 bytes.
        MyL = wDocument.Length * 2 + 2
        Dim MyP As IntPtr
        ' Flag 64 zero-fills the block, so the last two bytes stay zero and end the string copied
        ' in below.
        MyP = LocalAlloc(64, MyL)
        ' Copies only the text bytes, 10 for "a.txt", leaving the zeroed terminator in place.
        Marshal.Copy(System.Text.Encoding.Unicode.GetBytes(wDocument), 0, MyP, MyL - 2)
        Dim myFile As SHELLEXECUTEEX
        myFile = New SHELLEXECUTEEX
        ' 60 is 15 four-byte fields, the structure size with 32-bit pointers.
        myFile.cbSize = 60
        myFile.dwHotKey = 0
        myFile.fMask = 0
        myFile.hIcon = IntPtr.Zero
        myFile.hInstApp = IntPtr.Zero
        myFile.hProcess = IntPtr.Zero
        myFile.lpClass = IntPtr.Zero
        myFile.lpDirectory = IntPtr.Zero
        myFile.lpIDList = IntPtr.Zero
        myFile.lpParameters = IntPtr.Zero
        myFile.lpVerb = IntPtr.Zero
        myFile.nShow = 0
        myFile.lpFile = MyP
        ShellExecuteAPI(myFile)
        ' The path buffer is freed after the shell call returns.
        LocalFree(MyP)
    End Sub

    Public Shared Function NewGUID() As Guid
        ' Setup returning value
        Dim MyID As Guid = New Guid()
        ' Prepare the crypo handle
        Dim handle As IntPtr = IntPtr.Zero
        Try
            ' Using 16 bytes to cover 128 bits in GUID
            Dim buf As [Byte]() = New [Byte](ConstValues.ByteArraySize - 1) {}
            ' Aquires a new context for the cryptography. 
            ' Because using CRYPT_VERIFYCONTEXT flag, the key container is not accessed
            If Not WinApi.CryptAcquireContext(handle, Nothing, Nothing, WinApi.PROV_RSA_FULL, _
                                                    WinApi.CRYPT_VERIFYCONTEXT) Then
                Throw New SystemException("Failed  to acquire cryptography  handle.")
            End If
            ' Get cryptography random  bytes
            If Not WinApi.CryptGenRandom(handle, buf.Length, buf) Then
                Throw New SystemException("Failed  to generate  cryptography random  bytes.")
            End If
            ' Set the variant
            buf(ConstValues.VariantByte) = CByte(buf(ConstValues.VariantByte) And ConstValues.VariantByteMask Or CInt(GuidVariant.Standard << ConstValues.VariantByteShift))
            ' Set the version
            buf(ConstValues.VersionByte) = CByte(buf(ConstValues.VersionByte) And ConstValues.VersionByteMask Or CInt(GuidVersion.Random << ConstValues.VersionByteShift))
            ' Create the GUID
            MyID = New Guid(buf)
        Finally
            ' Runs also when random generation fails. The context is released only if one was
            ' acquired.
            If Not handle.Equals(IntPtr.Zero) Then
                WinApi.CryptReleaseContext(handle, 0)
            End If
        End Try

        ' Reached only after both native calls succeed, so the empty Guid set at the start is
        ' never returned.
        Return (MyID)
    End Function

    Public Shared Function GetSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As String = "") As String
        Dim RegSection As String
        Dim RegString As String

        ' Settings live under \Software\AppName\Section in the local machine hive. SaveSetting
        ' builds the same path.
        RegSection = String.Format("\Software\{0}\{1}", AppName, Section)

        RegString = Registry.ReadValue(Registry.HKEY_LOCAL_MACHINE, RegSection, Key)
        ' A stored empty string is treated like a missing value and replaced by DefaultValue.
        If RegString = "" Then Return DefaultValue
        Return (RegString)


    End Function

    Public Shared Sub SaveSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Setting As String)
        Dim RegSection As String

        RegSection = String.Format("\Software\{0}\{1}", AppName, Section)

        ' The key path is created first so the value write has a key to go into.
        Registry.CreateNewKey(Registry.HKEY_LOCAL_MACHINE, RegSection)
        Registry.WriteValue(Registry.HKEY_LOCAL_MACHINE, RegSection, Key, Setting)

    End Sub

    Public Shared Sub SystemIdleTimerReset()
        SystemIdleTimerReset_API()
    End Sub

    Public Shared Function CreateShortcut(ByVal Shortcut As String, ByVal Target As String) As Boolean
        Return (SHCreateShortcut(Shortcut, Target))
    End Function

    Public Shared Function CheckPassword(ByVal Password As String) As Boolean
        Return (CheckPassword_API(Password))
    End Function

    Public Shared Function SetTextBoxNumeric(ByVal wTextBox As TextBox) As Boolean
        ' Capture is taken only to read the text box's native handle. ES_NUMBER is then added to
        ' its existing style bits, and the result is always True.
        wTextBox.Capture = True
        Dim CapWin As IntPtr
        CapWin = GetCapture()

        wTextBox.Capture = False

        Dim WindowStyle As Integer

        WindowStyle = GetWindowLong(CapWin, GWL_STYLE)
        WindowStyle = WindowStyle Or ES_NUMBER
        SetWindowLong(CapWin, GWL_STYLE, WindowStyle)
        Return (True)
    End Function

    Public Shared Function GetHandle(ByVal wForm As Form) As IntPtr
        If wForm Is Nothing Then
            Throw New ArgumentException
        End If
        Dim wasCapture As Boolean
        Dim CapWin As IntPtr = IntPtr.Zero
        wasCapture = wForm.Capture
        If Not wasCapture Then
            wForm.Capture = True
        End If

        ' If capture could not be taken, the zero handle is returned. The former capture state is
        ' restored in both cases.
        If wForm.Capture Then
            CapWin = GetCapture()
        End If
        wForm.Capture = wasCapture
        Return CapWin
    End Function

    Public Shared Function GetHandle(ByVal wControl As Control) As IntPtr
        If wControl Is Nothing Then
            Throw New ArgumentException
        End If
        Dim wasCapture As Boolean
        Dim CapWin As IntPtr = IntPtr.Zero
        wasCapture = wControl.Capture
        If Not wasCapture Then
            wControl.Capture = True
        End If

        If wControl.Capture Then
            CapWin = GetCapture()
        End If
        wControl.Capture = wasCapture
        Return CapWin
    End Function

    Public Shared Sub SetFlottingWindow(ByVal wForm As Form, ByVal wLocation As Point, ByVal wSize As Size)
        If wForm Is Nothing Then
            Throw New ArgumentException
        Else
            wForm.FormBorderStyle = FormBorderStyle.None
            wForm.ControlBox = False

            Dim PopupStyle As Integer
            Dim Winstyle As Integer
            Dim CapWin As IntPtr = GetHandle(wForm)
            Winstyle = WS_SYSMENU Or WS_MINIMIZEBOX Or WS_MAXIMIZEBOX

            PopupStyle = WS_POPUP Or WS_CAPTION
            ' The two masks share no bits, so NewStyle is &H80C00000. It replaces the whole style
            ' rather than adding to it.
            Dim NewStyle As Integer = PopupStyle And Not (Winstyle)
            SetWindowLong(CapWin, GWL_STYLE, NewStyle)
            wForm.Size = wSize
            wForm.Location = wLocation
        End If
    End Sub

    Private Class WinApi


        Public Const PROV_RSA_FULL As Integer = 1
        Public Const CRYPT_VERIFYCONTEXT As Integer = &HF0000000

        ' Acquire the key container
        <DllImport("coredll.dll")> _
        Public Shared Function CryptAcquireContext(ByRef phProv As IntPtr, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Boolean
        End Function

        ' Release the context
        <DllImport("coredll.dll")> _
        Public Shared Function CryptReleaseContext(ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
        End Function

        ' Gen random bytes
        <DllImport("coredll.dll")> _
        Public Shared Function CryptGenRandom(ByVal hProv As IntPtr, ByVal dwLen As Integer, ByVal pbBuffer As [Byte]()) As Boolean
        End Function
    End Class

    ''' <summary>
    ''' Byte positions and masks NewGUID uses to stamp variant and version into the 16 random bytes.
    ''' </summary>
    Private Class ConstValues

        Public Const ByteArraySize As Integer = 16
        Public Const VariantByte As Integer = 8
        ''' <summary>
        ''' And binds tighter than Or, so the low six bits of byte 8 are kept and the top two become
        ''' binary 10: &amp;HFF becomes &amp;HBF.
        ''' </summary>
        Public Const VariantByteMask As Integer = &H3F
        Public Const VariantByteShift As Integer = 6
        Public Const VersionByte As Integer = 7
        ''' <summary>
        ''' Byte 7 is the high byte of the third GUID field as Guid(Byte()) reads it. Its low four
        ''' bits are kept and the top four become 4: &amp;HFF becomes &amp;H4F.
        ''' </summary>
        Public Const VersionByteMask As Integer = &HF
        Public Const VersionByteShift As Integer = 4
    End Class 'end of const values class

    Private Enum GuidVariant
        ReservedNCS = &H0
        Standard = &H2
        ReservedMicrosoft = &H6
        ReservedFuture = &H7
    End Enum

    Private Enum GuidVersion
        TimeBased = &H1
        Reserved = &H2
        NameBased = &H3
        Random = &H4
    End Enum
End Class
