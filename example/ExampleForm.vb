''' <summary>
''' Shows NorriNor.General in use as a Windows CE program would: the open windows, the battery
''' status and device ID, a numeric text box and a beep.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Private ReadOnly Windows As New ListView With {.Dock = DockStyle.Top, .Height = 100, .View = View.Details}
    Private ReadOnly Status As New Label With {.Dock = DockStyle.Top, .Height = 60}
    Private ReadOnly Number As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly BeepButton As New Button With {.Dock = DockStyle.Top, .Text = "Beep"}

    Public Sub New()
        Text = "NorriNor.General example"
        ClientSize = New System.Drawing.Size(360, 250)
        ' Docked controls stack from the last one added.
        Controls.AddRange(New Control() {BeepButton, Number, Status, Windows})
        Windows.Columns.Add("Window")
        Windows.Columns.Add("Visible")
        AddHandler BeepButton.Click, Sub() Sound.Beep()
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        For Each window As SystemTask.Window In SystemTask.GetWindows(Me)
            Windows.Items.Add(New ListViewItem(New String() {window.Text, window.Visible.ToString()}))
        Next
        ListviewTools.SetGridLines(Windows)
        ListviewTools.Autosize(Windows)
        SystemPower.Read()
        Status.Text = String.Format("AC line: {0}, battery: {1} ({2} %){3}Device ID: {4}", SystemPower.ACLineStatus, SystemPower.BatteryFlag, SystemPower.BatteryLifePercent, vbCrLf, Tools.GetDeviceID())
        Tools.SetTextBoxNumeric(Number)
    End Sub

    Public Shared Sub Main()
        Application.Run(New ExampleForm)
    End Sub
End Class
