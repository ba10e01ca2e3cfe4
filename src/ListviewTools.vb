''' <summary>
''' Shared helpers that change a ListView's native control through window messages and style bits.
''' Each gets the native handle by turning on Capture, reading it back with GetCapture, then
''' releasing capture. That handle goes to SendMessage or to GetWindowLong and SetWindowLong,
''' declared in MainModule. Each helper returns True without checking any native result.
''' </summary>
Public Class ListviewTools
    Private Const LVM_GETEXTENDEDLISTVIEWSTYLE As Integer = &H1037
    Private Const LVM_SETEXTENDEDLISTVIEWSTYLE As Integer = &H1036 '/* optional wParam == mask */
    Private Const LVM_SETCOLUMNWIDTH As Integer = &H101E

    Private Const LVS_EX_HEADERDRAGDROP As Integer = &H10
    Private Const LVS_EX_FULLROWSELECT As Integer = &H20 '    /* applies to report mode only */
    Private Const LVS_EX_GRIDLINES As Integer = &H1
    Private Const LVS_SINGLESEL = &H4

    Public Shared Function Autosize(ByVal wLV As ListView) As Boolean
        wLV.Capture = True
        Dim CapturedLV As IntPtr = GetCapture()
        wLV.Capture = False

        For i As Integer = 0 To wLV.Columns.Count - 1
            ' A width of -2 asks the control to fit the column to both its contents and its header
            ' text.
            SendMessage(CapturedLV, LVM_SETCOLUMNWIDTH, i, -2)
        Next
        Return True
    End Function

    Public Shared Function SetGridLines(ByVal wLV As ListView) As Boolean
        wLV.Capture = True
        Dim CapturedLV As IntPtr = GetCapture()
        wLV.Capture = False
        ' The current extended styles are read first because a wParam mask of 0 makes the set call
        ' replace all of them.
        Dim dwFlagStyle As Integer = SendMessage(CapturedLV, LVM_GETEXTENDEDLISTVIEWSTYLE, 0, 0)
        dwFlagStyle = dwFlagStyle Or LVS_EX_GRIDLINES
        SendMessage(CapturedLV, LVM_SETEXTENDEDLISTVIEWSTYLE, 0, dwFlagStyle)
        Return True
    End Function

    Public Shared Function SetMultiSelect(ByVal wLV As ListView) As Boolean
        wLV.Capture = True
        Dim CapturedLV As IntPtr = GetCapture()
        wLV.Capture = False
        Dim iOldFlag As Integer = GetWindowLong(CapturedLV, GWL_STYLE)
        ' Clearing only this bit permits multiple selection and keeps every other style bit as it
        ' was.
        iOldFlag = iOldFlag And (Not LVS_SINGLESEL)
        SetWindowLong(CapturedLV, GWL_STYLE, iOldFlag)
        Return True
    End Function

End Class
