' Builds a CSV export of the current invoice's line items, one row per item, for emailing with the
' invoice. The only method runs one SQL query over the item table named by mTableName and joins in
' product, manufacturer, customer, area, address and rack details. It writes a fixed header, then
' one comma-joined line per returned row. The query text stays in the form-level mStrsql field so
' that the error handler can log it.
Partial Public Class frmInvoiceMail

    ''' <summary>
    ''' lfilename is the CSV path, and text is appended to it. lPicPack is pasted into the SELECT as
    ''' raw SQL, so it must be a valid column expression; its value becomes the pack column.
    ''' </summary>
    Private Sub CreateCSV_Quavinia(ByVal lfilename As String, ByVal lPicPack As String)
        ' Both are declared outside the Try so that Finally can close whichever of them was
        ' opened.
        Dim Myfile As System.IO.StreamWriter = Nothing
        Dim lrd As SqlClient.SqlDataReader = Nothing
        Try
            Dim Inputstr As String
            ' mCompname and mGstin are embedded as quoted literals with each apostrophe doubled;
            ' mTableName is inserted unquoted. TotInvAmt is a subquery over the whole table, so
            ' every row repeats the same rounded total: for example, netamt+taxamt summing to
            ' 1234.56 gives 1235.00. vdt uses style 103, which is dd/mm/yyyy. Rows with no
            ' quantity and no free quantity are dropped, and rows are ordered by rack row and
            ' rack.
            mStrsql = "select 'RALLEVIO' as CNick,'" & Replace(mCompname, "'", "''") & "' as Vendor,a.Altercode as CUCode,a.Name as Customer,ar.Name as AreaName,ae.city,ae.pin,E.GSTvno,Convert(nvarchar,(E.vdt),103) as vdt " & _
                      ",'' as [Ordno],'' as [Orddt],'' as Transport,0 as Freight,'FALSE' as Paid,'' as LRNO,'' as LRDate,convert(int,a.CrLimitLock) as CreditDays,0 as AD,0 as LS,0 as TX " & _
                      ",(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as TotInvAmt,0 as CNote,c.Shortname as MfgrNick,c.name as Manufacturer,i.Barcode as PrCode " & _
                       ",i.name as Prname," & lPicPack & " as pack,'SALE' as MyType,'' as MyMode,E.Batch1 as BatchNo,case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt " & _
                       ",convert(int,E.Qty / i.unit) as qty,convert(int,E.Fqty/ i.unit) as fqty,convert(decimal(18,2),(E.ScmPerAmt+E.hsamt)) as SchQtyAdjInAmt,E.Trate as Rate ,E.NetAmt as GrsAmt,E.Trate as PTR" & _
                       ",E.MRP,0 as WPPer,0 as OctroiPer,0 as SchRate,E.Scmper,E.Dis as CDPer,0 as TDPer,0 as CSTPer,0 VatPer,E.NetAmt,'' as [Remark] ,Case when i.Location='UNSURE' or i.Location ='' then '' else r.Row end as LOCA" & _
                       ",Case when i.Location='UNSURE' or i.Location ='' then '' else r.Rack end as LOCN,'FALSE' as KeepWatch ,c.Shortname as DivNick,1 as MyTypeId,E.srlno as MyItemNo,i.Prate as PTS,i.Barcode,'" & Replace(mGstin, "'", "''") & "' as VGSTIN" & _
                       ",a.GSTNo as CGSTIN,E.HSNCode ,convert(decimal(18,2),isnull(E.IGST,0.00)) as [IGST] ,convert(decimal(18,2),isnull(E.IGSTAmt,0.00)) as [IGSTAmt],convert(decimal(18,2),isnull(E.CGST,0.00)) as [CGST],convert(decimal(18,2),isnull(E.CGSTAmt,0.00)) as [CGSTAmt],convert(decimal(18,2),isnull(E.SGST,0.00)) as [SGST] " & _
                       ",convert(decimal(18,2),isnull(E.SGSTAmt,0.00)) as [SGSTAmt],convert(decimal(18,2),isnull(E.GSTCess,0.00)) as GCCESSPer,convert(decimal(18,2),isnull(E.GSTCessAmt,0.00)) as GCCESSAmt,'' as UR,'' as EWBN,c.Altercode as MCode " & _
                       " from (" & mTableName & " E inner join Item i on E.Itemc = i.Code) inner join Company c on i.CompCode = c.Code inner join acm a with(nolock) on a.code=E.Acno and a.Slcd='CL' " & _
                       " left join Master ar with(nolock) on a.area=ar.code and ar.slcd='AR' left join AcmExtra ae with(nolock) on ae.Code=a.code and ae.slcd='CL' " & _
                       " left join Rack r with(nolock) on (i.Location=r.Rack) where E.qty+E.fqty > 0 Order By r.Row,r.Rack "

            ' If the query fails, for example because i.unit is zero in a division, control goes
            ' to the Catch block and no file is written.
            lrd = gClsDA.GetRecords(mStrsql)
            ' When there are no rows, the file is neither opened nor created, and no header is
            ' written.
            If lrd.HasRows Then
                ' Append mode means that an existing file gains a second header and more rows.
                ' ASCII encoding turns any non-ASCII character into a question mark.
                Myfile = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, System.Text.Encoding.ASCII)

                ' The header names are positional and do not match the SQL aliases (AreaName is
                ' written under Area, Prname under ProductDesc). Any column added here must be
                ' added in the same place in the row loop below.
                Inputstr = "CNick,Vendor,CUCode,Customer,Area,City,PinCode,InvNo,InvDate,OrderNo,OrderDate,Transport,Freight,Paid,LRNo,LRDate,CreditDays" & _
                            ",Ad,Ls,Tx,InvAmt,CNote,MfgrNick,Manufacturer,PrCode,ProductDesc,PPack,MyType,MyMode,BatchNo,ExpDate,Qty,Free" & _
                            ",SchQtyAdjInAmt,Rate,GrsAmt,PTR,MRP,WPPer,OctroiPer,SchRate,SchPer,CDPer,TDPer,CSTPer,VATPer,INetAmt,Remark" & _
                            ",LOCA,LOCN,KeepWatch,DivNick,MyTypeId,MyItemNo,PTS,Barcode,VGSTIN,CGSTIN,HSNCode,IGSTPer,IGSTAmt,CGSTPer,CGSTAmt,SGSTPer,SGSTAmt,GCCESSPer,GCCESSAmt,UR,EWBN,MCode"
                Myfile.WriteLine(Inputstr)

                While lrd.Read
                    ' The field order below must follow the header exactly, because readers of the
                    ' file match values to names by position only.
                    Inputstr = lrd("CNick").ToString
                    Inputstr = Inputstr & "," & lrd("Vendor")
                    Inputstr = Inputstr & "," & lrd("CUCode")
                    ' Only Customer, Manufacturer, Prname and pack are passed through CsvField;
                    ' every other value is written as it comes from the reader.
                    Inputstr = Inputstr & "," & CsvField(lrd("Customer"))
                    Inputstr = Inputstr & "," & lrd("AreaName")
                    Inputstr = Inputstr & "," & lrd("city")
                    Inputstr = Inputstr & "," & lrd("pin")
                    Inputstr = Inputstr & "," & lrd("GSTvno").ToString
                    Inputstr = Inputstr & "," & lrd("vdt")
                    Inputstr = Inputstr & "," & lrd("Ordno")
                    Inputstr = Inputstr & "," & lrd("Orddt")
                    Inputstr = Inputstr & "," & lrd("Transport")
                    Inputstr = Inputstr & "," & lrd("Freight")
                    Inputstr = Inputstr & "," & lrd("Paid")
                    Inputstr = Inputstr & "," & lrd("LRNO")
                    Inputstr = Inputstr & "," & lrd("LRDate")
                    Inputstr = Inputstr & "," & lrd("CreditDays")
                    Inputstr = Inputstr & "," & lrd("AD")
                    Inputstr = Inputstr & "," & lrd("LS")
                    Inputstr = Inputstr & "," & lrd("TX")
                    Inputstr = Inputstr & "," & lrd("TotInvAmt")
                    Inputstr = Inputstr & "," & lrd("CNote")
                    Inputstr = Inputstr & "," & lrd("MfgrNick")
                    Inputstr = Inputstr & "," & CsvField(lrd("Manufacturer"))
                    Inputstr = Inputstr & "," & lrd("PrCode")
                    Inputstr = Inputstr & "," & CsvField(lrd("Prname"))
                    Inputstr = Inputstr & "," & CsvField(lrd("pack"))
                    Inputstr = Inputstr & "," & lrd("MyType")
                    Inputstr = Inputstr & "," & lrd("MyMode")
                    Inputstr = Inputstr & "," & lrd("BatchNo")
                    ' Expdt is built from the first two and last two characters of the stored
                    ' expiry, so "0726" becomes "01-07-2026". An empty or null expiry gives an
                    ' empty field.
                    Inputstr = Inputstr & "," & lrd("Expdt")
                    ' Quantities are converted to whole units by dividing by i.unit and
                    ' truncating; with Qty 25 and unit 10, the result is 2.
                    Inputstr = Inputstr & "," & lrd("qty")
                    Inputstr = Inputstr & "," & lrd("fqty")
                    Inputstr = Inputstr & "," & lrd("SchQtyAdjInAmt")
                    Inputstr = Inputstr & "," & lrd("Rate")
                    Inputstr = Inputstr & "," & lrd("GrsAmt")
                    Inputstr = Inputstr & "," & lrd("PTR")
                    Inputstr = Inputstr & "," & lrd("MRP")
                    Inputstr = Inputstr & "," & lrd("WPPer")
                    Inputstr = Inputstr & "," & lrd("OctroiPer")
                    Inputstr = Inputstr & "," & lrd("SchRate")
                    Inputstr = Inputstr & "," & lrd("Scmper")
                    Inputstr = Inputstr & "," & lrd("CDPer")
                    Inputstr = Inputstr & "," & lrd("TDPer")
                    Inputstr = Inputstr & "," & lrd("CSTPer")
                    Inputstr = Inputstr & "," & lrd("VatPer")
                    Inputstr = Inputstr & "," & lrd("NetAmt")
                    Inputstr = Inputstr & "," & lrd("Remark")
                    Inputstr = Inputstr & "," & lrd("LOCA")
                    Inputstr = Inputstr & "," & lrd("LOCN")
                    Inputstr = Inputstr & "," & lrd("KeepWatch")
                    Inputstr = Inputstr & "," & lrd("DivNick")
                    Inputstr = Inputstr & "," & lrd("MyTypeId")
                    Inputstr = Inputstr & "," & lrd("MyItemNo")
                    Inputstr = Inputstr & "," & lrd("PTS")
                    Inputstr = Inputstr & "," & lrd("Barcode")
                    Inputstr = Inputstr & "," & lrd("VGSTIN")
                    Inputstr = Inputstr & "," & lrd("CGSTIN")
                    Inputstr = Inputstr & "," & lrd("HSNCode")
                    Inputstr = Inputstr & "," & lrd("IGST")
                    Inputstr = Inputstr & "," & lrd("IGSTAmt")
                    Inputstr = Inputstr & "," & lrd("CGST")
                    Inputstr = Inputstr & "," & lrd("CGSTAmt")
                    Inputstr = Inputstr & "," & lrd("SGST")
                    Inputstr = Inputstr & "," & lrd("SGSTAmt")
                    Inputstr = Inputstr & "," & lrd("GCCESSPer")
                    Inputstr = Inputstr & "," & lrd("GCCESSAmt")
                    Inputstr = Inputstr & "," & lrd("UR")
                    Inputstr = Inputstr & "," & lrd("EWBN")
                    Inputstr = Inputstr & "," & lrd("MCode")

                    ' Every apostrophe in the finished line, in any field, becomes a backtick
                    ' before the line is written.
                    Inputstr = Replace(Inputstr, "'", "`")
                    Myfile.WriteLine(Inputstr)
                End While
            End If

            ' This closes the reader on the normal path; Finally closes it again, which covers the
            ' path where an exception was thrown.
            lrd.Close()
        Catch ex As Exception
            ' The exception is logged with the full query text and is not rethrown, so the caller
            ' gets no sign that the export failed.
            CreateTextFile("ErrlogCSV_Medica.txt", mStrsql & vbCrLf & ex.Message)
        Finally
            If lrd IsNot Nothing Then lrd.Close()
            ' The writer is closed only here. This flushes the buffered lines to disk on both the
            ' success and the failure paths.
            If Myfile IsNot Nothing Then
                Myfile.Close()
            End If
        End Try
    End Sub

End Class
