' Builds invoice attachment files from the sales tables and mails them to each customer.
' ExportInvoice reads settings rows, picks one of four invoice queries and walks the result in
' customer-code order. For each invoice it writes one file into an AttachFile folder through a
' writer chosen by format. When the customer code changes, it mails every file whose name ends in
' that customer's code, through MailOutLook or the SMTP senders. After a successful send the files
' are deleted and the invoices are marked FrBr='Y', which every query excludes. A scratch table
' named from gAppName holds the current invoice's lines and is dropped before each build and on
' exit.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Class frmInvoiceMail

    Private Sub ExportInvoice()
        Dim lRetried As Boolean = False
' The label sits above the other declarations, so a retry starts again with fresh locals and a
' new query.
RetryExport:
        Dim _Command As String = ""
        Dim lDRS As SqlDataReader
        Dim lDT As New DataTable
        Dim mValue As String = ""
        Dim mCol As List(Of String)
        Dim mfName As String = ""
        Dim mPath As String = ""

        Dim mCustName As String = ""
        Dim mCustCode As String = ""
        Dim mMailID As String = ""
        Dim mMail As Boolean = False
        Dim mCustType As String = ""
        Dim mCustState As String = ""
        Dim mI As Integer = 0
        Dim mGroupCode As String = ""
        Dim mCustVdt As String = ""


        Dim mAllGSTVno As String = ""
        Dim lMarkerFound As Boolean
        Dim lMarkerSrl As Integer
        Dim pDateFilter As String = ""

        Dim lc As String = ""
        Dim mAttachTypes As String = "*.txt,*.csv,*.xlsx"
        Dim mPendingFilter As String = ""
        Dim mParentDir As String = ""

        ' Recomputed on every pass, including a retry, because Finally clears mTableName. Dots are
        ' stripped so the app name can't be read as a schema or database separator.
        mTableName = ("zzAutoMailInv" & gAppName).Replace(".", "")

        ' The attachment folder sits in the parent directory of mDir and is created if missing.
        ' Every file built and mailed lives there.
        mParentDir = System.IO.Path.GetDirectoryName(mDir)

        mPath = mParentDir & "\AttachFile"

        If Not System.IO.Directory.Exists(mPath) Then
            System.IO.Directory.CreateDirectory(mPath)
        End If

        ' A placeholder name, so the status label and an error log have a path before the first
        ' invoice file is named.
        mFilename = mPath & "\\xyzabc123.file"


        Try
            ' Without a connection the run stops after logging. An exception from the check itself
            ' is swallowed and the export goes on.
            If Not CheckForInternetConnection() Then
                CreateTextFile("ErrLogInterConn.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        Try

            '#Get Company Name
            _Command = "select compname1,GSTNo,Branchcode from control"
            ' Only the first row of control is read. The company name, GST number and branch go
            ' into form fields, and the name later becomes the mail subject.
            lDRS = gClsDA.GetRecords(_Command)
            If lDRS.Read Then
                mCompname = lDRS("compname1").ToString
                mGstin = lDRS("GSTNo").ToString
                mBranch = lDRS("Branchcode").ToString

            End If
            lDRS.Close()
            Dim Pic As String = ""
            _Command = "select * from modulename where mCaption = 'DORBENIX'"
            lDRS = gClsDA.GetRecords(_Command)
            ' Only the presence of a row matters here. Pic is passed unchanged to every file
            ' writer.
            If lDRS.HasRows Then
                Pic = "i.pic"
            Else
                Pic = "i.pack"
            End If
            lDRS.Close()


            Dim lSupp_code As String = ""
            _Command = "select * from modulename where mCaption = 'SUPPCODEFORCSV'"
            lDRS = gClsDA.GetRecords(_Command)
            If lDRS.HasRows Then
                lDRS.Read()
                ' Empty when no row exists. It reaches only the two CSV writers that take a
                ' supplier code.
                lSupp_code = lDRS("Int1").ToString()
            End If
            lDRS.Close()


            Dim lTradeName As String = ""
            _Command = "select * from modulename where mCaption = 'TRADENAME'"
            lDRS = gClsDA.GetRecords(_Command)
            If lDRS.HasRows Then
                lDRS.Read()
                lTradeName = lDRS("mValue").ToString()
            End If
            lDRS.Close()

            Dim MailStage As Integer
            _Command = "select isnull(Int5,0) as MailStage from modulename where mCaption = 'INVTK'"
            lDRS = gClsDA.GetRecords(_Command)
            If lDRS.HasRows Then
                lDRS.Read()
                ' The string converts to Integer. With no INVTK row, MailStage stays 0 and the
                ' later cases decide the query.
                MailStage = lDRS("MailStage").ToString()
            End If
            lDRS.Close()

            ' FORMAT3 and QUAVINIA look for the 'OP' row, all other formats for 'DO'. When found,
            ' its Srl becomes the lower bound on sp1.Synctag in the second query.
            If mFormat.ToUpper() = "FORMAT3" Or mFormat.ToUpper = "QUAVINIA" Then
                _Command = "select * from billtrackmst where AlterCode = 'OP'"
                lDRS = gClsDA.GetRecords(_Command)
                If lDRS.HasRows Then
                    lDRS.Read()
                    lMarkerFound = True
                    lMarkerSrl = lDRS("Srl").ToString()
                End If
                lDRS.Close()
            Else
                _Command = "select * from billtrackmst where AlterCode = 'DO'"
                lDRS = gClsDA.GetRecords(_Command)
                If lDRS.HasRows Then
                    lDRS.Read()
                    lMarkerFound = True
                    lMarkerSrl = lDRS("Srl").ToString()
                End If
                lDRS.Close()
            End If

            ' Used only by the last query, where it decides which sale rows count as pending for
            ' the chosen format.
            If mFormat.ToUpper = "CALVEVEX" Then
                mPendingFilter = "sp1.Nom >= 0"
            ElseIf mFormat.ToUpper = "IXTALIN" Then
                mPendingFilter = "sp1.WsDrCode > 0"
            Else
                mPendingFilter = "sp1.NOP > 0"
            End If

            ' The first matching case picks the query: a nonzero MailStage, then a marker row,
            ' then the CALRADOR trade name, else the pending filter. All four keep only customer
            ' ('CL') sales ('SB') that are not cancelled, not yet flagged FrBr='Y', have an
            ' e-mail, and have invexport E, C or Y.
            If MailStage <> 0 Then
                pDateFilter = " and Sp1.vdt>='01-Apr-2018' "

                _Command = "Select  sp1.vdt as vdt,sp1.vtyp as vtype,sp1.vno as vno," &
                     "case when sp1.GSTvno is null or sp1.GSTvno='' then convert(nvarchar(10),sp1.vno) else sp1.GSTvno end as GSTvno,a.name as custname," &
                     "a.altercode as custaltercode,sp1.Amt as Amount,a.code as Code,a.serieslock as SeriesLock,a.Email as emailId,a.invexport,a.sbtype as type,ae.city as State from acm a  " &
                     "with (nolock) inner join salepurchase1 sp1 with (nolock) on (sp1.Acno=a.code) " &
                     "left join acmextra ae with(nolock) on (a.code=ae.code and a.slcd=ae.slcd) " &
                     "where  isnull(sp1.FrBr,'') <> 'Y' " &
                     "and a.slcd='CL' and sp1.trntype='SB' and sp1.status <> 'C' and isnull(a.Email,'') <> '' and a.invexport in ('E','C','Y') " &
                     pDateFilter & " order by Code"

            ElseIf lMarkerFound Then
                pDateFilter = " and Sp1.vdt>='01-Apr-2018'"

                _Command = "Select  sp1.vdt as vdt,sp1.vtyp as vtype,sp1.vno as vno," &
                    "case when sp1.GSTvno is null or sp1.GSTvno='' then convert(nvarchar(10),sp1.vno) else sp1.GSTvno end as GSTvno,a.name as custname," &
                    "a.altercode as custaltercode,sp1.Amt as Amount,a.code as Code,a.serieslock as SeriesLock,a.Email as emailId,a.invexport,a.sbtype as type,ae.city as State from acm a  " &
                    "with (nolock) inner join salepurchase1 sp1 with (nolock) on (sp1.Acno=a.code) " &
                    "left join acmextra ae with(nolock) on (a.code=ae.code and a.slcd=ae.slcd) " &
                     "where sp1.Synctag >= " & lMarkerSrl & " and isnull(sp1.FrBr,'') <> 'Y' " &
                     "and a.slcd='CL' and sp1.trntype='SB' and sp1.status <> 'C' and isnull(a.Email,'') <>'' and a.invexport in ('E','C','Y') " &
                     pDateFilter & " order by Code"

            ElseIf lTradeName = "CALRADOR" Then
                ' This case takes only today's invoices, and only those with a non-empty DeliverBy
                ' in the extra table.
                pDateFilter = " and Sp1.vdt='" & Format(Now, "dd-MMM-yyyy") & "' "
                _Command = "Select  sp1.vdt   as vdt,sp1.vtyp as vtype,sp1.vno as vno," &
                    "case when sp1.GSTvno is null or sp1.GSTvno='' then convert(nvarchar(10),sp1.vno) else sp1.GSTvno end as GSTvno,a.name as custname," &
                    "a.altercode as custaltercode,sp1.Amt as Amount,a.code as Code,a.serieslock as SeriesLock,a.Email as emailId,a.invexport,a.sbtype as type,ae.city as State from acm a  " &
                    "with (nolock) inner join salepurchase1 sp1 with (nolock) on (sp1.Acno=a.code) " &
                    "inner join Salepurchase1Extra Se with (nolock) on (Se.Vdt=sp1.Vdt and Se.Vtype=sp1.vtyp and Se.Vno=sp1.vno) " &
                    "left join acmextra ae with(nolock) on (a.code=ae.code and a.slcd=ae.slcd) " &
                     "where isnull(sp1.FrBr,'') <> 'Y' " &
                     "and a.slcd='CL' and sp1.trntype='SB'and sp1.status <> 'C' and isnull(a.Email,'') <>'' " &
                     "and Se.DeliverBy <> '' and a.invexport in ('E','C','Y') " &
                     pDateFilter & " order by Code"
            Else


                pDateFilter = " and Sp1.vdt>='01-Nov-2018' "
                _Command = "Select  sp1.vdt as vdt,sp1.vtyp as vtype,sp1.vno as vno," &
                    "case when sp1.GSTvno is null or sp1.GSTvno='' then convert(nvarchar(10),sp1.vno) else sp1.GSTvno end as GSTvno,a.name as custname," &
                    "a.altercode as custaltercode,sp1.Amt as Amount,a.code as Code,a.serieslock as SeriesLock,a.Email as emailId,a.invexport,a.sbtype as type,ae.city as State from acm a  " &
                    "with (nolock) inner join salepurchase1 sp1 with (nolock) on (sp1.Acno=a.code) " &
                    "left join acmextra ae with(nolock) on (a.code=ae.code and a.slcd=ae.slcd) " &
                     "where  " & mPendingFilter &
                     "  and isnull(sp1.FrBr,'') <> 'Y' " &
                     "and a.slcd='CL' and sp1.trntype='SB' and sp1.status <> 'C' and isnull(a.Email,'') <>'' and a.invexport in ('E','C','Y') " &
                     pDateFilter & " order by Code"
            End If

            ' Ordering by Code keeps each customer's invoices adjacent, which the grouping below
            ' depends on.
            lDT = gClsDA.ExecuteDataTable(_Command)
            If lDT.Rows.Count > 0 Then
                ' The loop runs one pass more than there are rows. mI indexes the row, and on the
                ' last pass mI equals the count, so only the pending group is mailed. Example:
                ' codes A, A, B; pass 2 sees B and mails A, and pass 3 mails B and exits.
                For I As Integer = 0 To lDT.Rows.Count
                    If mI = 0 Then
                        ' The first row opens the first group.
                        mGroupCode = lDT.Rows(mI)("Code").ToString

                    End If
                    ' On the extra pass there is no row at mI, so lc keeps the last row's code.
                    If lDT.Rows.Count > mI Then
                        lc = lDT.Rows(mI)("Code").ToString
                    End If
                    ' At this point mCustCode, mMailID and mAllGSTVno still hold the previous
                    ' customer's values, because they are set only further down. Moving those
                    ' assignments above this block would mail the wrong customer. mAllGSTVno is
                    ' empty until an invoice of a new group has been read.
                    If mAllGSTVno <> "" And (lc <> mGroupCode Or lDT.Rows.Count = mI) Then
                        mCol = New List(Of String)
                        lblMsg.Text = "Sending Mail... " & System.IO.Path.GetFileName(mFilename)

                        ' A file in the folder or its subfolders is attached when the text after
                        ' the last '_' of its name equals the customer code. GA-0012 for customer
                        ' C01 is written as GA_0012_C01, so files left from an earlier unsent run
                        ' for that customer go out too.
                        For Each item In System.IO.Directory.GetFiles(mPath, "*.*", IO.SearchOption.AllDirectories).Where(Function(f As String) mAttachTypes.Contains(IO.Path.GetExtension(f)))
                            Dim mLCustAlt As String = Path.GetFileNameWithoutExtension(item)
                            If (mCustCode = mLCustAlt.Substring(mLCustAlt.LastIndexOf("_") + 1).Trim) Then
                                mCol.Add(item)
                            End If
                        Next

                        ' A group with no attachment at all sends no mail, and its invoices stay
                        ' pending.
                        ' Outlook takes addresses separated by ';', while the SMTP senders take
                        ' ','.
                        If mCol.Count = 0 Then
                            mMail = False
                        ElseIf mMailType.ToLower.Trim = "outlook" Then
                            mMail = MailOutLook(mCol.ToArray, mMailID.Replace(",", ";"))
                        ElseIf mDomainName.ToString().Contains("gmail") Then
                            mMail = Mail(mCol.ToArray, mMailID.Replace(";", ","), mDomainName)
                        Else
                            mMail = SMTPMail(mCol.ToArray, mMailID.Replace(";", ","), mDomainName)
                        End If

                        ' Only a successful send removes the files and flags the invoices. On
                        ' failure both stay, and the next run selects those invoices again.
                        If mMail Then
                            '' Delete File from Folder
                            For Each item In System.IO.Directory.GetFiles(mPath, "*.*", IO.SearchOption.AllDirectories).Where(Function(f As String) (f.Contains(".txt") Or f.Contains(".csv") Or f.Contains(".xlsx")))
                                Dim mLCustAlt As String = Path.GetFileNameWithoutExtension(item)
                                If (mCustCode = mLCustAlt.Substring(mLCustAlt.LastIndexOf("_") + 1).Trim) Then
                                    File.Delete(item)
                                End If
                            Next

                            ' The invoices are found by the same number the selection gave them, the
                            ' voucher number where the GST number is empty.
                            gClsDA.InsertUpdateDeleteRecord("update salepurchase1 set FrBr='Y' where case when GSTvno is null or GSTvno='' then convert(nvarchar(10),vno) else GSTvno end in( " & mAllGSTVno.Substring(1) & ")")
                        End If
                        ' The list is cleared whether or not the mail went. It starts with a
                        ' comma, which the update above drops with Substring(1):
                        ' ,'GA-0012','GA-0013' gives 'GA-0012','GA-0013'.
                        mAllGSTVno = ""

                        ' On the extra pass there is no row at mI, so the loop stops here.
                        If mI >= lDT.Rows.Count Then
                            Exit For
                        End If
                        ' The current row opens the next group.
                        mGroupCode = lDT.Rows(mI)("Code").ToString
                    End If

                    lblMsg.Text = "Please Wait Sending Mail..."
                    lc = lDT.Rows(mI)("Code").ToString

                    '#Get Invoice No using Series
                    mValue = ""
                    ' The series mark for the voucher type is looked up with quotes doubled. With
                    ' '/' and '-' removed and the voucher number appended, mark S/-A and vno 45
                    ' give SA45.
                    _Command = "Select isnull(Smark,'') as Smark from Ldgr where Vtype = '" & lDT.Rows(mI)("vtype").ToString.Replace("'", "''") & "'"
                    lDRS = gClsDA.GetRecords(_Command)
                    If lDRS.HasRows Then
                        lDRS.Read()
                        mValue = lDRS("Smark").ToString
                        mValue = Regex.Replace(mValue, "/", "")
                        mValue = Regex.Replace(mValue, "-", "")
                    End If
                    lDRS.Close()
                    mValue = mValue & lDT.Rows(mI)("vno").ToString
                    Try
                        ' The previous invoice's scratch table is dropped first; the error raised
                        ' when it does not exist is ignored.
                        gClsDA.InsertUpdateDeleteRecord("drop table " & mTableName)

                    Catch ex As Exception

                    End Try

                    ' SELECT INTO copies this invoice's Salepurchase2 lines, matched on type, date
                    ' and number, plus a constant GSTVno column into the scratch table. This
                    ' happens just before the writer below is called.
                    _Command = "Select *," & "'" & lDT.Rows(mI)("GSTVno").ToString.Replace("'", "''") & "' as GSTVno into " & mTableName & " from Salepurchase2 where Vtype = '" & lDT.Rows(mI)("vtype").ToString.Replace("'", "''") &
                                 "' and vdt = '" & Format(lDT.Rows(mI)("vdt"), "dd-MMM-yyyy") & "' and Vno = " & lDT.Rows(mI)("vno")

                    gClsDA.InsertUpdateDeleteRecord(_Command)

                    ' Path and separator characters in the customer name become '-'. In the
                    ' company name, spaces become '-' and those characters are removed, which
                    ' leaves it unchanged on later rows.
                    mCustName = Regex.Replace(lDT.Rows(mI)("custname"), "[;/:*?<>|&'{,}]", "-")
                    mCompname = Regex.Replace(mCompname.Replace(" ", "-"), "[;/:*?<>|&'{,}]", "")

                    ' Whitespace and path characters are stripped, but commas and semicolons stay,
                    ' so a list of addresses survives.
                    mMailID = Regex.Replace(lDT.Rows(mI)("emailId").ToString, "[\/:*?<>|&'\s+]", "")

                    ' The customer code is the alternate code with whitespace removed. It names
                    ' the files and matches them for mailing, and it is the value the next flush
                    ' uses.
                    mCustCode = Regex.Replace(lDT.Rows(mI)("custaltercode").ToString, "[\s+]", "")
                    mCustType = Regex.Replace(lDT.Rows(mI)("type").ToString, "[\s+]", "")
                    mCustState = Regex.Replace(lDT.Rows(mI)("State").ToString, "[\s+]", "")

                    ' Day, month and year without separators, e.g. 05112018 for 5 Nov 2018.
                    mCustVdt = Regex.Replace(Format(lDT.Rows(mI)("vdt"), "dd-MM-yyyy"), "-", "")

                    ' Each invoice number is added quoted, with inner quotes doubled, for the IN
                    ' list of the flag update.
                    mAllGSTVno = mAllGSTVno & ",'" & lDT.Rows(mI)("GSTVno").ToString.Replace("'", "''") & "'"

                    mfName = lDT.Rows(mI)("GSTVno").ToString.Replace("-", "_") & "_" & mCustCode

                    ' invexport E gives an xlsx file, Y a txt file and C a csv file. The format
                    ' setting picks the writer, and some formats switch the extension.
                    If lDT.Rows(mI)("invexport") = "E" Then
                        'Xlsx attachment
                        mFilename = mPath & "\" & mfName & ".xlsx"
                        If File.Exists(mFilename) Then
                            File.Delete(mFilename)
                        End If
                        If mFormat.ToUpper = "FORMAT2" Or mFormat.ToUpper = "DALMELIA" Then
                            CreateExcel_DalmeliaGST(mFilename, mValue, Pic)

                        ElseIf mFormat.ToUpper = "FORMAT3" Or mFormat.ToUpper = "QUAVINIA" Then
                            CreateExcel_Quavinia(mFilename, Pic)
                        Else
                            CreateExcel(mFilename, mValue, mCustName, mCustCode, Pic, mCustType)
                        End If
                    ElseIf lDT.Rows(mI)("invexport") = "Y" Then
                        'txt file
                        mFilename = mPath & "\" & mfName & ".txt"
                        If File.Exists(mFilename) Then
                            File.Delete(mFilename)
                        End If
                        ' FORMAT2, and ALNODOR or CALVEVEX below, write csv even though invexport
                        ' is Y, so the txt name is replaced before the writer runs.
                        If mFormat.ToUpper = "FORMAT2" Then
                            mFilename = mPath & "\" & mfName & ".csv"
                            If File.Exists(mFilename) Then
                                File.Delete(mFilename)
                            End If
                            CreateCSV_Quavinia(mFilename, Pic)
                        ElseIf mFormat.ToUpper = "DALMELIA" Then
                            CreateText_DalmeliaGST(mFilename, mValue, Pic)
                        ElseIf mFormat.ToUpper = "QUAVINIA" Or mFormat.ToUpper = "FORMAT3" Then
                            CreateText_Quavinia(mFilename, Pic)
                        ElseIf mFormat.ToUpper = "ALNODOR" Or mFormat.ToUpper = "CALVEVEX" Then
                            mFilename = mPath & "\" & mfName & ".csv"
                            If File.Exists(mFilename) Then
                                File.Delete(mFilename)
                            End If
                            CreateCSV_BradelixFinal(mFilename, mValue, Pic)
                        Else
                            CreateText(mFilename, mValue, mCustName, mCustCode, Pic, mCustType)
                        End If
                    Else
                        mFilename = mPath & "\" & mfName & ".csv"
                        If File.Exists(mFilename) Then
                            File.Delete(mFilename)
                        End If
                        If mFormat.ToUpper = "FORMAT2" Or mFormat.ToUpper = "DALMELIA" Then
                            CreateCSV_DalmeliaGST(mFilename, mValue, Pic)

                        ElseIf mFormat.ToUpper = "FORMAT3" Or mFormat.ToUpper = "QUAVINIA" Then
                            CreateCSV_Quavinia(mFilename, Pic)
                        ElseIf mFormat.ToUpper = "ALNODOR" Or mFormat.ToUpper = "CALVEVEX" Or mFormat.ToUpper = "IXTALIN" Then
                            mFilename = mPath & "\" & mfName & ".csv"
                            If File.Exists(mFilename) Then
                                File.Delete(mFilename)
                            End If
                            CreateCSV_AlnodorAICOD(mFilename, mValue, lSupp_code, mCustName, mCustCode, Pic, mCustType, mCustState, mCustVdt)
                        Else
                            CreateCSV(mFilename, mValue, lSupp_code, mCustName, mCustCode, Pic, mCustType)
                        End If
                    End If
                    mI = mI + 1
                Next
            End If

        Catch ex As Exception
            ' The log records the file and address being handled when the failure happened.
            CreateTextFile("ErrlogExportInv_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mFilename & vbCrLf & mMailID & vbCrLf & ex.Message)
            ' A failure is retried once; one that persists ends this run, and the next tick starts
            ' again.
            If Not lRetried Then
                lRetried = True
                GoTo RetryExport
            End If
        Finally
            ' Finally also runs when the Catch jumps back to RetryExport. So before a retry the
            ' scratch table is dropped and the DataTable is disposed, and the retry recreates
            ' both.
            mFilename = ""
            Try
                gClsDA.InsertUpdateDeleteRecord("drop table " & mTableName)

            Catch ex As Exception

            End Try
            mTableName = ""
            lDT.Dispose()
            lblMsg.Text = "Please Wait Sending Mail ..."
        End Try
    End Sub

    ''' <summary>
    ''' Sends one message through a late-bound Outlook COM instance, with all given files attached
    ''' and any cc addresses added. It returns True only after Send returns. It returns False when
    ''' the address fails validation or any step throws, and each of those cases writes a log file.
    ''' </summary>
    Public Function MailOutLook(ByVal lFileName() As String, ByVal lReceiver As String) As Boolean
        Dim mailOk As Boolean
        Dim OutlookMessage, Outlook
        Dim sAttachmentFile As String
        Dim lStr = ""

        Try
            If ValidateEmailAddress(lReceiver) Then
                Outlook = CreateObject("Outlook.Application")
                ' Item type 0 is an Outlook mail item.
                OutlookMessage = Outlook.CreateItem(0)
                OutlookMessage.To = lReceiver.Replace(",", ";")
                If mccEmail.Trim <> "" Then
                    ' The cc list is written back to mccEmail with ';' separators, so the change
                    ' persists for later sends.
                    mccEmail = mccEmail.Replace(",", ";")
                    OutlookMessage.Cc = mccEmail
                End If
                OutlookMessage.Subject = "Invoice From " & mCompname
                OutlookMessage.Body = "Please find attachment..."

                For Each sAttachmentFile In lFileName
                    lStr = lStr & Path.GetFileName(sAttachmentFile) & vbCrLf
                    OutlookMessage.Attachments.Add(sAttachmentFile)
                Next
                OutlookMessage.Send()

                OutlookMessage = Nothing
                Outlook = Nothing
                mailOk = True

            Else
                ' mFilename names the attachment of this customer's last invoice, so the log
                ' name points to that invoice. The log lists the attachments that were not sent.
                lStr = String.Concat(lFileName.Select(Function(f) Path.GetFileName(f) & vbCrLf))
                CreateTextFile("Errlog_" & Path.GetFileNameWithoutExtension(mFilename) & ".txt", "Invalid Mail ID." & vbCrLf & lStr & lReceiver)
                mailOk = False
            End If

        Catch ex As Exception
            mailOk = False
            ' Any COM or send error is logged under a timestamped name, and the caller treats the
            ' group as not sent.
            CreateTextFile("ErrlogOutMail_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", ex.Message)
        End Try

        Return mailOk

    End Function

    Private Sub btnSend_Click(sender As Object, e As EventArgs)
        Dim filePath As String = Application.StartupPath & "\testNote.txt"

        Try

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

End Class
