''' <summary>
''' Stand-in for Windows CE's coredll.dll: the window calls, done on the program's own Windows Forms
''' controls (under Mono a control's native handle is its Handle). The top-level windows are the
''' open forms.
''' </summary>
Partial Public Class Coredll
    Private Const GWL_STYLE As Integer = -16
    Private Const LVS_SINGLESEL As Integer = 4
    Private Const ES_NUMBER As Integer = &H2000
    ''' <summary>Each window's style bits, by handle, as SetWindowLongW last gave them.</summary>
    Private Shared ReadOnly Styles As New Dictionary(Of IntPtr, Integer)

    Private Shared Function Captured(ByVal controls As IEnumerable) As Control
        For Each candidate As Control In controls
            If candidate.Capture Then Return candidate
            Dim child As Control = Captured(candidate.Controls)
            If child IsNot Nothing Then Return child
        Next
        Return Nothing
    End Function

    Public Shared Function GetCapture() As IntPtr
        Dim window As Control = Captured(Application.OpenForms)
        Return If(window Is Nothing, IntPtr.Zero, window.Handle)
    End Function

    ''' <summary>GW_HWNDFIRST (0): the first open form; GW_HWNDNEXT (2): the one after hwnd.</summary>
    Public Shared Function GetWindow(ByVal hwnd As IntPtr, ByVal command As Integer) As IntPtr
        Dim windows As List(Of IntPtr) = Application.OpenForms.Cast(Of Form)().Select(Function(form) form.Handle).ToList()
        Dim index As Integer = -1
        If command = 0 Then index = 0
        If command = 2 AndAlso windows.Contains(hwnd) Then index = windows.IndexOf(hwnd) + 1
        Return If(index >= 0 AndAlso index < windows.Count, windows(index), IntPtr.Zero)
    End Function

    Public Shared Function GetWindowTextLength(ByVal hwnd As IntPtr) As Integer
        Return Control.FromHandle(hwnd).Text.Length
    End Function

    ''' <summary>Copies at most count - 1 characters of the text, as UTF-16, and the terminator.</summary>
    Public Shared Function GetWindowText(ByVal hwnd As IntPtr, ByVal buffer As IntPtr, ByVal count As Integer) As Integer
        If count <= 0 Then Return 0
        Dim title As String = Control.FromHandle(hwnd).Text
        title = title.Substring(0, Math.Min(title.Length, count - 1))
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(title & vbNullChar)
        Marshal.Copy(bytes, 0, buffer, bytes.Length)
        Return title.Length
    End Function

    Public Shared Function IsWindowVisible(ByVal hwnd As IntPtr) As Integer
        Return If(Control.FromHandle(hwnd).Visible, 1, 0)
    End Function

    ''' <summary>LVS_SINGLESEL on a ListView is its MultiSelect = False; the other bits are kept.</summary>
    Public Shared Function GetWindowLongW(ByVal hwnd As IntPtr, ByVal index As Integer) As Integer
        Dim style As Integer
        If index <> GWL_STYLE Then Return 0
        Styles.TryGetValue(hwnd, style)
        Dim list As ListView = TryCast(Control.FromHandle(hwnd), ListView)
        If list IsNot Nothing Then style = If(list.MultiSelect, style And Not LVS_SINGLESEL, style Or LVS_SINGLESEL)
        Return style
    End Function

    ''' <summary>Keeps the style and applies LVS_SINGLESEL to a ListView and ES_NUMBER to a TextBox.</summary>
    Public Shared Function SetWindowLongW(ByVal hwnd As IntPtr, ByVal index As Integer, ByVal style As Integer) As Integer
        If index <> GWL_STYLE Then Return 0
        Dim previous As Integer = GetWindowLongW(hwnd, index)
        Dim window As Control = Control.FromHandle(hwnd)
        Styles(hwnd) = style
        If TypeOf window Is ListView Then DirectCast(window, ListView).MultiSelect = (style And LVS_SINGLESEL) = 0
        If TypeOf window Is TextBox Then
            RemoveHandler window.KeyPress, AddressOf NumberKeyPress
            If (style And ES_NUMBER) <> 0 Then AddHandler window.KeyPress, AddressOf NumberKeyPress
        End If
        Return previous
    End Function

    ''' <summary>An ES_NUMBER edit control refuses typed characters that are not digits.</summary>
    Private Shared Sub NumberKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        e.Handled = Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar)
    End Sub

    ''' <summary>
    ''' List view messages: LVM_SETCOLUMNWIDTH (&amp;H101E, -2 sizes the column to fit), and
    ''' LVM_SETEXTENDEDLISTVIEWSTYLE (&amp;H1036, wParam an optional mask) and
    ''' LVM_GETEXTENDEDLISTVIEWSTYLE (&amp;H1037) for LVS_EX_GRIDLINES (1), LVS_EX_HEADERDRAGDROP (&amp;H10)
    ''' and LVS_EX_FULLROWSELECT (&amp;H20).
    ''' </summary>
    Public Shared Function SendMessageW(ByVal hwnd As IntPtr, ByVal message As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim list As ListView = TryCast(Control.FromHandle(hwnd), ListView)
        If list Is Nothing Then Return 0
        Dim extended As Integer = If(list.GridLines, 1, 0) Or If(list.AllowColumnReorder, &H10, 0) Or If(list.FullRowSelect, &H20, 0)
        Select Case message
            Case &H101E
                list.Columns(wParam).Width = lParam
                Return 1
            Case &H1036
                Dim mask As Integer = If(wParam = 0, -1, wParam)
                Dim style As Integer = (extended And Not mask) Or (lParam And mask)
                list.GridLines = (style And 1) <> 0
                list.AllowColumnReorder = (style And &H10) <> 0
                list.FullRowSelect = (style And &H20) <> 0
                Return extended
            Case &H1037
                Return extended
        End Select
        Return 0
    End Function
End Class
