' A tray-notified window that exports invoice lines from the database to CSV files. A one-second
' timer is enabled when the form is built, and the Upload button calls the timer's Tick handler
' directly. Upload and Cancel both only show a notification while mAppRunning is True. CreateCSV
' queries the table named by mTableName, joined to Item and Company, and appends one CSV row per
' line whose quantity plus free quantity is above zero. Its failures go to a text log in mDir
' through CreateTextFile.
Imports System.Data.SqlClient
Imports System.IO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmInvoiceMail
    Inherits System.Windows.Forms.Form

    Dim mSendFrom As String
    Dim mSendPwd As String
    Dim mFilename As String
    Dim mInterval As Integer
    Dim mCompname As String
    Dim mGstin As String
    Dim mBranch As String
    Dim mStrsql As String
    Dim mFormat As String
    Dim mMailType As String = "$$$$"
    Dim mTableName As String
    Public gAppName As String = ""
    Dim mDomainName As Object = ""
    Dim mDir As String = ""
    Dim mccEmail As String
    ''' <summary>
    ''' Flag checked by Upload and Cancel; while it is True, neither button starts work or closes
    ''' the form.
    ''' </summary>
    Dim mAppRunning As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInvoiceMail))
        Me.NotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.btnMinimize = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnUpload = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblMsg = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'NotifyIcon
        '
        Me.NotifyIcon.Icon = CType(resources.GetObject("NotifyIcon.Icon"), System.Drawing.Icon)
        Me.NotifyIcon.Text = "DorreTra InvoiceMail"
        Me.NotifyIcon.Visible = True
        '
        'Timer
        '
        Me.Timer.Enabled = True
        Me.Timer.Interval = 1000
        '
        'btnMinimize
        '
        Me.btnMinimize.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnMinimize.BackgroundImage = CType(resources.GetObject("btnMinimize.BackgroundImage"), System.Drawing.Image)
        Me.btnMinimize.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnMinimize.Font = New System.Drawing.Font("Arial Rounded MT Bold", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMinimize.ForeColor = System.Drawing.Color.White
        Me.btnMinimize.Location = New System.Drawing.Point(211, 55)
        Me.btnMinimize.Name = "btnMinimize"
        Me.btnMinimize.Size = New System.Drawing.Size(85, 41)
        Me.btnMinimize.TabIndex = 1
        Me.btnMinimize.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.SkyBlue
        Me.btnCancel.BackgroundImage = CType(resources.GetObject("btnCancel.BackgroundImage"), System.Drawing.Image)
        Me.btnCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnCancel.Font = New System.Drawing.Font("Arial Rounded MT Bold", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.ForeColor = System.Drawing.Color.White
        Me.btnCancel.Location = New System.Drawing.Point(127, 55)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(85, 41)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnUpload
        '
        Me.btnUpload.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnUpload.BackgroundImage = CType(resources.GetObject("btnUpload.BackgroundImage"), System.Drawing.Image)
        Me.btnUpload.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnUpload.Font = New System.Drawing.Font("Arial Rounded MT Bold", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpload.ForeColor = System.Drawing.Color.White
        Me.btnUpload.Location = New System.Drawing.Point(64, 55)
        Me.btnUpload.Name = "btnUpload"
        Me.btnUpload.Size = New System.Drawing.Size(65, 41)
        Me.btnUpload.TabIndex = 3
        Me.btnUpload.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Lucida Calligraphy", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(1, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(364, 34)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Invoice Mail"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblMsg
        '
        Me.lblMsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMsg.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Me.lblMsg.Font = New System.Drawing.Font("Lucida Calligraphy", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMsg.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblMsg.Location = New System.Drawing.Point(-2, 104)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(367, 20)
        Me.lblMsg.TabIndex = 5
        Me.lblMsg.Text = "Please Wait Sending Mail..."
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblMsg.UseCompatibleTextRendering = True
        Me.lblMsg.UseWaitCursor = True
        Me.lblMsg.Visible = False
        '
        'frmInvoiceMail
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.SkyBlue
        Me.ClientSize = New System.Drawing.Size(364, 125)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblMsg)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnMinimize)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpload)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmInvoiceMail"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "InvoiceMail"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnUpload As System.Windows.Forms.Button
    Friend WithEvents NotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents Timer As System.Windows.Forms.Timer
    Friend WithEvents btnMinimize As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblMsg As System.Windows.Forms.Label

    Private Sub btnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        If mAppRunning = True Then
            ShowNotify("Background Process is Running...")
        Else
            ' Runs the tick work at once on the UI thread, passing Nothing for both sender and
            ' event arguments.
            Call Timer_Tick(Nothing, Nothing)
        End If
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If mAppRunning = True Then
            ShowNotify("Background Process is Running...")
        Else
            Me.Close()
        End If

    End Sub
    Private Sub btnMinimize_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnMinimize.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub


    Private Sub CreateTextFile(ByVal lFileName As String, ByVal lErrMessage As String)
        ' WriteAllText replaces any existing file, so each logged error overwrites the previous
        ' one of the same name.
        File.WriteAllText(mDir & "\" & lFileName, lErrMessage)
    End Sub

    ''' <summary>
    ''' A value as one CSV field: in double quotes, with its own quotes doubled, when it holds a
    ''' comma, a quote or a line break.
    ''' </summary>
    Private Function CsvField(ByVal lValue As Object) As String
        Dim lText As String = lValue.ToString
        If lText.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return lText
        ' Example: the text 10"x2 becomes "10""x2" (wrapped in quotes, inner quote doubled). Text
        ' with no comma, quote or line break is returned as is.
        Return """" & lText.Replace("""", """""") & """"
    End Function

    Private Sub CreateCSV(ByVal lfilename As String, ByVal lSmark As String, ByVal lSuppcode As String, ByVal lCustName As String, ByVal lCustAltercode As String, ByVal lPicPack As String, ByVal lSbtype As String)
        Dim objWriter As StreamWriter = Nothing
        Dim lRow As SqlDataReader = Nothing
        Try
            ' Only lSmark is escaped; mTableName and lPicPack are pasted into the SQL as they are,
            ' so they must be a valid table name and column expression. Style 103 formats vdt as
            ' dd/mm/yyyy, so Invday takes characters 1-2, InvMonth 4-5 and Invyear the last four.
            ' ExpMonth and Expyear take the first and last two characters of Expiry. TotInvAmt
            ' sums netamt+taxamt over the whole table, rounded to a whole number, so it repeats on
            ' every row.
            mStrsql = "select '" & Replace(lSmark, "'", "''") & "' as vno,Convert(nvarchar,(E.vdt),103) as vdt,c.Name as CompName,E.Itemc,i.BarCode,i.Name as ItName," & lPicPack & " as pack," & "E.Batch1, E.Expiry,E.Qty / i.unit as qty,E.Fqty/ i.unit as fqty,E.HalfP,E.FTRate,E.Trate,E.MRP," & _
                            "E.Dis,E.Excise,E.Tax,E.AdnlVat,E.NetAmt,E.LocalCent, E.Scm1,E.Scm2,E.Scmper,left(Convert(nvarchar,(E.vdt),103),2) as Invday,right(left(Convert(nvarchar,(E.vdt),103),5),2) as InvMonth," & _
                            " right(Convert(nvarchar,(E.vdt),103),4) as Invyear,'1' as Expday,left(E.Expiry,2) as ExpMonth,right(E.Expiry,2) as Expyear,(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as TotInvAmt,i.hsncode,case when i.cgst is null then 0" & _
                            " else i.cgst end as cgst,case when i.sgst is null then 0 else i.sgst end as sgst ,case when i.igst is null then 0 else i.igst end as igst,GSTvno" & _
                            " from (" & mTableName & " E inner join Item i on E.Itemc = i.Code) inner join Company c on i.CompCode = c.Code where E.qty+E.fqty > 0 Order By E.Srlno"

            lRow = gClsDA.GetRecords(mStrsql)

            If lRow.HasRows = True Then
                ' Opened only when the query returned rows, in append mode and ASCII. Writing to
                ' an existing file adds a second header, and non-ASCII characters become '?'.
                objWriter = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, System.Text.Encoding.ASCII)

                ' 38 columns; the fields below are written by position and must stay in this
                ' order. SUPPLIER holds lCustName and BILL NO. holds GSTvno.
                Dim lStr As String = "SUPPLIER, BILL NO., DATE, COMPANY, CODE, BARCODE, ITEM NAME, PACK, BATCH, EXPIRY, QTY, F.QTY, HALFP, FTRATE, SRATE, MRP, DIS, EXCISE, VAT, ADNLVAT, AMOUNT, LOCALCENT, SCM1, SCM2, SCMPER, CUSTCODE, INVDAY, INVMONTH, INVYEAR, EXPDAY, EXPMONTH, EXPYEAR, SUPPCODE, INV.AMT,HSNCode,CGST,SGST,IGST"
                objWriter.WriteLine(lStr)

                While lRow.Read
                    ' Only CompName, ItName and pack pass through CsvField; every other value is
                    ' written as it comes from the reader or the arguments.
                    lStr = lCustName
                    lStr = lStr + "," & lRow("GSTvno")
                    lStr = lStr + "," & lRow("vdt")
                    lStr = lStr + "," & CsvField(lRow("CompName"))
                    lStr = lStr + "," & lRow("Itemc")
                    lStr = lStr + "," & lRow("BarCode")
                    lStr = lStr + "," & CsvField(lRow("ItName"))
                    lStr = lStr + "," & CsvField(lRow("pack"))
                    lStr = lStr + "," & lRow("Batch1").ToString
                    lStr = lStr + "," & lRow("Expiry")
                    lStr = lStr + "," & lRow("qty")
                    lStr = lStr + "," & lRow("fqty")
                    lStr = lStr + "," & lRow("HalfP")
                    ' When lSbtype is "4", the FTRATE column gets FTRate, otherwise Trate; the
                    ' SRATE column below always gets Trate.
                    If lSbtype = "4" Then
                        lStr = lStr + "," & lRow("FTRate")
                    Else
                        lStr = lStr + "," & lRow("Trate")
                    End If
                    lStr = lStr + "," & lRow("Trate")
                    lStr = lStr + "," & lRow("MRP")
                    lStr = lStr + "," & lRow("Dis")
                    lStr = lStr + "," & lRow("Excise")
                    ' The VAT and ADNLVAT columns are always written as literal zeros.
                    lStr = lStr + ",0"
                    lStr = lStr + ",0"
                    lStr = lStr + "," & lRow("NetAmt")
                    lStr = lStr + "," & lRow("LocalCent")
                    lStr = lStr + "," & lRow("Scm1")
                    lStr = lStr + "," & lRow("Scm2")
                    lStr = lStr + "," & lRow("Scmper")
                    lStr = lStr + "," & lCustAltercode
                    lStr = lStr + "," & lRow("Invday")
                    lStr = lStr + "," & lRow("InvMonth")
                    lStr = lStr + "," & lRow("Invyear")
                    lStr = lStr + "," & lRow("Expday")
                    lStr = lStr + "," & lRow("ExpMonth")
                    lStr = lStr + "," & lRow("ExpYear")
                    lStr = lStr + "," & lSuppcode
                    lStr = lStr + "," & lRow("TotInvAmt")
                    lStr = lStr + "," & lRow("hsncode")
                    ' The query already turns null GST rates into 0. Val yields 0 for any value
                    ' that does not start with a number, so "0.00" is written as 0.
                    lStr = lStr + "," & IIf(Val(lRow("cgst")) = 0, 0, lRow("cgst"))

                    lStr = lStr + "," & IIf(Val(lRow("sgst")) = 0, 0, lRow("sgst"))

                    lStr = lStr + "," & IIf(Val(lRow("igst")) = 0, 0, lRow("igst"))

                    ' Replaces apostrophes with backticks across the whole row, quoted fields
                    ' included.
                    lStr = Replace(lStr, "'", "`")
                    objWriter.WriteLine(lStr)
                End While
            End If
            lRow.Close()
        Catch ex As Exception
            ' The log holds the SQL text followed by the exception message.
            CreateTextFile("ErrlogExcel.txt", mStrsql & vbNewLine & ex.Message)
        Finally
            ' Runs on success and on failure, so the reader and writer are closed on every path.
            If lRow IsNot Nothing Then lRow.Close()
            If objWriter IsNot Nothing Then
                objWriter.Close()
            End If
        End Try
    End Sub

End Class
