''' <summary>
''' Tests the server-login dialog by filling its three text boxes, invoking its private save handler
''' by name, and checking the login file it writes in the test directory. Save deletes that file
''' first, so each test sees only what that save wrote. Tests then read the file back through
''' CheckServerDetail, or use it to connect to a local database.
''' </summary>
Public Class ServerDetailsTests
    Private ReadOnly mFile As String = Path.Combine(Here, "ServerDetail.txt")

    Private Function Save(ByVal lUser As String, ByVal lPassword As String, ByVal lConfirm As String) As ServerDetails
        File.Delete(mFile)
        Dim lDialog As New ServerDetails
        lDialog.txtUserID.Text = lUser
        lDialog.txtPassword.Text = lPassword
        lDialog.txtConfirmPas.Text = lConfirm
        ' Accepted and rejected input alike must give a Dismissing count of exactly one.
        Assert.Equal(1, Dismissing(Sub() Invoke(lDialog, "btnSave_Click", lDialog.btnSave, EventArgs.Empty)))
        Return lDialog
    End Function

    <Fact>
    Public Sub SaveWritesEncryptedLoginThatCheckServerDetailReadsBack()
        Save("invoicemail", "s3cret", "s3cret")
        Dim lLines As String() = File.ReadAllLines(mFile)
        Assert.Equal(2, lLines.Length)
        ' The user ID must not appear in plain text in the file, yet CheckServerDetail must still
        ' recover both values into the globals.
        Assert.DoesNotContain("invoicemail", lLines(0))
        CheckServerDetail()
        Assert.Equal("invoicemail", gServerUserID)
        Assert.Equal("s3cret", gServerUserPWD)
    End Sub

    <Fact>
    Public Sub ConnectLogsInWithTheSavedLogin()
        Save("invoicemail", "invoicemail", "invoicemail")
        File.WriteAllLines(Path.Combine(Here, "ServerName.txt"), {"localhost", "invoicemail_test"})
        ' Closing db first makes Connect open a fresh connection with the saved login and the
        ' server and database names written just above.
        db.Close()
        Assert.True(Module1.Connect())
        Assert.Equal("invoicemail", gClsDA.ExecuteDataTable("select current_user").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EmptyUserIdOrUnconfirmedPasswordWritesNoFile()
        ' A blank user ID and an unmatched confirmation are both rejected without writing the
        ' file.
        Save("  ", "s3cret", "s3cret")
        Assert.False(File.Exists(mFile))
        Dim lDialog As ServerDetails = Save("invoicemail", "s3cret", "other")
        Assert.False(File.Exists(mFile))
        Assert.Equal("", lDialog.txtPassword.Text & lDialog.txtConfirmPas.Text)
    End Sub
End Class
