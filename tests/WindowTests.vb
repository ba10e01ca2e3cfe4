''' <summary>
''' Tests the window helpers against a live form: each test adds its control to the shared Main form
''' through Shown, which shows the form and pumps messages so handles exist before the helpers run.
''' xUnit builds a new instance for each test and calls Dispose afterwards, so every test gets a
''' fresh Main.
''' </summary>
Public Class WindowTests
    Implements IDisposable

    ''' <summary>
    ''' Reads the native style bits, so a test can compare them with a raw value.
    ''' </summary>
    Private Declare Function GetWindowLong Lib "libcoredll.so" Alias "GetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer

    Private ReadOnly Main As New Form With {.Text = "Main"}

    ''' <summary>A TextBox whose KeyPress handling the test can drive.</summary>
    Private Class TypedBox
        Inherits TextBox
        ''' <summary>
        ''' Calls the protected OnKeyPress directly, so handlers that SetTextBoxNumeric attached do
        ''' run; a key counts as taken when no handler set Handled.
        ''' </summary>
        Public Function Takes(ByVal typed As Char) As Boolean
            Dim e As New KeyPressEventArgs(typed)
            OnKeyPress(e)
            Return Not e.Handled
        End Function
    End Class

    Private Function Shown(Of T As Control)(ByVal window As T) As T
        Main.Controls.Add(window)
        Main.Show()
        ' DoEvents runs queued messages so the form and its child are created and laid out.
        Application.DoEvents()
        Return window
    End Function

    <Fact>
    Public Sub GetHandleGivesTheNativeHandle()
        Dim box As TextBox = Shown(New TextBox)
        Assert.Equal(Main.Handle, Tools.GetHandle(Main))
        Assert.Equal(box.Handle, Tools.GetHandle(box))
        Assert.Throws(Of ArgumentException)(Function() Tools.GetHandle(CType(Nothing, Form)))
    End Sub

    <Fact>
    Public Sub NumericTextBoxRefusesLetters()
        Dim box As TypedBox = Shown(New TypedBox)
        ' Letters are taken before SetTextBoxNumeric, so the later refusal comes from the helper.
        Assert.True(box.Takes("a"c))
        Assert.True(Tools.SetTextBoxNumeric(box))
        Assert.False(box.Takes("a"c))
        Assert.True(box.Takes("7"c))
    End Sub

    <Fact>
    Public Sub FloatingWindowIsAPopupWithACaption()
        Shown(New Label)
        Tools.SetFlottingWindow(Main, New Point(10, 20), New Size(200, 100))
        Assert.Equal(FormBorderStyle.None, Main.FormBorderStyle)
        Assert.False(Main.ControlBox)
        Assert.Equal(New Rectangle(10, 20, 200, 100), Main.Bounds)
        ' Compares the whole style word, so any extra or missing style bit fails the test.
        Assert.Equal(&H80C00000, GetWindowLong(Main.Handle, -16))
        Assert.Throws(Of ArgumentException)(Sub() Tools.SetFlottingWindow(Nothing, Point.Empty, Size.Empty))
    End Sub

    <Fact>
    Public Sub ListViewColumnsGridLinesAndSelection()
        Dim list As ListView = Shown(New ListView With {.View = View.Details, .FullRowSelect = True, .MultiSelect = False})
        list.Columns.Add("A", 20)
        list.Items.Add("A much longer item than the column")
        ListviewTools.Autosize(list)
        ' The column started at 20 pixels, so it must have grown to at least the item's rendered
        ' text width.
        Assert.True(list.Columns(0).Width >= TextRenderer.MeasureText(list.Items(0).Text, list.Font).Width)
        ListviewTools.SetGridLines(list)
        Assert.True(list.GridLines)
        ' FullRowSelect was set at creation and must still hold after SetGridLines.
        Assert.True(list.FullRowSelect)
        ListviewTools.SetMultiSelect(list)
        Assert.True(list.MultiSelect)
    End Sub

    <Fact>
    Public Sub GetWindowsListsTheOpenForms()
        Using hidden As New Form With {.Text = "Hidden"}
            ' Showing and then hiding leaves a created but invisible window.
            hidden.Show()
            hidden.Hide()
            Shown(New Label)
            ' ToDictionary keys on Text, so two windows with the same title would make this throw.
            Dim windows = SystemTask.GetWindows(Main).Cast(Of SystemTask.Window)().ToDictionary(Function(window) window.Text, Function(window) window.Visible)
            Assert.True(windows("Main"))
            Assert.False(windows("Hidden"))
        End Using
        Assert.Throws(Of ArgumentException)(Function() SystemTask.GetWindows(Nothing))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Main.Dispose()
    End Sub
End Class
