' Exports the line items held in the table named by mTableName, joined to Item and Company, to
' files for mailing. CreateExcel reads the rows into a two-dimensional array and writes it into a
' new Excel workbook through late-bound COM automation in one range assignment, then saves it over
' any file at the same path. CreateCSV_BradelixFinal runs its own query with a different column
' set and appends a header line plus one comma-separated line per item to a text file. Both build
' their SQL into the shared field mStrsql. On failure, each logs that SQL with the error message
' to a text file instead of raising.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text


Partial Public Class frmInvoiceMail

    ''' <summary>
    ''' lSmark only appears as the vno column, which is never read back, and lPicPack is pasted into
    ''' the SQL as the expression for the pack column. lCustName fills column 0 of every row, and
    ''' lSbtype "4" switches column 13 to the FTRate value.
    ''' </summary>
    Private Sub CreateExcel(ByVal lfilename As String, ByVal lSmark As String, ByVal lCustName As String, ByVal lCustAltercode As String, ByVal lPicPack As String, ByVal lSbtype As String)
        Dim rsG As SqlDataReader = Nothing
        Dim lAppExcel As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim lBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim lSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim lFSO
        Dim lRow As Long
        Dim lExcelCols As String
        Dim lCount As Long

        Dim larrHeading() As String
        ' Only columns 0 to 28 are filled and written. More than 100001 line items would raise an
        ' out-of-range error, which the Catch logs.
        Dim larrdata(100000, 34) As Object
        Try

            ' Style 103 formats dates as dd/mm/yyyy, which the substring columns split into day,
            ' month and year. Dividing Qty and Fqty by i.unit turns units into packs. TotInvAmt is
            ' the whole table's netamt+taxamt rounded to zero decimals and repeated on each row.
            ' Null GST rates come back as 0, and items with no paid or free quantity are left out.
            mStrsql = "select '" & Replace(lSmark, "'", "''") & "' as vno,Convert(nvarchar,(E.vdt),103) as vdt,c.Name as CompName,E.Itemc,i.BarCode,i.Name as ItName," & _
                      lPicPack & " as pack,E.Batch1, E.Expiry,E.Qty / i.unit as qty,E.Fqty/ i.unit as fqty,E.HalfP,E.FTRate,E.Trate,E.MRP,E.Dis," & _
                      "E.Excise,E.Tax,E.AdnlVat,E.NetAmt,E.LocalCent, E.Scm1,E.Scm2,E.Scmper,left(Convert(nvarchar,(E.vdt),103),2) as Invday," & _
                      "right(left(Convert(nvarchar,(E.vdt),103),5),2) as InvMonth, right(Convert(nvarchar,(E.vdt),103),4) as Invyear,'1' as Expday," & _
                      "left(E.Expiry,2) as ExpMonth,right(E.Expiry,2) as Expyear,(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & _
                      ") as TotInvAmt,i.hsncode,case when i.cgst is null then 0 else i.cgst end as cgst,case when i.sgst is null then 0 else i.sgst end as sgst ,case when i.igst is null then 0 else i.igst end as igst," & _
                      "GSTvno " & _
                      " from (" & mTableName & " E inner join Item i on E.Itemc = i.Code) inner join Company c on i.CompCode = c.Code" & _
                      " where E.qty+E.fqty > 0 Order By E.Srlno"
            rsG = gClsDA.GetRecords(mStrsql)

            ' The FileSystemObject is only used later to find and delete an existing file at the
            ' target path.
            lFSO = CreateObject("Scripting.FileSystemObject")

            ' Excel is started through CreateObject, so it must be installed on the machine, and
            ' every call on these objects is late-bound.
            lAppExcel = CreateObject("Excel.Application")

            lBook = lAppExcel.Workbooks.Add

            lSheet = lBook.Sheets.Add

            ' AC is the 29th column letter, matching array columns 0 to 28 and the 29 headings.
            lExcelCols = "AC"
            ' Row 1 holds the headings, so lRow ends as the last used sheet row: with 3 items it
            ' becomes 4, and the ranges below run from A1 to AC4.
            lRow = 1
            lCount = 0

            With lSheet


                If rsG.HasRows = True Then


                    Do While rsG.Read

                        larrdata(lCount, 0) = lCustName
                        larrdata(lCount, 1) = rsG("GSTvno")
                        larrdata(lCount, 2) = rsG("vdt")
                        larrdata(lCount, 3) = rsG("CompName")
                        larrdata(lCount, 4) = rsG("Itemc")
                        larrdata(lCount, 5) = rsG("BarCode")
                        larrdata(lCount, 6) = rsG("ItName")

                        larrdata(lCount, 7) = rsG("pack")

                        larrdata(lCount, 8) = rsG("Batch1")
                        ' The leading apostrophe makes Excel keep the expiry as typed text instead
                        ' of converting it to a number or date.
                        larrdata(lCount, 9) = "'" & rsG("Expiry")

                        larrdata(lCount, 10) = rsG("qty")
                        larrdata(lCount, 11) = rsG("fqty")
                        larrdata(lCount, 12) = rsG("HalfP")

                        ' Column 13 sits under the FTRATE heading. For type "4" it gets FTRate;
                        ' for any other type it repeats the Trate that also goes into column 14.
                        If lSbtype = "4" Then
                            larrdata(lCount, 13) = rsG("FTrate")
                        Else
                            larrdata(lCount, 13) = rsG("Trate")
                        End If

                        larrdata(lCount, 14) = rsG("Trate")
                        larrdata(lCount, 15) = rsG("MRP")
                        larrdata(lCount, 16) = rsG("Dis")

                        larrdata(lCount, 17) = rsG("Excise")
                        ' The VAT and ADNLVAT columns are always written as the text "0", whatever
                        ' the query returned.
                        larrdata(lCount, 18) = "0"
                        larrdata(lCount, 19) = "0"

                        larrdata(lCount, 20) = rsG("NetAmt")
                        larrdata(lCount, 21) = rsG("LocalCent")
                        larrdata(lCount, 22) = rsG("Scm1")
                        larrdata(lCount, 23) = rsG("Scm2")
                        larrdata(lCount, 24) = rsG("Scmper")
                        larrdata(lCount, 25) = rsG("hsncode")
                        ' Val turns the rate into a Double, so the GST columns land in Excel as
                        ' numbers.
                        larrdata(lCount, 26) = Val(rsG("cgst"))
                        larrdata(lCount, 27) = Val(rsG("sgst"))
                        larrdata(lCount, 28) = Val(rsG("igst"))

                        lCount = lCount + 1
                        lRow = lRow + 1
                    Loop

                End If

                rsG.Close()

                'Export Data

                .Range("A2").Resize(lRow, 29).Value = larrdata

                ' The border box spans the heading row and every data row.
                DrawBoxes(lSheet, "A1:" & lExcelCols & lRow)

                ' The heading positions match the larrdata column indexes filled above, so a
                ' change to one needs the same change to the other.
                larrHeading = New String() {"SUPPLIER", "BILL NO.", "DATE", "COMPANY", "CODE", "BARCODE", "ITEM NAME", "PACK", "BATCH", "EXPIRY", _
                                            "QTY", "F.QTY", "HALFP", "FTRATE", "SRATE", "MRP", "DIS", "EXCISE", "VAT", _
                                            "ADNLVAT", "AMOUNT", "LOCALCENT", "SCM1", "SCM2", "SCMPER", "HSNCode", "CGST", "SGST", "IGST"}

                ' A one-dimensional array assigned to a one-row range fills it left to right.
                .Range("A1:" & lExcelCols & "1").Value = larrHeading

                .Range("A1:" & lExcelCols & lRow).Font.Name = "Rockwell"
                .Range("A1:" & lExcelCols & "1").Interior.ColorIndex = 34 'clTeal
                .Range("A1:" & lExcelCols & "1").Font.Color = 1

                .Range("A1:" & lExcelCols & "1").Font.Bold = True
                .Range("A1:" & lExcelCols & "1").Font.Size = 11
                ' AutoFit runs after the data, headings and fonts are set, so the widths match the
                ' final content.
                .Range("A" & ":" & lExcelCols).EntireColumn.AutoFit()

            End With

            Setting(lSheet, lBook, lAppExcel, 1)

            ' The old file is removed first, so SaveAs writes a fresh file at that path.
            If lFSO.FileExists(lfilename) Then
                lFSO.DeleteFile(lfilename)
            End If

            lBook.SaveAs(lfilename)

        Catch ex As Exception
            ' Errors are logged with the SQL that was last built, and the method still returns
            ' normally.
            CreateTextFile("ErrlogExcel.txt", mStrsql & vbCrLf + ex.Message)
        Finally
            If rsG IsNot Nothing Then rsG.Close()

            ' This cleanup has its own Try because lBook or lAppExcel is still Nothing if the
            ' failure came before Excel or the workbook was created, and those errors are ignored.
            Try
                ' Close with True saves the workbook again to the same path before Excel is shut
                ' down.
                lBook.Close(True, lfilename)
                lAppExcel.Workbooks.Close()
                lAppExcel.Quit()
                lAppExcel.Quit()
                ' Releasing the COM wrappers, and then collecting twice with finalizers in
                ' between, clears the remaining references to the sheet and ranges so the Excel
                ' process can exit.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(lBook)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(lAppExcel)

            Catch ex As Exception
            End Try

            lFSO = Nothing
            lBook = Nothing
            lAppExcel = Nothing

            GC.Collect()

            GC.WaitForPendingFinalizers()

            GC.Collect()

            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' The file is opened in append mode, so a second call with the same path adds another header
    ''' and another set of lines after the first.
    ''' </summary>
    Private Sub CreateCSV_BradelixFinal(ByVal lfilename As String, ByVal lSmark As String, ByVal lPicPack As String)
        Dim objWriter As StreamWriter = Nothing
        Dim rsG As SqlDataReader = Nothing
        Dim lgRow As String


        Try

            ' Expdt takes the first two characters of Expiry as the month and the last two as the
            ' year, giving 01-MM-20YY, and an empty or null expiry gives an empty string.
            ' itemvalue is packs times Trate to two decimals, scheme adds hsamt and ScmPerAmt with
            ' nulls as 0, and duedate repeats the bill date. cnno, cnamount, add, upc and ewbno
            ' are constants. gstin comes from mGstin with quotes doubled.
            mStrsql = "select E.GSTVno as billno,Convert(nvarchar,(E.vdt),103) as billdate,E.srlno as [srno],i.BarCode,i.Name as ItName," & _
                            lPicPack & " as pack,c.Shortname as manf ,c.name as companyname,E.Batch as batchno,case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt " & _
                            ",E.Trate as Rate,E.MRP," & _
                            "convert(decimal(18,2),((E.Qty / i.unit) * E.Trate)) as itemvalue," & _
                            "convert(decimal(18,2),(E.Qty / i.unit)) as qnty," & _
                            "convert(decimal(18,2),(E.Fqty/ i.unit)) as fqty," & _
                            "(isnull(E.hsamt,0.00) + isnull(E.ScmPerAmt,0.00)) as [ScmPerAmt]," & _
                            "E.Dis as cd,E.Disamt as disc ,0 as cnno,0 as cnamount,0 as [add]," & _
                            "(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & _
                        ") as InvNetAmt,'' as [upc] ,Convert(nvarchar,(E.vdt),103) as duedate,E.Trate as ptr," & _
                        "convert(decimal(18,2),isnull(E.SGST,0.00)) as [SGST],convert(decimal(18,2),isnull(E.SGSTAmt,0.00)) as [SGSTAmt] ," & _
                        "convert(decimal(18,2),isnull(E.CGST,0.00)) as [CGST],convert(decimal(18,2),isnull(E.CGSTAmt,0.00)) as [CGSTAmt]," & _
                        "convert(decimal(18,2),isnull(E.IGST,0.00)) as [IGST] ,convert(decimal(18,2),isnull(E.IGSTAmt,0.00)) as [IGSTAmt]," & _
                        "convert(decimal(18,2),isnull(E.GSTCess,0.00)) as CESSPer,convert(decimal(18,2),isnull(E.GSTCessAmt,0.00)) as CESSAmt ," & _
                        "isnull(E.HSNCode,'') as [HSNCode] ,'" & Replace(mGstin, "'", "''") & "' as gstin," & _
                        "'' as ewbno " & _
                         " from (" & mTableName & " E inner join Item i on E.Itemc = i.Code) inner join Company c on i.CompCode = c.Code" & _
                         " where E.qty+E.fqty > 0 Order By E.Srlno "

            rsG = gClsDA.GetRecords(mStrsql)

            If rsG.HasRows = True Then

                ' The writer is only opened when the query returns rows, so an invoice with no
                ' items creates no file.
                objWriter = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, Encoding.ASCII)

                ' Header names differ from the query aliases. Columns match by position only, so
                ' the 36 appends below must keep this order.
                lgRow = "billno,billdate,srno,itemcode,itemdescription,packing,manf,companyname,batchno,expdt,rate,mrp," & _
                        "itemvalue,qnty,free,scheme,cd,disc,cnno,cnamount,add,netamt,upc,duedate,ptr," & _
                        "sgstper,sgstamt,cgstper,cgstamt,igstper,igstamt,cessper,cessamt,hsncode,gstin,ewbno"

                objWriter.WriteLine(lgRow)

                Do While rsG.Read

                    ' Each line is built from plain concatenation with a comma between fields.
                    lgRow = rsG("billno").ToString
                    lgRow = lgRow & "," & rsG("billdate")
                    lgRow = lgRow & "," & rsG("srno")
                    lgRow = lgRow & "," & rsG("BarCode")
                    lgRow = lgRow & "," & CsvField(rsG("ItName"))
                    lgRow = lgRow & "," & CsvField(rsG("pack"))
                    lgRow = lgRow & "," & rsG("manf").ToString
                    lgRow = lgRow & "," & CsvField(rsG("companyname"))
                    lgRow = lgRow & "," & rsG("batchno")
                    lgRow = lgRow & "," & rsG("Expdt")
                    lgRow = lgRow & "," & rsG("Rate")
                    lgRow = lgRow & "," & rsG("MRP")
                    lgRow = lgRow & "," & rsG("itemvalue")
                    lgRow = lgRow & "," & rsG("qnty")
                    lgRow = lgRow & "," & rsG("fqty")
                    lgRow = lgRow & "," & rsG("ScmPerAmt")

                    lgRow = lgRow & "," & rsG("cd")
                    lgRow = lgRow & "," & rsG("disc")
                    lgRow = lgRow & "," & rsG("cnno")
                    lgRow = lgRow & "," & rsG("cnamount")
                    lgRow = lgRow & "," & rsG("add")
                    lgRow = lgRow & "," & rsG("InvNetAmt")
                    lgRow = lgRow & "," & rsG("upc")
                    lgRow = lgRow & "," & rsG("duedate")
                    lgRow = lgRow & "," & rsG("ptr")

                    lgRow = lgRow & "," & rsG("SGST")
                    lgRow = lgRow & "," & rsG("SGSTAmt")
                    lgRow = lgRow & "," & rsG("CGST")
                    lgRow = lgRow & "," & rsG("CGSTAmt")
                    lgRow = lgRow & "," & rsG("IGST")
                    lgRow = lgRow & "," & rsG("IGSTAmt")
                    lgRow = lgRow & "," & rsG("CESSPer")
                    lgRow = lgRow & "," & rsG("CESSAmt")
                    lgRow = lgRow & "," & rsG("HSNCode")
                    lgRow = lgRow & "," & rsG("gstin")
                    lgRow = lgRow & "," & rsG("ewbno")

                    ' Names and pack are quoted when they hold a comma, a quote or a line break.
                    ' Apostrophes anywhere in the line become backticks.
                    lgRow = Replace(lgRow, "'", "`")
                    objWriter.WriteLine(lgRow)
                Loop

            End If
            ' This closes the reader on the normal path; the Finally closes it again, which has no
            ' further effect on a SqlDataReader that is already closed.
            rsG.Close()

        Catch ex As Exception
            ' CSV errors go to their own log file, separate from the Excel one, again with the
            ' SQL.
            CreateTextFile("Errlog_DalmeliaGST.txt", mStrsql & vbCrLf + ex.Message)
        Finally
            If rsG IsNot Nothing Then rsG.Close()
            ' Closing in the Finally flushes any lines already written, so a failure partway
            ' through still leaves the earlier lines in the file.
            If objWriter IsNot Nothing Then
                objWriter.Close()
            End If

        End Try
    End Sub


End Class
