' Sends invoice files by email and runs the tray-resident loop that triggers each send. Load reads
' sender, password, SMTP host, CC list and interval from text files beside the executable into
' shared fields, connects to the database and starts the timer. Each tick checks connectivity and
' then calls ExportInvoice, which is expected to use SMTPMail or Mail with those same fields.
' Activated, Resize and the tray icon's double-click work together so the form stays hidden in the
' tray until the user restores it.
Imports System.IO
Imports System.Net.Mail
Imports System.Net
Imports System.Data.SqlClient
Imports System.Linq

Partial Public Class frmInvoiceMail

    ''' <summary>
    ''' Sends through the legacy System.Web.Mail API, configured by CDO fields, with the SMTP host
    ''' given in lDomain. It returns True once Send returns, and False when the receiver fails
    ''' validation. On an exception it writes an error log and returns False through the function
    ''' name.
    ''' </summary>
    Private Function SMTPMail(ByVal lFileName() As String, ByVal lReceiver As String, Optional ByVal lDomain As String = "smtp.gmail.com") As Boolean

        Dim LnewMsg As New System.Web.Mail.MailMessage
        Dim lAttachment As System.Web.Mail.MailAttachment
        Dim mAttachment As String = ""

        If lReceiver.Substring(Len(lReceiver) - 1) = "," Then
            lReceiver = lReceiver.Substring(0, Len(lReceiver) - 1)
        ElseIf lReceiver.Substring(0, 1) = "," Then
            lReceiver = lReceiver.Substring(1, Len(lReceiver) - 1)
        End If
        Try
            If ValidateEmailAddress(lReceiver) Then
                LnewMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserver", lDomain)
                LnewMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusing", "2")
                LnewMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", "25")
                LnewMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpusessl", "true")
                LnewMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1")
                LnewMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", mSendFrom)
                LnewMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", mSendPwd)

                LnewMsg.From = mSendFrom
                LnewMsg.To = lReceiver
                If Not mccEmail.Trim = "" Then
                    LnewMsg.Cc = mccEmail
                End If

                LnewMsg.Subject = "Invoice From " & mCompname
                LnewMsg.BodyFormat = System.Web.Mail.MailFormat.Html
                Dim mBody As String = "<html><body >"
                mBody = mBody & "<h2>Please find attachment...</h2>"
                mBody = mBody & "</body></html>"
                LnewMsg.Body = mBody
                For Each newFileName As String In lFileName
                    ' The attached file names are collected only so the error log in Catch can
                    ' show what was being sent.
                    mAttachment = mAttachment & Path.GetFileName(newFileName) & vbNewLine
                    lAttachment = New System.Web.Mail.MailAttachment(newFileName)
                    LnewMsg.Attachments.Add(lAttachment)
                Next
                System.Web.Mail.SmtpMail.SmtpServer = lDomain
                System.Web.Mail.SmtpMail.Send(LnewMsg)
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            SMTPMail = False
            ' The timestamp goes down to hundredths of a second, so failures in separate sends get
            ' separate log files. Each log holds the attachment names, the receiver and the
            ' exception message.
            CreateTextFile("ErrlogMail_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mAttachment & lReceiver & vbCrLf & ex.Message)
        Finally
            LnewMsg = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sends through System.Net.Mail on port 587 with SSL, signing in with the sender address and
    ''' password read in Load. completed is set to True before the message is built, so any later
    ''' exception resets it to False. A True result therefore means client.Send returned without
    ''' throwing.
    ''' </summary>
    Private Function Mail(ByVal lFileName() As String, ByVal lReceiver As String, Optional ByVal lDomain As String = "smtp.gmail.com") As Boolean
        Dim completed As Boolean = False
        Dim msg As New MailMessage()
        Dim mAttachment As String = ""
        If lReceiver.Substring(Len(lReceiver) - 1) = "," Then
            lReceiver = lReceiver.Substring(0, Len(lReceiver) - 1)
        ElseIf lReceiver.Substring(0, 1) = "," Then
            lReceiver = lReceiver.Substring(1, Len(lReceiver) - 1)
        End If
        Try
            If ValidateEmailAddress(lReceiver) Then
                msg.From = New MailAddress(mSendFrom)
                completed = True
                ' To.Add takes a comma-separated list, so each address in lReceiver becomes its
                ' own recipient.
                msg.To.Add(lReceiver)
                If Not mccEmail.Trim = "" Then
                    msg.CC.Add(mccEmail)
                End If

                msg.Subject = "Invoice From " & mCompname
                msg.Body = "Please find attachment..."

                For Each newFileName As String In lFileName
                    mAttachment = mAttachment & Path.GetFileName(newFileName) & vbNewLine
                    ' Every file is attached as generic binary content, whatever its extension.
                    Dim mAttach As New Attachment(newFileName, System.Net.Mime.MediaTypeNames.Application.Octet)
                    msg.Attachments.Add(mAttach)
                Next

                Dim client As New SmtpClient(lDomain)
                client.UseDefaultCredentials = False
                client.Port = 587
                client.DeliveryMethod = SmtpDeliveryMethod.Network
                client.EnableSsl = True
                client.Credentials = New Net.NetworkCredential(mSendFrom, mSendPwd)
                ' A delivery status notice is requested only when delivery fails.
                msg.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure
                msg.ReplyTo = New MailAddress(mSendFrom)
                client.Send(msg)
            Else
                completed = False
            End If
        Catch ex As Exception
            completed = False
            CreateTextFile("ErrlogMail_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mAttachment & lReceiver & vbCrLf & ex.Message)
        Finally
            ' Disposing the message also disposes its attachments, which releases their file
            ' handles so the files can be moved or rewritten afterwards.
            msg.Dispose()
            msg = Nothing
        End Try
        Return completed
    End Function
    Private Sub frmInvoiceMail_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Me.WindowState = FormWindowState.Minimized
        ' The resize handler is called directly because setting the same state again may not raise
        ' Resize. Until the window is restored from the tray, every activation sends it back there.
        frmInvoiceMail_Resize(sender, e)
    End Sub
    ''' <summary>
    ''' Closes the shared database connection opened by Connect in Load, but only if it is still
    ''' open.
    ''' </summary>
    Private Sub frmInvoiceMail_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If db.State = ConnectionState.Open Then
            db.Close()
        End If
        Me.Close()
    End Sub
    Private Sub frmInvoiceMail_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Of the processes named gAppName only this one is ended: another may be an instance that
        ' is still mailing.
        Dim p As Process() = Process.GetProcessesByName(gAppName).Where(Function(x) x.Id = Process.GetCurrentProcess.Id).ToArray
        ' Killing the current process ends the program at once, so no later timer tick or send can
        ' run.
        If p.Length > 0 Then p(0).Kill()

    End Sub
    ''' <summary>
    ''' Registers the executable under the current user's Run key so it starts at logon. The old
    ''' value is deleted first; passing False means a missing value raises no error. The path is
    ''' quoted so a path with spaces stays one command.
    ''' </summary>
    Sub AddRegistry()
        Try
            Dim RegistryValueName As String = gAppName
            Dim RegistryValueData As String = Application.ExecutablePath

            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey _
                                ("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            key.DeleteValue(RegistryValueName, False)
            key.SetValue(RegistryValueName, """" & RegistryValueData & """")
            key.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub frmInvoiceMail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim mMinutes As Integer
        Dim mSr As StreamReader
        ' The timer stays off until all configuration is loaded.
        Timer.Enabled = False
        mMinutes = 1

        Try
            If CheckForInternetConnection() = False Then
                MsgBox("No Internet Connectivity !!!")
                End
            End If
        Catch ex As Exception

        End Try

        Try
            gAppName = Process.GetCurrentProcess.ProcessName
            Me.Text = gAppName
            Dim ApplName() As Process = Process.GetProcessesByName(gAppName)
            If ApplName.Length > 1 Then
                Me.Close()
            End If
        Catch ex As Exception
        End Try

' The dialog is shown again and again until ServerDetail.txt exists, so startup cannot go on
' without it.
GetServerDetail:
        If Not System.IO.File.Exists(Application.StartupPath & "\ServerDetail.txt") Then
            ServerDetails.ShowDialog()
            GoTo GetServerDetail
        End If
        Try
            If Connect() Then
            Else
                CreateTextFile("ErrlogConnect.txt", "Database connection not found !!!")
                End
            End If
            ' Email_Ids.txt is read line by line: sender address, password, SMTP host, then
            ' format. ReadLine returns Nothing past the end of the file, so a missing host or
            ' format line takes the defaults below.
            mSr = My.Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\Email_Ids.txt")
            mSendFrom = mSr.ReadLine
            mSendPwd = mSr.ReadLine
            mDomainName = mSr.ReadLine
            mFormat = mSr.ReadLine
            If mDomainName = Nothing Then
                mDomainName = "smtp.gmail.com"
            End If
            If mFormat = Nothing Then
                mFormat = String.Empty
            End If
            If mSendFrom = "" Then
                MsgBox("Sender id not specified", MsgBoxStyle.Critical)
                End
            End If
            If mSendPwd = "" Then
                MsgBox("Sender Password not specified", MsgBoxStyle.Critical)
                End
            End If

            mSr.Close()

            DeleteOldLogFiles()
            If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\Email_IdCC.txt") Then
                System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\Email_IdCC.txt", "")
            End If
            ' The CC lines are joined with commas and the leading comma is then cut off. For
            ' example, lines "a@x" and "b@y" give ",a@x,b@y" and then "a@x,b@y".
            Dim lines As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\Email_IdCC.txt")
            If lines.Length > 0 Then
                For Each tempEmail As String In lines
                    mccEmail = mccEmail & "," & tempEmail
                Next
                mccEmail = mccEmail.Substring(1)
            End If
            ' With an empty CC file, mccEmail can still be Nothing here. Setting it to "" lets the
            ' mail functions call Trim on it.
            If mccEmail = Nothing Then
                mccEmail = ""
            End If
            Try
                mMinutes = 0
                ' Interval.txt holds the minutes on its first line and the mail type on its
                ' second. A missing mail type becomes "$$$$".
                mSr = My.Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\Interval.txt")
                mMinutes = mSr.ReadLine()
                mMailType = mSr.ReadLine()
                mSr.Close()
                If mMailType = Nothing Then
                    mMailType = "$$$$"
                End If
                ' Values below one minute are raised to 1. For example, 5 gives 5 × 60000 = 300000
                ' ms.
                If mMinutes < 1 Then
                    mMinutes = 1
                End If
                mInterval = mMinutes * 60000
            Catch fnfEx As FileNotFoundException
                ' When the file is absent the interval is one minute. Any other error only shows a
                ' message and leaves mInterval as it was.
                mInterval = 60000
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            mDir = My.Application.Info.DirectoryPath & "\ErrLog"
            If Not System.IO.Directory.Exists(mDir) Then
                System.IO.Directory.CreateDirectory(mDir)
            End If

            ' The first tick comes after 5 seconds. Timer_Tick then switches to the configured
            ' interval.
            Timer.Interval = 5000
            Timer.Start()
        Catch fnfEx As FileNotFoundException
            MsgBox(fnfEx.Message)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes json, txt, csv and Excel files under ErrLog and its subfolders whose creation or
    ''' last-write time is before midnight today. avoidDate is today's date with the time dropped by
    ''' formatting and parsing it again. If ErrLog does not exist yet, GetFiles throws and the outer
    ''' Catch ends the cleanup silently.
    ''' </summary>
    Private Sub DeleteOldLogFiles()
        Dim lPatterns As String()
        Try
            Dim mDirPath As String = (My.Application.Info.DirectoryPath & "\ErrLog")
            Dim newFiles = New List(Of String)()
            Dim avoidDate As DateTime = Convert.ToDateTime(DateTime.Now.ToString("dd-MMM-yyyy"))

            lPatterns = New String() {"*.json", "*.txt", "*.csv", "*.xls", "*.xlsx"}
            For Each mExtension In lPatterns
                newFiles.AddRange(System.IO.Directory.GetFiles(mDirPath, "*" & mExtension, System.IO.SearchOption.AllDirectories).ToList)
            Next

            For Each curFileName In newFiles
                Dim curCreationTime = System.IO.File.GetCreationTime(curFileName)
                Dim curLastWriteTime = System.IO.File.GetLastWriteTime(curFileName)
                ' Each delete is caught on its own, so a locked file does not stop the rest from
                ' being removed.
                Try
                    If curCreationTime < avoidDate Or curLastWriteTime < avoidDate Then
                        System.IO.File.Delete(curFileName)
                    End If
                Catch
                End Try
            Next
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Starts the mail program only if no process with its name is running. A Path value in its App
    ''' Paths registry entry shows it is installed. If that entry is absent, a warning is shown and
    ''' the form closes.
    ''' </summary>
    Public Sub OpenOutlook()
        Dim p() As Process = Process.GetProcessesByName("Outlook")
        If p.Length < 1 Then
            Dim reg As Microsoft.Win32.RegistryKey
            Dim key As String
            reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey _
            ("Software\microsoft\windows\currentversion\app paths\OUTLOOK.EXE")
            If reg IsNot Nothing Then
                key = reg.GetValue("Path")
            End If
            If Not key Is Nothing Then
                Process.Start("OUTLOOK.EXE") 'Start Outlook with application path
            Else
                MessageBox.Show("There is no Outlook in this computer!", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.Close()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Makes the tray icon visible and shows a balloon with the message for up to 25 seconds.
    ''' Resize hides the icon again once the window is restored.
    ''' </summary>
    Public Sub ShowNotify(ByVal Msg As String)
        NotifyIcon.Visible = True
        NotifyIcon.BalloonTipTitle = gAppName
        NotifyIcon.BalloonTipText = Msg
        NotifyIcon.Text = gAppName
        NotifyIcon.ShowBalloonTip(25000)
    End Sub
    ''' <summary>
    ''' The sheet is late-bound as Object, so the range and border members are resolved only at run
    ''' time. This sets a line style on six border indices of the given range.
    ''' </summary>
    Public Sub DrawBoxes(ByRef mSheet As Object, ByVal mRange As String)
        With mSheet
            .range(mRange).Borders(10).LineStyle = 1
            .range(mRange).Borders(9).LineStyle = 1
            .range(mRange).Borders(8).LineStyle = 1
            .range(mRange).Borders(7).LineStyle = 1
            .range(mRange).Borders(11).LineStyle = 1
            .range(mRange).Borders(12).LineStyle = 1
        End With
    End Sub
    ''' <summary>
    ''' Applies fixed margins, horizontal centering, paper size and the caller's orientation to a
    ''' late-bound sheet's page setup.
    ''' </summary>
    Private Sub Setting(ByRef mSheet As Object, ByRef mBook As Object, ByRef mexApp As Object, ByVal mOrientation As Integer)

        With mSheet
            .PageSetup.LeftMargin = 0.25
            .PageSetup.RightMargin = 0
            .PageSetup.TopMargin = 0.25
            .PageSetup.BottomMargin = 0.25
            .PageSetup.CenterHorizontally = True
            .PageSetup.PaperSize = 9 ' xlPaperA4Small
            .PageSetup.Orientation = mOrientation

        End With
    End Sub
    Private Sub NotifyIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles NotifyIcon.MouseDoubleClick
        ' A restored window stays up: activating it no longer sends it back to the tray.
        RemoveHandler Me.Activated, AddressOf frmInvoiceMail_Activated
        ' The form is shown before its state is set to Normal, because Resize hid it when it was
        ' minimized.
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
    End Sub
    ''' <summary>
    ''' Minimizing hides the form from the taskbar and leaves only the tray icon with its balloon.
    ''' Any other state hides the tray icon.
    ''' </summary>
    Private Sub frmInvoiceMail_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            ShowNotify("DorreTra " & gAppName & " is running !!!")
            Me.Hide()
        Else
            NotifyIcon.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' mAppRunning marks a send in progress. The timer is turned off for the whole run so a slow
    ''' ExportInvoice cannot start overlapping ticks. Each return path shown here turns it back on.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer.Tick
        mAppRunning = True
        Timer.Interval = mInterval
        Timer.Enabled = False
        DeleteOldLogFiles()
        Try
            ' Without connectivity the failure is logged and the send waits for the next tick.
            If CheckForInternetConnection() = False Then
                CreateTextFile("ErrLogInternetConn.txt", "No Internet Connectivity !!!")
                Timer.Enabled = True
                Return

            End If
        Catch ex As Exception
            Timer.Enabled = True
            Return
        End Try

        lblMsg.Visible = True
        lblMsg.Text = "Please Wait Sending Mail ..."

        btnUpload.Cursor = Cursors.AppStarting

        ' The cursor and label are changed before this call and reset after it, so they show the
        ' busy state only while invoices are being exported and mailed.
        ExportInvoice()

        btnUpload.Cursor = Cursors.Default

        lblMsg.Visible = False
        lblMsg.Text = "Please Wait Sending Mail ..."
        mAppRunning = False
        Timer.Enabled = True
    End Sub
    ''' <summary>
    ''' Returns True as soon as a web page can be opened for reading. Any failure falls back to
    ''' CheckInternetPing, whose result is returned instead.
    ''' </summary>
    Public Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using
        Catch
            Return CheckInternetPing() 'If not return for anyreason, then retry by ping
        End Try
    End Function
End Class
