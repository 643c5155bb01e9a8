Imports System.Windows.Forms
Imports Microsoft.Win32

Public Class TrayTests
    ' Closing the form kills its own process when it is named gAppName: none is named this.
    Private Const NoSuchProcess As String = "InvoiceMailNoSuchProcess"

    Private Sub Pump()
        For i As Integer = 1 To 50
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
    End Sub

    <Fact>
    Public Sub ActivationSendsTheWindowToTheTrayDoubleClickRestoresItAndCancelClosesOnlyWhenIdle()
        Database.Connect()
        WriteSettings("localhost", "", "smtp")
        Dim lForm As New frmInvoiceMail
        lForm.Show()
        lForm.Timer.Stop()
        Pump()
        Assert.Equal(FormWindowState.Minimized, lForm.WindowState)
        Assert.False(lForm.Visible)
        Assert.EndsWith("is running !!!", lForm.NotifyIcon.BalloonTipText)
        Invoke(lForm, "NotifyIcon_MouseDoubleClick", lForm.NotifyIcon, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
        Pump()
        ' The state is read back from the X window. (Mono's Visible stays False: its Show raises a
        ' Resize while the window is still minimized, which hides it before it is restored.)
        Assert.Equal(FormWindowState.Normal, lForm.WindowState)

        SetField(lForm, "mAppRunning", True)
        lForm.gAppName = NoSuchProcess
        Invoke(lForm, "btnUpload_Click", lForm.btnUpload, EventArgs.Empty)
        Invoke(lForm, "btnCancel_Click", lForm.btnCancel, EventArgs.Empty)
        Assert.Equal("Background Process is Running...", lForm.NotifyIcon.BalloonTipText)
        Assert.False(lForm.IsDisposed)
        SetField(lForm, "mAppRunning", False)
        ' Another process of the program's name (as a second instance sees the first) outlives the close.
        Dim lOtherFile As String = Path.Combine(Here, "OtherInstance")
        File.Copy("/bin/sleep", lOtherFile, True)
        Dim lOther As Process = Process.Start(lOtherFile, "60")
        lForm.gAppName = "OtherInstance"
        Invoke(lForm, "btnCancel_Click", lForm.btnCancel, EventArgs.Empty)
        Assert.True(lForm.IsDisposed)
        Assert.False(lOther.WaitForExit(1000))
        lOther.Kill()
        RemoveTrayIcon(lForm)
    End Sub

    <Fact>
    Public Sub AddRegistryPutsTheProgramInTheCurrentUsersRunKey()
        Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
        Registry.CurrentUser.CreateSubKey(RunKey).Close()
        Dim lForm As New frmInvoiceMail With {.gAppName = "InvoiceMailRunKeyTest"}
        lForm.Timer.Enabled = False
        Assert.Equal(0, Dismissing(AddressOf lForm.AddRegistry))
        Assert.Equal("""" & Application.ExecutablePath & """", Registry.CurrentUser.OpenSubKey(RunKey).GetValue("InvoiceMailRunKeyTest"))
        RemoveTrayIcon(lForm)
    End Sub

    <Fact>
    Public Sub OpenOutlookSaysThereIsNoneAndCloses()
        Dim lForm As New frmInvoiceMail With {.gAppName = NoSuchProcess}
        lForm.Timer.Enabled = False
        Assert.Equal(1, Dismissing(AddressOf lForm.OpenOutlook))
        Assert.True(lForm.IsDisposed)
        RemoveTrayIcon(lForm)
    End Sub
End Class
