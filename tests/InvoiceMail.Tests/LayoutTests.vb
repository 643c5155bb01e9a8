' Checks each attachment writer of frmInvoiceMail by calling it through reflection against a work
' table built from one seeded invoice, then reading the written file back. The constructor seeds
' the masters, customer 101 and invoice 7's lines, and copies those lines into the work table with
' a GSTVno of 'SB-0007'. It then sets the form's private fields that the writers read: table,
' company, GSTIN, branch and log folder. Lines and Sheet pass the target path first and the test's
' arguments after it. xUnit builds a new instance for each test, so every test starts from this
' freshly seeded state.
Imports ClosedXML.Excel

''' <summary>Each attachment layout, written from the work table that ExportInvoice fills for invoice SB-0007.</summary>
Public Class LayoutTests
    Implements IDisposable
    Private Const WorkTable As String = "zzAutoMailInvTest"
    Private ReadOnly mForm As New frmInvoiceMail
    Private ReadOnly mFile As String

    Public Sub New()
        ' The timer is turned off so that no tick starts a run on the shared database while a
        ' writer is being called.
        mForm.Timer.Enabled = False
        Database.Connect()
        SeedMasters()
        Exec("insert into acm values (101, 'CL', 'C101', 'City Chemists', 1, 30, 'GSTIN-C', '', 'a@b.com', 'C', '1')")
        SeedLines(7, "16-Dec-2026", 101)
        ' The drop fails when the table is absent; that error is swallowed because the select-into
        ' below needs the name to be free.
        Try
            Exec("drop table " & WorkTable)
        Catch ex As SqlClient.SqlException
        End Try
        ' Select-into creates the work table with every Salepurchase2 column of voucher 7, plus
        ' the GSTVno column whose value the writers print as the bill number.
        Exec("select *, 'SB-0007' as GSTVno into " & WorkTable & " from Salepurchase2 where Vno = 7")
        ' The writers query this table by name; FailingStatementLeavesItsSqlInTheLayoutsErrlog
        ' swaps it for a missing one.
        SetField(mForm, "mTableName", WorkTable)
        SetField(mForm, "mCompname", "Test Co")
        SetField(mForm, "mGstin", "GSTIN-T")
        SetField(mForm, "mBranch", "BR9")
        ' Writers log their failures into mDir, which the failing-statement test reads back as
        ' Here\ErrLog.
        SetField(mForm, "mDir", Directory.CreateDirectory(Path.Combine(Here, "ErrLog")).FullName)
        ' mFile has no extension: Lines and Sheet append .csv, .txt or .xlsx to it.
        mFile = Path.Combine(Directory.CreateDirectory(Path.Combine(Here, "AttachFile")).FullName, "SB_0007_C101")
        ' Clearing the old attachments and logs means that the assertions on files and log text
        ' only see what this test wrote.
        For Each lOld As String In Directory.GetFiles(Path.GetDirectoryName(mFile)).Concat(Directory.GetFiles(Path.Combine(Here, "ErrLog")))
            File.Delete(lOld)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveTrayIcon(mForm)
    End Sub

    ''' <summary>Runs the writer on a new file and returns its lines, each split into fields at lSeparator.</summary>
    Private Function Lines(ByVal lExt As String, ByVal lSeparator As Char, ByVal lWriter As String, ParamArray lArgs As Object()) As String()()
        ' The old file is removed first, so a writer that writes nothing makes the parser throw
        ' instead of reading an earlier file.
        File.Delete(mFile & lExt)
        Invoke(mForm, lWriter, New Object() {mFile & lExt}.Concat(lArgs).ToArray)
        Dim lLines As New List(Of String())
        ' TrimWhiteSpace off keeps leading spaces such as " BILL NO."; quoted fields are on by
        ' default, so a quoted "Acme, Labs" stays one field.
        Using lParser As New FileIO.TextFieldParser(mFile & lExt) With {.Delimiters = {lSeparator}, .TrimWhiteSpace = False}
            While Not lParser.EndOfData
                lLines.Add(lParser.ReadFields)
            End While
        End Using
        Return lLines.ToArray
    End Function

    Private Function Sheet(ByVal lWriter As String, ParamArray lArgs As Object()) As IXLWorksheet
        ' This does not delete the old file, so it relies on the writer replacing any earlier
        ' workbook.
        Invoke(mForm, lWriter, New Object() {mFile & ".xlsx"}.Concat(lArgs).ToArray)
        Return New XLWorkbook(mFile & ".xlsx").Worksheet(1)
    End Function

    <Fact>
    Public Sub CreateCSV()
        Dim lRows = Lines(".csv", ","c, "CreateCSV", "SB7", "SUP1", "City Chemists", "C101", "i.pack", "4")
        Assert.Equal(2, lRows.Length)
        ' The leading spaces in the header names are part of this layout.
        Assert.Equal({"SUPPLIER", " BILL NO.", " DATE"}, lRows(0).Take(3))
        Dim lRow As String() = lRows(1)
        ' The invoice date 16-Dec-2026 comes out as 16/12/2026, and the expiry stays in its short
        ' 05/26 form.
        Assert.Equal({"City Chemists", "SB-0007", "16/12/2026", "Acme Labs", "10", "BC10", "O`Brien Syrup", "100ML", "B7-1", "05/26"}, lRow.Take(10))
        ' Val compares the quantity as a number, whatever decimals the writer prints.
        Assert.Equal(2, Val(lRow(10)))
        Assert.Equal({"40.00", "45.50"}, {lRow(13), lRow(14)})
        ' The date appears again at fields 28 to 30, split into day, month and year.
        Assert.Equal({"C101", "16", "12", "2026", "1", "05", "26", "SUP1", "103.00"}, lRow.Skip(25).Take(9))
        ' Skip without Take runs to the end of the row, so the row must have exactly 38 fields.
        Assert.Equal({"3004", "6.00", "6.00", "0"}, lRow.Skip(34))
    End Sub

    <Fact>
    Public Sub CreateText()
        Dim lRows = Lines(".txt", "|"c, "CreateText", "SB7", "City Chemists", "C101", "i.pic", "1")
        ' The text layout has no header row, so the single line is the invoice line.
        Dim lRow As String() = Assert.Single(lRows)
        Assert.Equal({"", "City Chemists", "SB-0007", "16/12/2026"}, lRow.Take(4))
        ' Called with "i.pic", the pack reads "1 BTL", where "i.pack" gives 100ML.
        Assert.Equal("1 BTL", lRow(8))
        Assert.Equal({"45.50", "45.50"}, {lRow(14), lRow(15)})
        ' The row ends after these five fields, which makes 31 in all.
        Assert.Equal({"E10", "3004", "6.00", "6.00", "0"}, lRow.Skip(26))
    End Sub

    <Fact>
    Public Sub CreateExcel()
        Dim lSheet As IXLWorksheet = Sheet("CreateExcel", "SB7", "City Chemists", "C101", "i.pack", "1")
        Assert.Equal({"SUPPLIER", "EXPIRY", "IGST"}, {lSheet.Cell("A1").GetString, lSheet.Cell("J1").GetString, lSheet.Cell("AC1").GetString})
        Assert.True(lSheet.Cell("A1").Style.Font.Bold)
        Assert.Equal("City Chemists", lSheet.Cell("A2").GetString)
        Assert.Equal("05/26", lSheet.Cell("J2").GetString)
        Assert.Equal(2.0, lSheet.Cell("K2").GetDouble)
        Assert.Equal(6.0, lSheet.Cell("AA2").GetDouble)
        ' One invoice line gives one data row, so row 3 stays empty.
        Assert.True(lSheet.Cell("A3").IsEmpty)
    End Sub

    ''' <summary>
    ''' Three writers must produce this same row. The expiry 05/26 becomes 01-05-2026, the first day
    ''' of that month, and the batch shows as B7 rather than B7-1.
    ''' </summary>
    Private Sub AssertDalmelia(ByVal lRow As String())
        Assert.Equal({"SB-0007", "16/12/2026", "1", "BC10", "O`Brien Syrup", "100ML", "ACME", "Acme Labs", "B7", "01-05-2026", "45.50", "60.00", "91.00", "2.00", "0.00", "2.00"}, lRow.Take(16))
        Assert.Equal("103.00", lRow(21))
        ' Ending on an empty field, the row has 36 fields, which matches ewbno sitting in column
        ' AJ of the Excel form.
        Assert.Equal({"3004", "GSTIN-T", ""}, lRow.Skip(33))
    End Sub

    <Fact>
    Public Sub CreateCSV_DalmeliaGST()
        Dim lRows = Lines(".csv", ","c, "CreateCSV_DalmeliaGST", "SB7", "i.pack")
        Assert.Equal(2, lRows.Length)
        Assert.Equal({"billno", "billdate", "srno", "itemcode"}, lRows(0).Take(4))
        AssertDalmelia(lRows(1))
    End Sub

    <Fact>
    Public Sub CreateText_DalmeliaGST()
        AssertDalmelia(Assert.Single(Lines(".txt", "|"c, "CreateText_DalmeliaGST", "SB7", "i.pack")))
    End Sub

    <Fact>
    Public Sub CreateCSV_BradelixFinal()
        Dim lRows = Lines(".csv", ","c, "CreateCSV_BradelixFinal", "SB7", "i.pack")
        Assert.Equal("billno", lRows(0)(0))
        AssertDalmelia(lRows(1))
    End Sub

    <Fact>
    Public Sub CreateExcel_DalmeliaGST()
        Dim lSheet As IXLWorksheet = Sheet("CreateExcel_DalmeliaGST", "SB7", "i.pack")
        Assert.Equal({"billno", "ewbno"}, {lSheet.Cell("A1").GetString, lSheet.Cell("AJ1").GetString})
        ' The workbook holds the reformatted expiry as text, while M2 and V2 hold numbers.
        Assert.Equal("01-05-2026", lSheet.Cell("J2").GetString)
        Assert.Equal(91.0, lSheet.Cell("M2").GetDouble)
        Assert.Equal(103.0, lSheet.Cell("V2").GetDouble)
    End Sub

    ''' <summary>
    ''' The Quavinia layout takes the customer's address fields and the form's company name ("Test
    ''' Co" from mCompname).
    ''' </summary>
    Private Sub AssertQuavinia(ByVal lRow As String())
        Assert.Equal({"RALLEVIO", "Test Co", "C101", "City Chemists", "North", "Pune", "411001", "SB-0007", "16/12/2026"}, lRow.Take(9))
        Assert.Equal("103.00", lRow(20))
        Assert.Equal({"BC10", "O`Brien Syrup", "100ML", "SALE", "", "B7-1", "01-05-2026", "2", "0", "2.00"}, lRow.Skip(24).Take(10))
        Assert.Equal({"A", "R1"}, lRow.Skip(48).Take(2))
        Assert.Equal("AC01", lRow(69))
    End Sub

    <Fact>
    Public Sub CreateCSV_Quavinia()
        Dim lRows = Lines(".csv", ","c, "CreateCSV_Quavinia", "i.pack")
        ' The header has 70 names, and MCode is the last one (index 69), which AssertQuavinia
        ' checks the row against.
        Assert.Equal(70, lRows(0).Length)
        Assert.Equal({"CNick", "MCode"}, {lRows(0)(0), lRows(0)(69)})
        AssertQuavinia(lRows(1))
    End Sub

    <Fact>
    Public Sub CreateText_Quavinia()
        AssertQuavinia(Assert.Single(Lines(".txt", "|"c, "CreateText_Quavinia", "i.pack")))
    End Sub

    <Fact>
    Public Sub CreateCSV_AlnodorAICOD()
        Dim lRows = Lines(".csv", ","c, "CreateCSV_AlnodorAICOD", "SB7", "SUP1", "City Chemists", "C101", "i.pack", "1", "Pune", "16122026")
        ' Joining the header back compares the whole line, including its empty fields and the
        ' trailing space in "Pune ".
        Assert.Equal("H,1.0,SB7,16122026,,,,,,,,,,Pune ,,", String.Join(",", lRows(0)))
        Dim lRow As String() = lRows(1)
        ' This layout writes the expiry as 01052026, with no separators.
        Assert.Equal({"T", "BR9", "Test Co", "UPC10", "10", "O`Brien Syrup", "100ML", "Acme Labs", "B7-1", "01052026", "40.00", "45.50", "60.00", "", ""}, lRow.Take(15))
        Assert.Equal(2, Val(lRow(15)))
        Assert.Equal({"6.00", "5.46", "0", "0", "6.00", "5.46", "", "", "3004"}, lRow.Skip(22))
    End Sub

    <Fact>
    Public Sub CreateCSV_Alnodor()
        ' With SGST changed to 4.00 while CGST stays 5.46, the row must take each tax from its own
        ' column.
        Exec("update " & WorkTable & " set SGSTAmt = 4.00")
        Dim lRows = Lines(".csv", ","c, "CreateCSV_Alnodor", "SB7", "SUP1", "City Chemists", "C101", "i.pack", "1")
        ' Columns are found by their trimmed header names, so this test holds whatever order the
        ' layout uses.
        Dim lHeader As List(Of String) = lRows(0).Select(Function(h) h.Trim).ToList
        Assert.Equal(lHeader.Count, lRows(1).Length)
        Assert.Equal({"103.00", "3004", "5.46", "4.00", "01-05-2026", "0"}, {"INV.AMT", "HSNCode", "CGSTAmt", "SGSTAmt", "EXPDT", "CUSTORDNO"}.Select(Function(h) lRows(1)(lHeader.IndexOf(h))))
    End Sub

    <Fact>
    Public Sub AnEmptyExpiryGivesAnEmptyExpiryDate()
        ' With a blank expiry, each layout below must leave its expiry field empty: index 9, 30 or
        ' 41, or cell J2.
        Exec("update " & WorkTable & " set Expiry = ''")
        Assert.Equal("", Lines(".csv", ","c, "CreateCSV_DalmeliaGST", "SB7", "i.pack")(1)(9))
        Assert.Equal("", Lines(".txt", "|"c, "CreateText_DalmeliaGST", "SB7", "i.pack")(0)(9))
        Assert.Equal("", Lines(".csv", ","c, "CreateCSV_BradelixFinal", "SB7", "i.pack")(1)(9))
        Assert.Equal("", Sheet("CreateExcel_DalmeliaGST", "SB7", "i.pack").Cell("J2").GetString)
        Assert.Equal("", Lines(".csv", ","c, "CreateCSV_Quavinia", "i.pack")(1)(30))
        Assert.Equal("", Lines(".txt", "|"c, "CreateText_Quavinia", "i.pack")(0)(30))
        Assert.Equal("", Lines(".csv", ","c, "CreateCSV_Alnodor", "SB7", "SUP1", "City Chemists", "C101", "i.pack", "1")(1)(41))
    End Sub

    <Fact>
    Public Sub CommasInNamesStayInsideTheirFields()
        ' Commas are put into item, pack, company and customer names; each CSV writer must quote
        ' them so the fields still line up.
        Exec("update Item set Name = 'Syrup, Cherry', pack = '100ML, PET'")
        Exec("update Company set Name = 'Acme, Labs'")
        Exec("update acm set Name = 'City, Chemists'")
        Dim lRows = Lines(".csv", ","c, "CreateCSV", "SB7", "SUP1", "City Chemists", "C101", "i.pack", "4")
        Assert.Equal({"Acme, Labs", "10", "BC10", "Syrup, Cherry", "100ML, PET", "B7-1"}, lRows(1).Skip(3).Take(6))
        lRows = Lines(".csv", ","c, "CreateCSV_BradelixFinal", "SB7", "i.pack")
        Assert.Equal({"Syrup, Cherry", "100ML, PET", "ACME", "Acme, Labs", "B7"}, lRows(1).Skip(4).Take(5))
        ' Equal header and row lengths show that no comma split a field.
        Assert.Equal(lRows(0).Length, lRows(1).Length)
        lRows = Lines(".csv", ","c, "CreateCSV_DalmeliaGST", "SB7", "i.pack")
        Assert.Equal({"Syrup, Cherry", "100ML, PET", "ACME", "Acme, Labs", "B7"}, lRows(1).Skip(4).Take(5))
        lRows = Lines(".csv", ","c, "CreateCSV_Quavinia", "i.pack")
        Assert.Equal({"City, Chemists", "North"}, lRows(1).Skip(3).Take(2))
        Assert.Equal({"Acme, Labs", "BC10", "Syrup, Cherry", "100ML, PET", "SALE"}, lRows(1).Skip(23).Take(5))
        Assert.Equal(lRows(0).Length, lRows(1).Length)
        lRows = Lines(".csv", ","c, "CreateCSV_AlnodorAICOD", "SB7", "SUP1", "City Chemists", "C101", "i.pack", "1", "Pune", "16122026")
        Assert.Equal({"Syrup, Cherry", "100ML, PET", "Acme, Labs", "B7-1"}, lRows(1).Skip(5).Take(4))
        lRows = Lines(".csv", ","c, "CreateCSV_Alnodor", "SB7", "SUP1", "City Chemists", "C101", "i.pack", "1")
        Assert.Equal({"Acme, Labs", "10", "BC10", "Syrup, Cherry", "100ML, PET", "B7-1"}, lRows(1).Skip(3).Take(6))
    End Sub

    <Fact>
    Public Sub FailingStatementLeavesItsSqlInTheLayoutsErrlog()
        ' The missing table makes the query of each writer fail.
        SetField(mForm, "mTableName", "zzNoSuchTable")
        Invoke(mForm, "CreateCSV", mFile & ".csv", "SB7", "SUP1", "City Chemists", "C101", "i.pack", "1")
        Invoke(mForm, "CreateExcel_DalmeliaGST", mFile & ".xlsx", "SB7", "i.pack")
        Invoke(mForm, "CreateText_Quavinia", mFile & ".txt", "i.pack")
        ' Each writer logs to its own file, and the file names do not follow the writer names:
        ' CreateText_Quavinia writes ErrlogText_Medica.txt.
        For Each lLog As String In {"ErrlogExcel.txt", "ErrlogExcel_DalmeliaGST.txt", "ErrlogText_Medica.txt"}
            Assert.Contains("from zzNoSuchTable", File.ReadAllText(Path.Combine(Here, "ErrLog", lLog)))
        Next
        ' A failed query leaves no attachment file behind.
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(mFile)))
    End Sub
End Class
