Imports System.Windows.Forms
Imports Microsoft.Win32

Public Class TrayTests
    ' Closing the form kills the processes named gAppName: none is named this.
    Private Const NoSuchProcess As String = "InvoiceMailNoSuchProcess"

    <Fact>
    Public Sub ActivationSendsTheWindowToTheTrayAndCancelClosesOnlyWhenIdle()
        Database.Connect()
        WriteSettings("localhost", "", "smtp")
        Dim lForm As New frmInvoiceMail
        lForm.Show()
        lForm.Timer.Stop()
        For i As Integer = 1 To 50
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
        Assert.Equal(FormWindowState.Minimized, lForm.WindowState)
        Assert.False(lForm.Visible)
        Assert.EndsWith("is running !!!", lForm.NotifyIcon.BalloonTipText)

        SetField(lForm, "mAppRunning", True)
        lForm.gAppName = NoSuchProcess
        Invoke(lForm, "btnUpload_Click", lForm.btnUpload, EventArgs.Empty)
        Invoke(lForm, "btnCancel_Click", lForm.btnCancel, EventArgs.Empty)
        Assert.Equal("Background Process is Running...", lForm.NotifyIcon.BalloonTipText)
        Assert.False(lForm.IsDisposed)
        SetField(lForm, "mAppRunning", False)
        Invoke(lForm, "btnCancel_Click", lForm.btnCancel, EventArgs.Empty)
        Assert.True(lForm.IsDisposed)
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
