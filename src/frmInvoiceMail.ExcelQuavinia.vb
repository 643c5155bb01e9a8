' Exports the invoice lines held in the table named by mTableName to an Excel workbook, one sheet
' row per line whose quantity plus free quantity is above zero, in a fixed 70-column layout.
' CreateExcel_Quavinia builds one SQL query and reads it through gClsDA.GetRecords. It copies each
' record into a two-dimensional array and writes that array to the sheet in a single assignment
' below a header row. It then formats the sheet, passes it to Setting, and saves it to the given
' path, replacing any file already there. Excel starts only when the query returns rows, and the
' Finally block closes the reader and any Excel objects still held.
Imports System.Data.SqlClient
Partial Public Class frmInvoiceMail


    ''' <summary>
    ''' lfilename is the full output path. lPicPack is placed unquoted into the select list as the
    ''' pack column, so it must be a valid SQL expression over the aliases E, i, c, a, ar, ae or r.
    ''' </summary>
    Private Sub CreateExcel_Quavinia(ByVal lfilename As String, lPicPack As String)
        ' VB upper bounds are inclusive, so this holds 200001 rows by 75 columns of Object, and
        ' only columns 0 to 69 are filled. A result with more rows raises an index error, which
        ' the Catch block logs.
        Dim larray(200000, 74)
        Dim objWorkBook1 As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ObjExcel As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim objWorksheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objFSO = Nothing
        Dim pdrStocks As SqlDataReader = Nothing
        Try
            ' Company name and GSTIN are embedded as literals with single quotes doubled.
            ' TotInvAmt is a subquery over the whole table, so every row carries the same rounded
            ' total; for example, sums of 1000.40 and 99.20 give 1100.00. Expiry "03/25" becomes
            ' "01-03-2025". Quantities are divided by the item unit, so Qty 25 with unit 10 gives
            ' 2. LOCA and LOCN are blank when the location is 'UNSURE' or empty. Ordering by rack
            ' row puts lines with no matching rack first, because SQL Server sorts NULLs first.
            mStrsql = "select 'RALLEVIO' as CNick,'" & Replace(mCompname, "'", "''") & "' as Vendor,a.Altercode as CUCode,a.Name as Customer,ar.Name as AreaName,ae.city,ae.pin,E.GSTvno,Convert(nvarchar,(E.vdt),103) as vdt " & _
                        ",'' as [Ordno],'' as [Orddt]" & _
                        ",'' as Transport,0 as Freight,'FALSE' as Paid,'' as LRNO,'' as LRDate,convert(int,a.CrLimitLock) as CreditDays" & _
                        ",0 as AD,0 as LS,0 as TX ,(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as TotInvAmt" & _
                        ",0 as CNote,c.Shortname as MfgrNick,c.name as Manufacturer" & _
                        ",i.Barcode as PrCode ,i.name as Prname," & lPicPack & " as pack" & _
                        ",'SALE' as MyType,'' as MyMode,E.Batch1 as BatchNo" & _
                        ",case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt " & _
                        ",convert(int,E.Qty / i.unit) as qty,convert(int,E.Fqty/ i.unit) as fqty" & _
                        ",convert(decimal(18,2),(E.ScmPerAmt+E.hsamt)) as SchQtyAdjInAmt" & _
                        ",E.Trate as Rate ,E.NetAmt as GrsAmt" & _
                        ",E.Trate as PTR,E.MRP,0 as WPPer,0 as OctroiPer,0 as SchRate" & _
                        ",E.Scmper,E.Dis as CDPer,0 as TDPer,0 as CSTPer" & _
                        ",0 VatPer,E.NetAmt,'' as [Remark] " & _
                        ",Case when i.Location='UNSURE' or i.Location ='' then '' else r.Row end as LOCA" & _
                        ",Case when i.Location='UNSURE' or i.Location ='' then '' else r.Rack end as LOCN" & _
                        ",'FALSE' as KeepWatch ,c.Shortname as DivNick" & _
                        ",1 as MyTypeId,E.srlno as MyItemNo,i.Prate as PTS" & _
                        ",i.Barcode,'" & Replace(mGstin, "'", "''") & "' as VGSTIN,a.GSTNo as CGSTIN,E.HSNCode" & _
                        " ,convert(decimal(18,2),isnull(E.IGST,0.00)) as [IGST] " & _
                        ",convert(decimal(18,2),isnull(E.IGSTAmt,0.00)) as [IGSTAmt]" & _
                        ",convert(decimal(18,2),isnull(E.CGST,0.00)) as [CGST]" & _
                        ",convert(decimal(18,2),isnull(E.CGSTAmt,0.00)) as [CGSTAmt]" & _
                        ",convert(decimal(18,2),isnull(E.SGST,0.00)) as [SGST] " & _
                        ",convert(decimal(18,2),isnull(E.SGSTAmt,0.00)) as [SGSTAmt]" & _
                        ",convert(decimal(18,2),isnull(E.GSTCess,0.00)) as GCCESSPer" & _
                        ",convert(decimal(18,2),isnull(E.GSTCessAmt,0.00)) as GCCESSAmt,'' as UR" & _
                        ",'' as EWBN,c.Altercode as MCode " & _
                        " from (" & mTableName & " E " & _
                        "inner join Item i on E.Itemc = i.Code) " & _
                        "inner join Company c on i.CompCode = c.Code " & _
                        "inner join acm a with(nolock) on a.code=E.Acno and a.Slcd='CL' " & _
                        " left join Master ar with(nolock) on a.area=ar.code and ar.slcd='AR' left join AcmExtra ae with(nolock) on ae.Code=a.code and ae.slcd='CL' " & _
                        " left join Rack r with(nolock) on (i.Location=r.Rack) where E.qty+E.fqty > 0 Order By r.Row,r.Rack "

            pdrStocks = gClsDA.GetRecords(mStrsql)
            Dim Myendcolumn As String
            ' BR is the 70th column (26 for A–Z, 26 for AA–AZ, 18 for BA–BR), which matches the 70
            ' header names.
            Myendcolumn = "BR"
            ' n starts at 1 for the header row, so after k records it equals k+1, the last sheet
            ' row used.
            Dim n As Long = 1
            Dim IntRowCount As Long = 0
            Dim MyHeader() As String
            ' The order here must match array columns 0 to 69 in the loop below, so change both
            ' together. Several labels differ from the SQL aliases, such as AreaName shown as Area
            ' and Prname shown as ProductDesc.
            MyHeader = New String(69) {"CNick", "Vendor", "CUCode", "Customer", "Area", "City", "PinCode", "InvNo", "InvDate", _
                                        "OrderNo", "OrderDate", "Transport", "Freight", "Paid", "LRNo", "LRDate", "CreditDays", "Ad", "Ls", "Tx", _
                                        "InvAmt", "CNote", "MfgrNick", "Manufacturer", "PrCode", "ProductDesc", "PPack", "MyType", _
                                        "MyMode", "BatchNo", "ExpDate", "Qty", "Free", "SchQtyAdjInAmt", "Rate", "GrsAmt", "PTR", _
                                        "MRP", "WPPer", "OctroiPer", "SchRate", "SchPer", "CDPer", "TDPer", "CSTPer", "VATPer", "INetAmt", "Remark", "LOCA", "LOCN", _
                                        "KeepWatch", "DivNick", "MyTypeId", "MyItemNo", "PTS", "Barcode", "VGSTIN", "CGSTIN", "HSNCode", "IGSTPer", "IGSTAmt", "CGSTPer", "CGSTAmt", "SGSTPer", "SGSTAmt", "GCCESSPer", "GCCESSAmt", "UR", "EWBN", "MCode"}
            ' With no rows, Excel is never started and no file is written or deleted.
            If pdrStocks.HasRows = True Then
                objFSO = CreateObject("Scripting.FileSystemObject")

                ' This creates a new Excel Application through its COM class ID rather than a
                ' typed constructor.
                ObjExcel = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("00024500-0000-0000-C000-000000000046"))), Microsoft.Office.Interop.Excel.Application)

                objWorkBook1 = ObjExcel.Workbooks.Add()
                ' The first sheet of the new workbook receives all output.
                objWorksheet1 = ObjExcel.Sheets(1)

                ' Each record fills one array row by alias. GrsAmt and NetAmt both come from
                ' E.NetAmt, and Rate and PTR both come from E.Trate.
                Do While pdrStocks.Read()
                    larray(IntRowCount, 0) = pdrStocks("CNick")
                    larray(IntRowCount, 1) = pdrStocks("Vendor")
                    larray(IntRowCount, 2) = pdrStocks("CUCode")
                    larray(IntRowCount, 3) = pdrStocks("Customer")
                    larray(IntRowCount, 4) = pdrStocks("AreaName")
                    larray(IntRowCount, 5) = pdrStocks("city")
                    larray(IntRowCount, 6) = pdrStocks("pin")
                    larray(IntRowCount, 7) = pdrStocks("GSTvno")
                    larray(IntRowCount, 8) = pdrStocks("vdt")
                    larray(IntRowCount, 9) = pdrStocks("Ordno")
                    larray(IntRowCount, 10) = pdrStocks("Orddt")
                    larray(IntRowCount, 11) = pdrStocks("Transport")
                    larray(IntRowCount, 12) = pdrStocks("Freight")
                    larray(IntRowCount, 13) = pdrStocks("Paid")
                    larray(IntRowCount, 14) = pdrStocks("LRNO")
                    larray(IntRowCount, 15) = pdrStocks("LRDate")
                    larray(IntRowCount, 16) = pdrStocks("CreditDays")
                    larray(IntRowCount, 17) = pdrStocks("AD")
                    larray(IntRowCount, 18) = pdrStocks("LS")
                    larray(IntRowCount, 19) = pdrStocks("TX")
                    larray(IntRowCount, 20) = pdrStocks("TotInvAmt")
                    larray(IntRowCount, 21) = pdrStocks("CNote")
                    larray(IntRowCount, 22) = pdrStocks("MfgrNick")
                    larray(IntRowCount, 23) = pdrStocks("Manufacturer")
                    larray(IntRowCount, 24) = pdrStocks("PrCode")
                    larray(IntRowCount, 25) = pdrStocks("Prname")
                    larray(IntRowCount, 26) = pdrStocks("pack")
                    larray(IntRowCount, 27) = pdrStocks("MyType")
                    larray(IntRowCount, 28) = pdrStocks("MyMode")
                    larray(IntRowCount, 29) = pdrStocks("BatchNo")
                    ' The leading apostrophe makes Excel keep the date as text, so it isn't
                    ' reparsed as a date in the local format.
                    larray(IntRowCount, 30) = "'" & pdrStocks("Expdt")
                    larray(IntRowCount, 31) = pdrStocks("qty")
                    larray(IntRowCount, 32) = pdrStocks("fqty")
                    larray(IntRowCount, 33) = pdrStocks("SchQtyAdjInAmt")
                    larray(IntRowCount, 34) = pdrStocks("Rate")
                    larray(IntRowCount, 35) = pdrStocks("GrsAmt")
                    larray(IntRowCount, 36) = pdrStocks("PTR")
                    larray(IntRowCount, 37) = pdrStocks("MRP")
                    larray(IntRowCount, 38) = pdrStocks("WPPer")
                    larray(IntRowCount, 39) = pdrStocks("OctroiPer")
                    larray(IntRowCount, 40) = pdrStocks("SchRate")
                    larray(IntRowCount, 41) = pdrStocks("Scmper")
                    larray(IntRowCount, 42) = pdrStocks("CDPer")
                    larray(IntRowCount, 43) = pdrStocks("TDPer")
                    larray(IntRowCount, 44) = pdrStocks("CSTPer")
                    larray(IntRowCount, 45) = pdrStocks("VatPer")
                    larray(IntRowCount, 46) = pdrStocks("NetAmt")
                    larray(IntRowCount, 47) = pdrStocks("Remark")
                    larray(IntRowCount, 48) = pdrStocks("LOCA")
                    larray(IntRowCount, 49) = pdrStocks("LOCN")
                    larray(IntRowCount, 50) = pdrStocks("KeepWatch")
                    larray(IntRowCount, 51) = pdrStocks("DivNick")
                    larray(IntRowCount, 52) = pdrStocks("MyTypeId")
                    larray(IntRowCount, 53) = pdrStocks("MyItemNo")
                    larray(IntRowCount, 54) = pdrStocks("PTS")
                    larray(IntRowCount, 55) = pdrStocks("Barcode")
                    larray(IntRowCount, 56) = pdrStocks("VGSTIN")
                    larray(IntRowCount, 57) = pdrStocks("CGSTIN")
                    larray(IntRowCount, 58) = pdrStocks("HSNCode")
                    larray(IntRowCount, 59) = pdrStocks("IGST")
                    larray(IntRowCount, 60) = pdrStocks("IGSTAmt")
                    larray(IntRowCount, 61) = pdrStocks("CGST")
                    larray(IntRowCount, 62) = pdrStocks("CGSTAmt")
                    larray(IntRowCount, 63) = pdrStocks("SGST")
                    larray(IntRowCount, 64) = pdrStocks("SGSTAmt")
                    larray(IntRowCount, 65) = pdrStocks("GCCESSPer")
                    larray(IntRowCount, 66) = pdrStocks("GCCESSAmt")
                    larray(IntRowCount, 67) = pdrStocks("UR")
                    larray(IntRowCount, 68) = pdrStocks("EWBN")
                    larray(IntRowCount, 69) = pdrStocks("MCode")

                    ' IntRowCount is the next array row and n the matching sheet row; they always
                    ' differ by one.
                    IntRowCount += 1
                    n = n + 1
                Loop
                ' Assigning the whole array to a range in one call moves all values in one COM
                ' transfer instead of one call per cell. Data starts at A2, leaving row 1 for the
                ' header.
                objWorksheet1.Range("A2").Resize(n, 74).Value = larray
                ' With 3 records, n is 4 and the range is A1:BR4. DrawBoxes receives that
                ' header-plus-data block.
                DrawBoxes(objWorksheet1, "A1:" & Myendcolumn & CStr(n))
                ' A one-dimensional array assigned to a one-row range fills across the row, so
                ' header i lands in column i+1.
                objWorksheet1.Range("A1:" & Myendcolumn & "1").Value = MyHeader
                objWorksheet1.Range("A1:" & Myendcolumn & CStr(n)).Font.Name = "Rockwell"
                objWorksheet1.Range("A1:" & Myendcolumn & "1").Interior.ColorIndex = 34
                objWorksheet1.Range("A1:" & Myendcolumn & "1").Font.Color = 1
                objWorksheet1.Range("A1:" & Myendcolumn & "1").Font.Bold = True
                objWorksheet1.Range("A1:" & Myendcolumn & "1").Font.Size = 11
                ' Autofit runs after the values, header and font are set, so widths reflect the
                ' final text.
                objWorksheet1.Range("A" & ":" & Myendcolumn & "").EntireColumn.AutoFit()

                ' Setting runs after formatting and before saving, so anything it changes is
                ' included in the saved file.
                Setting(objWorksheet1, objWorkBook1, ObjExcel, 1)

                ' An existing file is deleted through the scripting runtime first, so SaveAs
                ' writes to a path that doesn't yet exist.
                If objFSO.FileExists(lfilename) = True Then
                    objFSO.DeleteFile(lfilename)
                End If

                objWorkBook1.SaveAs(lfilename)
                objWorkBook1.Close(lfilename)
                ' Clearing the references stops the Finally block from closing the workbook or
                ' quitting Excel a second time.
                objWorkBook1 = Nothing
                ObjExcel.Quit()
                ObjExcel = Nothing
            End If
            pdrStocks.Close()
        Catch ex As Exception
            ' The SQL text and the message go to a text file, and the exception is not rethrown,
            ' so the caller gets no other sign of failure.
            Call CreateTextFile("ErrlogExcel_Medica.txt", mStrsql + vbCrLf + ex.Message)
        Finally
            ' This runs on success, on failure, and when there were no rows, releasing whatever
            ' was actually created.
            If pdrStocks IsNot Nothing Then pdrStocks.Close()
            objFSO = Nothing

            If objWorkBook1 IsNot Nothing Then
                objWorkBook1.Close()
            End If
            ' On an exception after Excel started, this quits the Excel instance that would
            ' otherwise be left open.
            If ObjExcel IsNot Nothing Then
                ObjExcel.Quit()
            End If
            ObjExcel = Nothing
            ' Collecting twice, with finalizers drained in between, is the common interop pattern
            ' for letting COM wrappers release Excel so its process can exit.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Sub


End Class
