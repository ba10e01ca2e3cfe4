''' <summary>
''' Lists the windows that share the given form's level in the z-order, as seen on Windows CE
''' through coredll.dll. GetWindows gets the form's native handle by briefly taking mouse capture
''' and reading it back with GetCapture. It then walks that level from the first window to the last,
''' wrapping each handle in a Window. A Window stores only its handle, so Text and Visible are
''' queried from the system on every read and reflect the window's state at that moment.
''' </summary>
Public Class SystemTask

#Region "API"

    Private Declare Function GetActiveWindow Lib "coredll.dll" () As IntPtr
    Private Declare Function GetWindow Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal uCmd As Integer) As IntPtr
    Private Declare Function GetWindowTextLength Lib "coredll.dll" (ByVal hWnd As IntPtr) As Integer
    Private Declare Function GetWindowText Lib "coredll.dll" (ByVal hwnd As IntPtr, ByVal TabName() As Byte, ByVal nMaxCount As Integer) As Integer
    Private Declare Function GetCapture Lib "coredll.dll" () As IntPtr
    Private Declare Sub SetActiveWindow Lib "coredll.dll" (ByVal hWnd As IntPtr)
    Private Declare Sub SetForegroundWindow Lib "coredll.dll" (ByVal hwnd As IntPtr)
    Private Declare Function GetWindowLong Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal nIndex As Short) As Integer
    Private Declare Function IsWindowVisible Lib "coredll.dll" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Sub DestroyWindow Lib "coredll.dll" (ByVal hWnd As IntPtr)

#End Region


    Private Const GW_HWNDFIRST As Integer = 0
    Private Const GW_HWNDLAST As Integer = 1
    Private Const GW_HWNDNEXT As Integer = 2
    Private Const GW_HWNDPREV As Integer = 3
    Private Const GW_CHILD As Integer = 5
    Private Const GWL_STYLE As Integer = (-16)
    Private Const GWL_EXSTYLE As Integer = (-20)
    Private Const WS_VISIBLE As Long = 268435456
    Private Const WS_CHILD As Long = 1073741824
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_ABOVESTARTUP As Integer = &H20000000

    'TopLevel AppWindows Simulator


    Public Shared Function GetWindows(ByVal wForm As Form) As Collection
        If wForm Is Nothing Then
            Throw New ArgumentException
        End If
        Dim CapW As IntPtr
        Dim SiblingWin As IntPtr
        Dim WinInter As Window
        Dim AllWin As Collection

        AllWin = New Collection
        Dim wasCapture As Boolean
        ' If the form already holds capture it keeps it; otherwise capture is taken just long
        ' enough to read the handle and then released, so the form's capture state only changes
        ' during this call.
        wasCapture = wForm.Capture
        If wasCapture = False Then
            wForm.Capture = True
            CapW = GetCapture()
            wForm.Capture = False
        Else
            CapW = GetCapture()
        End If
        ' Starts from the first window at the same level as the form, so the result includes the
        ' form itself and windows above it in the z-order.
        SiblingWin = GetWindow(CapW, GW_HWNDFIRST)
        ' GetWindow returns zero after the last window, which ends the walk.
        Do Until SiblingWin.Equals(IntPtr.Zero)
            WinInter = New Window(SiblingWin)
            AllWin.Add(WinInter)
            SiblingWin = GetWindow(SiblingWin, GW_HWNDNEXT)
        Loop

        Return AllWin
    End Function

    Public Class Window

        Public ReadOnly Property Handle() As IntPtr
            Get
                Return _Handle
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return GetText()
            End Get
        End Property

        Public ReadOnly Property Visible() As Boolean
            Get
                Return IsWindowVisible(_Handle)
            End Get
        End Property


        Private Function GetText() As String
            Dim TabName() As Byte
            Dim ti As Integer
            ' Fixed 1025-byte buffer that receives the UTF-16 title text.
            ReDim TabName(1024)
            ti = GetWindowTextLength(_Handle)
            ' A length of zero, from an untitled window or a failed call, yields an empty string.
            If (ti > 0) Then
                ' For a 5-character title this requests up to 7 characters and decodes the 10
                ' bytes of the title, without the terminator.
                GetWindowText(_Handle, TabName, ti + 2)
                Return System.Text.Encoding.Unicode.GetString(TabName, 0, ti * 2)
            End If
            Return ""
        End Function


        Public Sub New(ByVal wHandle As IntPtr)
            ' A zero handle is refused here, so the properties never query handle zero.
            If wHandle.Equals(IntPtr.Zero) Then
                Throw New ArgumentException
            Else
                _Handle = wHandle
            End If
        End Sub

        Private _Handle As IntPtr = IntPtr.Zero
    End Class
End Class
