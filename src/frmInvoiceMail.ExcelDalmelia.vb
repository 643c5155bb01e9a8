' Exports the current invoice's GST line items from the table named by mTableName into an Excel
' workbook saved at lfilename. One SQL query joins those line rows with Item and Company, and the
' reader's rows are copied into a two-dimensional object array. That array is written to the sheet
' in a single range assignment, after which the header row, borders, fonts and column widths are
' applied and Setting is called before saving. Excel is started only when the query returns rows.
' Any failure is written to a text log with the query, and the Finally block releases the reader
' and the Excel objects.
Imports System.Data.SqlClient

Partial Public Class frmInvoiceMail

    Private Sub CreateExcel_DalmeliaGST(ByVal lfilename As String, ByVal lSmark As String, ByVal lPicPack As String)
        Dim mRowIndex As Long, mRowCnt As Long
        Dim lRecPointer As SqlDataReader = Nothing
        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim xlWrkBk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xlWrkSheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objFSO As Object = Nothing
        Dim lColHead As String

        Dim ColHead() As String
        ' Row index is mRowCnt and column index matches the position in ColHead; only columns 0 to
        ' 35 are filled, and the row bound caps how many lines one export can hold.
        Dim DataArray(200000, 40) As Object

        Try
            ' Quantities are divided by i.unit, so Qty 20, unit 10, Trate 50 gives qnty 2.00 and
            ' itemvalue 100.00. Expiry text is read as two month digits then two year digits, so
            ' "0526" becomes "01-05-2026". InvNetAmt sums the whole table, so every row repeats
            ' the same rounded invoice total. lPicPack is inserted as SQL expression text. Quotes
            ' in mGstin are doubled to keep the literal intact. Rows with no paid or free quantity
            ' are skipped.
            mStrsql = "select E.GSTVno as billno,Convert(nvarchar,(E.vdt),103) as billdate,E.srlno as [srno],i.BarCode,i.Name as ItName," & _
                       lPicPack & " as pack,c.Shortname as manf ,c.name as companyname,E.Batch as batchno," & _
                       "case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt ," & _
                       "E.Trate as Rate,E.MRP,convert(decimal(18,2),((E.Qty / i.unit) * E.Trate)) as itemvalue,convert(decimal(18,2),(E.Qty / i.unit)) as qnty,convert(decimal(18,2),(E.Fqty/ i.unit)) as fqty," & _
                       "(isnull(E.hsamt,0.00) + isnull(E.ScmPerAmt,0.00)) as [ScmPerAmt],E.Dis as cd,E.Disamt as disc ,0 as cnno,0 as cnamount,0 as [add]," & _
                       "(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as InvNetAmt," & _
                       "'' as [upc] ,Convert(nvarchar,(E.vdt),103) as duedate,E.Trate as ptr," & _
                       "convert(decimal(18,2),isnull(E.SGST,0.00)) as [SGST],convert(decimal(18,2),isnull(E.SGSTAmt,0.00)) as [SGSTAmt] ," & _
                       "convert(decimal(18,2),isnull(E.CGST,0.00)) as [CGST],convert(decimal(18,2),isnull(E.CGSTAmt,0.00)) as [CGSTAmt]," & _
                       "convert(decimal(18,2),isnull(E.IGST,0.00)) as [IGST] ,convert(decimal(18,2),isnull(E.IGSTAmt,0.00)) as [IGSTAmt]," & _
                       "convert(decimal(18,2),isnull(E.GSTCess,0.00)) as CESSPer,convert(decimal(18,2),isnull(E.GSTCessAmt,0.00)) as CESSAmt ," & _
                       "isnull(E.HSNCode,'') as [HSNCode] ,'" & Replace(mGstin, "'", "''") & "' as gstin,'' as ewbno  from (" & _
                       mTableName & " E inner join Item i on E.Itemc = i.Code) inner join Company c on i.CompCode = c.Code " & _
                       "where E.qty+E.fqty > 0 Order By E.Srlno "
            lRecPointer = gClsDA.GetRecords(mStrsql)
            ' AJ is the 36th column, matching the 36 header names and the 36 filled array columns.
            lColHead = "AJ"
            ' mRowIndex starts at 1 for the header row, so after the loop it equals the last sheet
            ' row; three data rows give 4 and ranges end at AJ4.
            mRowIndex = 1 : mRowCnt = 0
            ColHead = {"billno", "billdate", "srno", "itemcode", "itemdescription", "packing", "manf", _
                       "companyname", "batchno", "expdt", "rate", "mrp", "itemvalue", "qnty", "free", "scheme", "cd", _
                       "disc", "cnno", "cnamount", "add", "netamt", "upc", "duedate", "ptr", _
                       "sgstper", "sgstamt", "cgstper", "cgstamt", "igstper", "igstamt", "cessper", "cessamt", "hsncode", "gstin", "ewbno"}

            If lRecPointer.HasRows Then
                ' Late-bound FileSystemObject, used only to remove an existing file at the target
                ' path before SaveAs.
                objFSO = CreateObject("Scripting.FileSystemObject")

                xlApp = New Microsoft.Office.Interop.Excel.Application
                xlWrkBk = xlApp.Workbooks.Add
                xlWrkSheet1 = xlApp.Sheets(1)
                With xlWrkSheet1
                    Do While lRecPointer.Read
                        DataArray(mRowCnt, 0) = lRecPointer("billno")
                        DataArray(mRowCnt, 1) = lRecPointer("billdate")
                        DataArray(mRowCnt, 2) = lRecPointer("srno")
                        DataArray(mRowCnt, 3) = lRecPointer("BarCode")
                        DataArray(mRowCnt, 4) = lRecPointer("ItName")
                        DataArray(mRowCnt, 5) = lRecPointer("pack")
                        DataArray(mRowCnt, 6) = lRecPointer("manf")
                        DataArray(mRowCnt, 7) = lRecPointer("companyname")
                        DataArray(mRowCnt, 8) = lRecPointer("batchno")
                        ' The leading apostrophe makes Excel keep the expiry as text instead of
                        ' converting it to a date.
                        DataArray(mRowCnt, 9) = "'" & lRecPointer("Expdt")
                        DataArray(mRowCnt, 10) = lRecPointer("Rate")
                        DataArray(mRowCnt, 11) = lRecPointer("MRP")
                        DataArray(mRowCnt, 12) = lRecPointer("itemvalue")
                        DataArray(mRowCnt, 13) = lRecPointer("qnty")
                        DataArray(mRowCnt, 14) = lRecPointer("fqty")
                        DataArray(mRowCnt, 15) = lRecPointer("ScmPerAmt")
                        DataArray(mRowCnt, 16) = lRecPointer("cd")
                        DataArray(mRowCnt, 17) = lRecPointer("disc")
                        DataArray(mRowCnt, 18) = lRecPointer("cnno")
                        DataArray(mRowCnt, 19) = lRecPointer("cnamount")
                        DataArray(mRowCnt, 20) = lRecPointer("add")
                        DataArray(mRowCnt, 21) = lRecPointer("InvNetAmt")
                        DataArray(mRowCnt, 22) = lRecPointer("upc")
                        DataArray(mRowCnt, 23) = lRecPointer("duedate")
                        DataArray(mRowCnt, 24) = lRecPointer("ptr")
                        DataArray(mRowCnt, 25) = lRecPointer("SGST")
                        DataArray(mRowCnt, 26) = lRecPointer("SGSTAmt")
                        DataArray(mRowCnt, 27) = lRecPointer("CGST")
                        DataArray(mRowCnt, 28) = lRecPointer("CGSTAmt")
                        DataArray(mRowCnt, 29) = lRecPointer("IGST")
                        DataArray(mRowCnt, 30) = lRecPointer("IGSTAmt")
                        DataArray(mRowCnt, 31) = lRecPointer("CESSPer")
                        DataArray(mRowCnt, 32) = lRecPointer("CESSAmt")
                        DataArray(mRowCnt, 33) = lRecPointer("HSNCode")
                        DataArray(mRowCnt, 34) = lRecPointer("gstin")
                        DataArray(mRowCnt, 35) = lRecPointer("ewbno")

                        mRowCnt = mRowCnt + 1
                        mRowIndex = mRowIndex + 1
                    Loop

                    ' One bulk assignment instead of a COM call per cell; the array's first
                    ' element lands in A2, below the header row.
                    .Range("A2").Resize(mRowIndex, 40).Value = DataArray
                    DrawBoxes(xlWrkSheet1, "A1:" & lColHead & mRowIndex)
                    ' The one-dimensional header array fills row 1 across A1 to AJ1.
                    .Range("A1:" & lColHead & "1").Value = ColHead
                    .Range("A1:" & lColHead & mRowIndex).Font.Name = "Rockwell"
                    .Range("A1:" & lColHead & "1").Interior.ColorIndex = 34
                    .Range("A1:" & lColHead & "1").Font.Color = 1
                    .Range("A1:" & lColHead & "1").Font.Bold = True
                    .Range("A1:" & lColHead & "1").Font.Size = 11

                    ' Autofit runs after the font changes so column widths reflect the final font
                    ' and bold header.
                    .Range("A:" & lColHead).EntireColumn.AutoFit()
                End With

                Setting(xlWrkSheet1, xlWrkBk, xlApp, 1)

                ' Clearing the old file first means SaveAs finds no existing file at the path.
                If objFSO.FileExists(lfilename) = True Then
                    objFSO.DeleteFile(lfilename)
                End If

                xlWrkBk.SaveAs(lfilename)
                xlWrkBk.Close(lfilename)
                xlWrkBk = Nothing
                xlApp.Quit()
                xlApp = Nothing
            End If
            ' The Finally block closes the reader again, so both paths leave it closed.
            lRecPointer.Close()
        Catch ex As Exception
            ' The exception is logged with the query text and not rethrown, so the caller
            ' continues as though the export finished.
            CreateTextFile("ErrlogExcel_DalmeliaGST.txt", mStrsql & vbCrLf & ex.Message)
        Finally
            If lRecPointer IsNot Nothing Then lRecPointer.Close()
            objFSO = Nothing
            ' After a save both are already Nothing, so this shuts Excel down only when an exception
            ' stopped before Quit.
            If xlWrkBk IsNot Nothing Then
                xlWrkBk.Close()
            End If
            If xlApp IsNot Nothing Then
                xlApp.Quit()
            End If
            xlApp = Nothing
            ' Two collect-and-wait passes release the runtime wrappers around the Excel COM
            ' objects, letting the Excel process exit.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
End Class
