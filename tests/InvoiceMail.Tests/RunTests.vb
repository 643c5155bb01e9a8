''' <summary>
''' Whole runs, as the program joins them: its start (frmInvoiceMail_Load) with the settings files
''' beside it, then Timer_Tick, which runs ExportInvoice and mails what it picks.
''' </summary>
Public Class RunTests
    Implements IDisposable
    ''' <summary>
    ''' Postfix delivers local mail into this folder, which Mails scans together with mOutbox.
    ''' </summary>
    Private Const Maildir As String = "/root/Maildir/new"
    ' A digit and letters: ExportInvoice strips some punctuation from the company name, and keeps these.
    Private ReadOnly mCompany As String = "Co2" & String.Concat(Guid.NewGuid.ToString("N").Take(10).Select(Function(c) ChrW(AscW("a"c) + Convert.ToInt32(c.ToString, 16))))
    Private ReadOnly mAttach As String = Path.Combine(Here, "AttachFile")
    Private ReadOnly mOutbox As String = Path.Combine(Here, "Outbox")

    ''' <summary>
    ''' mCompany is unique to each instance and goes into the subject "Invoice From …", so Mails
    ''' only counts this test's messages.
    ''' </summary>
    Public Sub New()
        Database.Connect()
        SeedMasters()
        Exec("update control set compname1 = '" & mCompany & "'")
        ' Ldgr maps the series SB to a mark, which the Dorbenix test reads.
        Exec("insert into Ldgr values ('SB', 'S/B-')")
        ' Customers 101 and 102 differ in the invexport column ('C' and 'Y'), and their mails
        ' carry .csv and .txt attachments respectively.
        Exec("insert into acm values (101, 'CL', 'C101', 'City Chemists', 1, 30, 'GSTIN-C', '', 'orders@citychem.localhost', 'C', '1')")
        Exec("insert into acm values (102, 'CL', 'C102', 'Town Medicals', 1, 15, 'GSTIN-D', '', 'buyer@town-med2.localhost', 'Y', '1')")
        ' These folders are deleted so that the checks on attachments and logs only see this run.
        For Each lDir As String In {mAttach, mOutbox, Path.Combine(Here, "ErrLog")}
            If Directory.Exists(lDir) Then Directory.Delete(lDir, True)
        Next
        ' Both addresses must show in every mail's Cc header.
        File.WriteAllLines(Path.Combine(Here, "Email_IdCC.txt"), {"cc1@localhost", "cc2@localhost"})
    End Sub

    ''' <summary>
    ''' Every form a test starts is kept here, so that Dispose can remove all their tray icons.
    ''' </summary>
    Private ReadOnly mForms As New List(Of frmInvoiceMail)

    Public Sub Dispose() Implements IDisposable.Dispose
        mForms.ForEach(AddressOf RemoveTrayIcon)
    End Sub

    ''' <summary>An invoice of today for lAcno that the plain rule picks (NOP 1), then lSet applied to it.</summary>
    Private Sub Invoice(ByVal lVno As Integer, ByVal lAcno As Integer, Optional ByVal lSet As String = "")
        ' The GST number is 'SB-000' followed by lVno, so the names SB_000N_… hold only for
        ' single-digit voucher numbers.
        Exec("insert into salepurchase1 values ('" & Format(Today, "dd-MMM-yyyy") & "', 'SB', " & lVno & ", 'SB-000" & lVno & "', " & lAcno & ", 100, '', 'SB', 'A', 0, 0, 1, 0)")
        ' lSet runs after the insert, so it overrides the defaults, such as the date or NOP.
        If lSet <> "" Then Exec("update salepurchase1 set " & lSet & " where vno = " & lVno)
        SeedLines(lVno, Format(Today, "dd-MMM-yyyy"), lAcno)
        ' The lines take their date from the header, so a date changed by lSet reaches
        ' Salepurchase2 too.
        Exec("update Salepurchase2 set Vdt = (select vdt from salepurchase1 where vno = " & lVno & ") where Vno = " & lVno)
    End Sub

    ''' <summary>Starts the form as the program does, with these settings, and runs one tick (or clicks Upload).</summary>
    Private Function Run(ByVal lHost As String, ByVal lFormat As String, ByVal lMailType As String, Optional ByVal lByUpload As Boolean = False) As frmInvoiceMail
        WriteSettings(lHost, lFormat, lMailType)
        Dim lForm As New frmInvoiceMail
        mForms.Add(lForm)
        ' The Load handler is called directly with the form as sender; the timer is stopped right
        ' after, so only the explicit tick or click below runs.
        Invoke(lForm, "frmInvoiceMail_Load", lForm, EventArgs.Empty)
        lForm.Timer.Stop()
        If lByUpload Then Invoke(lForm, "btnUpload_Click", lForm.btnUpload, EventArgs.Empty) Else Tick(lForm)
        Return lForm
    End Function

    Private Sub Tick(ByVal lForm As frmInvoiceMail)
        ' Stopping the timer before and after the handler keeps any restart inside Timer_Tick from
        ' firing a second tick on its own.
        lForm.Timer.Stop()
        Invoke(lForm, "Timer_Tick", lForm.Timer, EventArgs.Empty)
        lForm.Timer.Stop()
    End Sub

    Private Function Sent() As String
        ' A mailed invoice gets FrBr 'Y', so this lists the sent voucher numbers in order, e.g.
        ' "1,2,3,4".
        Return String.Join(",", gClsDA.ExecuteDataTable("select vno from salepurchase1 where isnull(FrBr, '') = 'Y' order by vno").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Function

    ''' <summary>
    ''' This run's mails, once lCount have come or lSeconds have passed. The copies that postfix
    ''' delivers for the To and each CC address differ only in their headers: one is kept.
    ''' </summary>
    Private Function Mails(ByVal lCount As Integer, Optional ByVal lSeconds As Integer = 30) As String()
        Dim lUntil As Date = Now.AddSeconds(lSeconds)
        Do
            ' Grouping on the text from "Subject:" onward keeps one copy of each message, since
            ' the To and CC copies differ only above it.
            Dim lFound As String() = {Maildir, mOutbox}.Where(AddressOf Directory.Exists).SelectMany(AddressOf Directory.GetFiles).
                Select(AddressOf File.ReadAllText).Where(Function(m) m.Contains("Subject: Invoice From " & mCompany)).
                GroupBy(Function(m) m.Substring(m.IndexOf("Subject:"))).Select(Function(g) g.First).ToArray
            ' The folders are always scanned once, so lSeconds 0 reads what is already there
            ' without waiting.
            If lFound.Length >= lCount OrElse Now > lUntil Then Return lFound
            Threading.Thread.Sleep(200)
        Loop
    End Function

    <Theory>
    <InlineData("gmail.localhost", "smtp", False)>
    <InlineData("localhost", "smtp", False)>
    <InlineData("localhost", "outlook", True)>
    Public Sub EachCustomerIsMailedItsOwnAttachmentsOnce(ByVal lHost As String, ByVal lMailType As String, ByVal lByUpload As Boolean)
        Invoice(1, 101)
        Invoice(2, 102)
        Invoice(3, 101)
        ' Invoice 4 has no GST number, so its attachment is named after the voucher number 4.
        Invoice(4, 102, "GSTvno = ''")
        Dim lForm As frmInvoiceMail = Run(lHost, "", lMailType, lByUpload)
        Dim lMails As String() = Mails(2)
        Assert.Equal(2, lMails.Length)
        Dim lCity As String = Assert.Single(lMails, Function(m) m.Contains("orders@citychem.localhost"))
        Dim lTown As String = Assert.Single(lMails, Function(m) m.Contains("buyer@town-med2.localhost"))
        Assert.Contains("SB_0001_C101.csv", lCity)
        Assert.Contains("SB_0003_C101.csv", lCity)
        Assert.DoesNotContain("C102", lCity)
        Assert.Contains("SB_0002_C102.txt", lTown)
        ' Without a GST number the voucher number stands in for it, in the name and the mark alike.
        Assert.Contains("4_C102.txt", lTown)
        Assert.All(lMails, Sub(m) Assert.Matches("(?i)\nCc:[^:]*cc1@localhost[^:]*cc2@localhost", m))
        ' The attachments are removed once they are sent.
        Assert.Empty(Directory.GetFiles(mAttach))
        Assert.Equal("1,2,3,4", Sent())
        ' A second tick must send nothing new: after a full 3 seconds there are still only two
        ' mails.
        Tick(lForm)
        Assert.Equal(2, Mails(3, 3).Length)
    End Sub

    <Fact>
    Public Sub AnInvoiceWithoutAttachmentNeitherStopsTheRunNorIsMailedWithAnotherCustomer()
        Invoice(1, 101)
        Invoice(2, 101)
        Invoice(3, 102)
        ' Invoices 2 and 3 are left with no quantity, so only invoice 1 yields an attachment.
        Exec("update Salepurchase2 set Qty = 0 where Vno > 1")
        Run("localhost", "", "smtp")
        Dim lMail As String = Assert.Single(Mails(2, 5))
        Assert.Contains("orders@citychem.localhost", lMail)
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(lMail, "filename=").Count)
        Assert.Contains("SB_0001_C101.csv", lMail)
        ' Invoice 2 is still marked sent, but invoice 3 of customer 102 is not, and no export
        ' error is logged.
        Assert.Equal("1,2", Sent())
        Assert.Empty(Directory.GetFiles(Path.Combine(Here, "ErrLog"), "ErrlogExportInv*"))
    End Sub

    <Fact>
    Public Sub AnErrorThatPersistsEndsTheRunWithItsInvoicesPending()
        ' A null customer name makes the export fail every time, so the run ends with nothing sent
        ' and nothing marked.
        Exec("update acm set name = null where code = 101")
        Invoice(1, 101)
        Run("localhost", "", "smtp")
        Assert.NotEmpty(Directory.GetFiles(Path.Combine(Here, "ErrLog"), "ErrlogExportInv*"))
        Assert.Equal("", Sent())
        Assert.Empty(Mails(1, 0))
    End Sub

    <Theory>
    <InlineData("", "Y", ".txt", "|100ML|")>
    <InlineData("", "C", ".csv", ",SUP9,103.00,")>
    <InlineData("FORMAT2", "Y", ".csv", "CNick,Vendor,")>
    <InlineData("CALVEVEX", "Y", ".csv", "billno,billdate,")>
    <InlineData("ALNODOR", "C", ".csv", "H,1.0,SB7,")>
    <InlineData("DALMELIA", "E", ".xlsx", "PK")>
    Public Sub RejectedAddressSendsNothingAndKeepsTheLayoutsAttachment(ByVal lFormat As String, ByVal lInvexport As String, ByVal lExt As String, ByVal lText As String)
        ' The address in parentheses is rejected; invexport chooses the layout under the default
        ' rules.
        Exec("update acm set Email = '(nobody@nowhere.localhost)', invexport = '" & lInvexport & "' where code = 101")
        ' SUPPCODEFORCSV supplies the supplier code 9; the Replace turns the expected ",SUP9,"
        ' into ",9,", and the other cases are left unchanged.
        Exec("insert into modulename values ('SUPPCODEFORCSV', '', 9, 0)")
        Exec("update Item set pack = '100ML'")
        Invoice(7, 101)
        Run("localhost", lFormat, "outlook")
        ' "PK" is the opening of the zip container that an .xlsx file is.
        Assert.Contains(lText.Replace("SUP9", "9"), File.ReadAllText(Path.Combine(mAttach, "SB_0007_C101" & lExt)))
        Assert.Contains("Invalid Mail ID.", File.ReadAllText(Path.Combine(Here, "ErrLog", "Errlog_SB_0007_C101.txt")))
        Assert.Equal("", Sent())
        Assert.Empty(Mails(1, 0))
    End Sub

    <Fact>
    Public Sub DorbenixPacksFromPicAndTheSeriesMarkComesFromLdgr()
        ' The malformed address stops the mail, so the attachment stays in AttachFile where it can
        ' be read.
        Exec("update acm set Email = 'nobody-at-nowhere' where code = 101")
        Exec("insert into modulename values ('DORBENIX', '', 0, 0)")
        Invoice(7, 101)
        Run("localhost", "ALNODOR", "outlook")
        Dim lLines As String() = File.ReadAllLines(Path.Combine(mAttach, "SB_0007_C101.csv"))
        ' The header carries today's date as ddMMyyyy.
        Assert.StartsWith("H,1.0,SB7," & Format(Today, "ddMMyyyy") & ",,,,,,,,,,Pune ,,", lLines(0))
        ' Under DORBENIX the pack reads "1 BTL", where i.pack gives 100ML.
        Assert.Contains(",1 BTL,", lLines(1))
    End Sub

    ''' <summary>Invoices 1 and 2 of customer 101, each with lSet applied; which of them the run mails.</summary>
    Private Function SentOf(ByVal lFormat As String, ByVal lSet1 As String, ByVal lSet2 As String) As String
        Invoice(1, 101, lSet1)
        Invoice(2, 101, lSet2)
        Run("localhost", lFormat, "outlook")
        Return Sent()
    End Function

    <Theory>
    <InlineData("", "vdt = '01-Nov-2018'", "NOP = 0")>
    <InlineData("CALVEVEX", "NOP = 0, Nom = 0", "Nom = -1")>
    <InlineData("IXTALIN", "NOP = 0, WsDrCode = 1", "WsDrCode = 0")>
    Public Sub FormatRulePicksPendingSalesInvoices(ByVal lFormat As String, ByVal lSet1 As String, ByVal lSet2 As String)
        ' Invoices 3 to 6 each fail one rule: a date before 01-Nov-2018, status C, type SR, or
        ' already marked sent.
        Invoice(3, 101, "vdt = '31-Oct-2018'")
        Invoice(4, 101, "status = 'C'")
        Invoice(5, 101, "trntype = 'SR'")
        Invoice(6, 101, "FrBr = 'Y'")
        ' Nom 0 and WsDrCode 1 let the CALVEVEX and IXTALIN rules pass invoices 3 to 6, so only
        ' the field each one was given keeps it out.
        Exec("update salepurchase1 set Nom = 0, WsDrCode = 1 where vno > 2")
        ' Invoice 6 was already marked, so "1,6" means that only invoice 1 is sent.
        Assert.Equal("1,6", SentOf(lFormat, lSet1, lSet2))
    End Sub

    <Fact>
    Public Sub MailStageTakesInvoicesSinceApril2018WhateverTheirFlags()
        ' With INVTK, invoice 1 is picked although its NOP is 0, because it is dated 01-Apr-2018;
        ' invoice 2, dated 31-Mar-2018, is not.
        Exec("insert into modulename values ('INVTK', '', 0, 1)")
        Assert.Equal("1", SentOf("", "NOP = 0, vdt = '01-Apr-2018'", "vdt = '31-Mar-2018'"))
    End Sub

    <Theory>
    <InlineData("", "DO")>
    <InlineData("QUAVINIA", "OP")>
    Public Sub BillTrackMarkerTakesInvoicesFromItsSerial(ByVal lFormat As String, ByVal lMarker As String)
        ' With the marker's serial at 5, an invoice with Synctag 5 is picked and one with Synctag
        ' 4 is not, even with NOP 0.
        Exec("insert into billtrackmst values ('" & lMarker & "', 5)")
        Assert.Equal("1", SentOf(lFormat, "NOP = 0, Synctag = 5", "Synctag = 4"))
    End Sub

    <Fact>
    Public Sub CalradorTakesTodaysInvoicesWithADeliverer()
        Exec("insert into modulename values ('TRADENAME', 'CALRADOR', 0, 0)")
        ' Only invoices with a Salepurchase1Extra row of today count: invoice 1 has one, invoice 2
        ' has none, and invoice 3's row is from yesterday.
        Exec("insert into Salepurchase1Extra values ('" & Format(Today, "dd-MMM-yyyy") & "', 'SB', 1, 'Ravi')")
        Exec("insert into Salepurchase1Extra values ('" & Format(Today.AddDays(-1), "dd-MMM-yyyy") & "', 'SB', 3, 'Ravi')")
        Invoice(3, 101, "vdt = '" & Format(Today.AddDays(-1), "dd-MMM-yyyy") & "'")
        Assert.Equal("1", SentOf("", "", ""))
    End Sub
End Class
