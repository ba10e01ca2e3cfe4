''' <summary>
''' Shared Windows CE interop for the assembly: window style constants, a native structure and
''' coredll declarations. ListviewTools uses GetCapture, SendMessage, GetWindowLong, SetWindowLong
''' and GWL_STYLE from here.
''' </summary>
Module MainModule
    ''' <summary>
    ''' This is the index that GetWindowLong and SetWindowLong use to reach the window style.
    ''' </summary>
    Friend Const GWL_STYLE As Integer = -16
    Friend Const ES_NUMBER As Integer = &H2000
    Friend Const WS_SYSMENU As Integer = &H80000
    Friend Const WS_MINIMIZEBOX As Integer = &H10000
    Friend Const WS_MAXIMIZEBOX As Integer = &H20000
    Friend Const WS_CAPTION As Integer = &HC00000
    ''' <summary>
    ''' This literal sets only the high bit, so as an Integer it is negative.
    ''' </summary>
    Friend Const WS_POPUP As Integer = &H80000000

    ''' <summary>
    ''' Field order follows the native layout. The text fields are pointers, so text must sit in
    ''' native memory, for example from LocalAlloc, and be freed with LocalFree after the call.
    ''' </summary>
    Friend Structure SHELLEXECUTEEX
        Public cbSize As Integer
        Public fMask As Integer
        Public hwnd As IntPtr
        Public lpVerb As IntPtr
        Public lpFile As IntPtr
        Public lpParameters As IntPtr
        Public lpDirectory As IntPtr
        Public nShow As Integer
        Public hInstApp As IntPtr
        Public lpIDList As IntPtr
        Public lpClass As IntPtr
        Public hkeyClass As IntPtr
        Public dwHotKey As Integer
        Public hIcon As IntPtr
        Public hProcess As IntPtr
    End Structure

    Friend Declare Function KernelIoControl Lib "CoreDll.dll" (ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, ByVal nInBufSize As Integer, ByVal lpOutBuf() As Byte, ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Boolean
    Friend Declare Function ShellExecuteAPI Lib "coredll.dll" Alias "ShellExecuteEx" (ByRef ex As SHELLEXECUTEEX) As Integer
    Friend Declare Function LocalAlloc Lib "coredll.dll" (ByVal flags As Integer, ByVal size As Integer) As IntPtr
    Friend Declare Sub LocalFree Lib "coredll.dll" (ByVal ptr As IntPtr)
    ''' <summary>
    ''' wParam and lParam are declared as Integer, so only values that fit in 32 bits can be passed.
    ''' </summary>
    Friend Declare Function SendMessage Lib "Coredll" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Friend Declare Function GetFocus Lib "Coredll" () As IntPtr
    Friend Declare Function GetCapture Lib "Coredll" () As IntPtr
    Friend Declare Function GetWindowLong Lib "coredll" Alias "GetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' The previous style value is returned, which allows a caller to restore it later.
    ''' </summary>
    Friend Declare Function SetWindowLong Lib "coredll" Alias "SetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Friend Declare Sub SystemIdleTimerReset_API Lib "coredll" Alias "SystemIdleTimerReset" ()
    Friend Declare Function SHCreateShortcut Lib "Coredll" (ByVal szShortcut As String, ByVal szTarget As String) As Boolean
    Friend Declare Function CheckPassword_API Lib "Coredll" Alias "CheckPassword" (ByVal wPassword As String) As Boolean
End Module
