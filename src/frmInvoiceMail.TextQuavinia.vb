Imports System.Data.SqlClient
Imports System.IO

Partial Public Class frmInvoiceMail

    ''' <summary>
    ''' Appends one pipe-delimited line per invoice item to lfilename. Errors are not rethrown. They
    ''' go to ErrlogText_Medica.txt with the SQL text.
    ''' </summary>
    Private Sub CreateText_Quavinia(ByVal lfilename As String, ByVal lPicPack As String)
        ' Stays Nothing unless rows come back, so Finally only closes a writer that was really
        ' opened; a failed or empty query leaves it Nothing.
        Dim lTextFile As StreamWriter = Nothing
        ' Starts as Nothing so that Finally can skip it when GetRecords throws before a reader is
        ' returned.
        Dim lMasterRs As SqlDataReader = Nothing
        Try
            ' Only mCompname and mGstin have single quotes doubled. mTableName and lPicPack are
            ' inserted as raw SQL text, so lPicPack must be a valid column expression and
            ' mTableName a readable table name.
            mStrsql = "select 'RALLEVIO' as CNick,'" & Replace(mCompname, "'", "''") & "' as Vendor,a.Altercode as CUCode,a.Name as Customer,ar.Name as AreaName,ae.city,ae.pin,E.GSTvno," &
                      "Convert(nvarchar,(E.vdt),103) as vdt ,'' as [Ordno],'' as [Orddt],'' as Transport,0 as Freight,'FALSE' as Paid,'' as LRNO,'' as LRDate,convert(int,a.CrLimitLock) as CreditDays,0 as AD,0 as LS,0 as TX " &
                      ",(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as TotInvAmt,0 as CNote," &
                      "c.Shortname as MfgrNick,c.name as Manufacturer,i.Barcode as PrCode ,i.name as Prname," & lPicPack & " as pack,'SALE' as MyType,'' as MyMode,E.Batch1 as BatchNo," &
                      "case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt ,convert(int,E.Qty / i.unit) as qty,convert(int,E.Fqty/ i.unit) as fqty,convert(decimal(18,2),(E.ScmPerAmt+E.hsamt)) as SchQtyAdjInAmt,E.Trate as Rate ,E.NetAmt as GrsAmt,E.Trate as PTR,E.MRP,0 as WPPer,0 as OctroiPer,0 as SchRate,E.Scmper,E.Dis as CDPer,0 as TDPer,0 as CSTPer,0 VatPer,E.NetAmt,'' as [Remark] ," &
                      "Case when i.Location='UNSURE' or i.Location ='' then '' else r.Row end as LOCA,Case when i.Location='UNSURE' or i.Location ='' then '' else r.Rack end as LOCN,'FALSE' as KeepWatch ,c.Shortname as DivNick," &
                      "1 as MyTypeId,E.srlno as MyItemNo,i.Prate as PTS,i.Barcode,'" & Replace(mGstin, "'", "''") & "' as VGSTIN,a.GSTNo as CGSTIN,E.HSNCode ,convert(decimal(18,2),isnull(E.IGST,0.00)) as [IGST] ,convert(decimal(18,2),isnull(E.IGSTAmt,0.00)) as [IGSTAmt]," &
                      "convert(decimal(18,2),isnull(E.CGST,0.00)) as [CGST],convert(decimal(18,2),isnull(E.CGSTAmt,0.00)) as [CGSTAmt],convert(decimal(18,2),isnull(E.SGST,0.00)) as [SGST] ,convert(decimal(18,2),isnull(E.SGSTAmt,0.00)) as [SGSTAmt]," &
                      "convert(decimal(18,2),isnull(E.GSTCess,0.00)) as GCCESSPer,convert(decimal(18,2),isnull(E.GSTCessAmt,0.00)) as GCCESSAmt,'' as UR,'' as EWBN,c.Altercode as MCode " &
                      " from (" & mTableName & " E inner join Item i on E.Itemc = i.Code) inner join " &
                      "Company c on i.CompCode = c.Code inner join acm a with(nolock) on a.code=E.Acno and a.Slcd='CL' " &
                      " left join Master ar with(nolock) on a.area=ar.code and ar.slcd='AR' left join AcmExtra ae with(nolock) on ae.Code=a.code and ae.slcd='CL' " &
                      " left join Rack r with(nolock) on (i.Location=r.Rack) where E.qty+E.fqty > 0 Order By r.Row,r.Rack "
            ' Rebuilt from scratch for each row; it holds one whole output line before the quote
            ' replacement and write.
            Dim lstr As String
            ' The inner join to acm with Slcd 'CL' drops item lines whose Acno has no customer
            ' account row. The left joins to Master, AcmExtra and Rack keep the line even when
            ' area, city, pin or rack are absent. TotInvAmt sums every row of mTableName,
            ' including lines the qty filter removes, and rounds to whole units. For example,
            ' netamt 100.40 plus taxamt 5.02 gives 105.00, repeated on every line.
            lMasterRs = gClsDA.GetRecords(mStrsql)
            ' The file is opened only when rows exist, so an invoice with no qualifying items
            ' creates or changes no file.
            If lMasterRs.HasRows Then
                ' The append flag is True, so running this again for the same invoice adds
                ' duplicate lines to an existing file.
                lTextFile = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, System.Text.Encoding.ASCII)
                ' Rows arrive ordered by r.Row and r.Rack, not by serial number. In SQL Server,
                ' ascending order puts null rack values first.
                While lMasterRs.Read
                    ' The field order here is the import format, and each name must match a SQL
                    ' alias above. Adding, removing or moving a field shifts every later column
                    ' for the importer.
                    lstr = lMasterRs.Item("CNick").ToString
                    ' Vendor is the company name taken from mCompname, while CNick is the fixed
                    ' literal from the query.
                    lstr = lstr & "|" & lMasterRs.Item("Vendor")
                    lstr = lstr & "|" & lMasterRs.Item("CUCode")
                    lstr = lstr & "|" & lMasterRs.Item("Customer")
                    lstr = lstr & "|" & lMasterRs.Item("AreaName")
                    lstr = lstr & "|" & lMasterRs.Item("city")
                    lstr = lstr & "|" & lMasterRs.Item("pin")
                    lstr = lstr & "|" & lMasterRs.Item("GSTvno").ToString
                    lstr = lstr & "|" & lMasterRs.Item("vdt")
                    lstr = lstr & "|" & lMasterRs.Item("Ordno")
                    lstr = lstr & "|" & lMasterRs.Item("Orddt")
                    lstr = lstr & "|" & lMasterRs.Item("Transport")
                    lstr = lstr & "|" & lMasterRs.Item("Freight")
                    lstr = lstr & "|" & lMasterRs.Item("Paid")
                    lstr = lstr & "|" & lMasterRs.Item("LRNO")
                    lstr = lstr & "|" & lMasterRs.Item("LRDate")
                    ' CreditDays is a.CrLimitLock converted to int in the query.
                    lstr = lstr & "|" & lMasterRs.Item("CreditDays")
                    lstr = lstr & "|" & lMasterRs.Item("AD")
                    lstr = lstr & "|" & lMasterRs.Item("LS")
                    lstr = lstr & "|" & lMasterRs.Item("TX")
                    ' Holds the same invoice-wide total on each line, not a per-item amount.
                    lstr = lstr & "|" & lMasterRs.Item("TotInvAmt")
                    lstr = lstr & "|" & lMasterRs.Item("CNote")
                    lstr = lstr & "|" & lMasterRs.Item("MfgrNick")
                    lstr = lstr & "|" & lMasterRs.Item("Manufacturer")
                    lstr = lstr & "|" & lMasterRs.Item("PrCode")
                    lstr = lstr & "|" & lMasterRs.Item("Prname")
                    ' Its value is whatever column expression the caller passed in lPicPack.
                    lstr = lstr & "|" & lMasterRs.Item("pack")
                    lstr = lstr & "|" & lMasterRs.Item("MyType")
                    lstr = lstr & "|" & lMasterRs.Item("MyMode")
                    lstr = lstr & "|" & lMasterRs.Item("BatchNo")
                    ' Built as '01-' plus the first two expiry characters plus '-20' plus the last
                    ' two. For example, '0926' gives '01-09-2026'. An empty or null expiry gives
                    ' an empty field.
                    lstr = lstr & "|" & lMasterRs.Item("Expdt")
                    ' Both quantities are divided by i.unit and converted to int, which truncates.
                    ' For example, Qty 25 with unit 10 gives 2 and drops the half unit.
                    lstr = lstr & "|" & lMasterRs.Item("qty")
                    lstr = lstr & "|" & lMasterRs.Item("fqty")
                    ' Sums ScmPerAmt and hsamt at two decimals with no isnull, unlike the GST
                    ' columns, so a null in either column makes the whole value null.
                    lstr = lstr & "|" & lMasterRs.Item("SchQtyAdjInAmt")
                    lstr = lstr & "|" & lMasterRs.Item("Rate")
                    ' GrsAmt and NetAmt both come from E.NetAmt, and Rate and PTR both come from
                    ' E.Trate, so each pair always carries the same value.
                    lstr = lstr & "|" & lMasterRs.Item("GrsAmt")
                    lstr = lstr & "|" & lMasterRs.Item("PTR")
                    lstr = lstr & "|" & lMasterRs.Item("MRP")
                    lstr = lstr & "|" & lMasterRs.Item("WPPer")
                    lstr = lstr & "|" & lMasterRs.Item("OctroiPer")
                    lstr = lstr & "|" & lMasterRs.Item("SchRate")
                    lstr = lstr & "|" & lMasterRs.Item("Scmper")
                    lstr = lstr & "|" & lMasterRs.Item("CDPer")
                    lstr = lstr & "|" & lMasterRs.Item("TDPer")
                    lstr = lstr & "|" & lMasterRs.Item("CSTPer")
                    lstr = lstr & "|" & lMasterRs.Item("VatPer")
                    lstr = lstr & "|" & lMasterRs.Item("NetAmt")
                    lstr = lstr & "|" & lMasterRs.Item("Remark")
                    ' LOCA and LOCN are blank when i.Location is 'UNSURE' or empty. Otherwise they
                    ' come from the left-joined Rack row.
                    lstr = lstr & "|" & lMasterRs.Item("LOCA")
                    lstr = lstr & "|" & lMasterRs.Item("LOCN")
                    lstr = lstr & "|" & lMasterRs.Item("KeepWatch")
                    lstr = lstr & "|" & lMasterRs.Item("DivNick")
                    lstr = lstr & "|" & lMasterRs.Item("MyTypeId")
                    ' Carries E.srlno, which keeps the invoice serial number available because the
                    ' lines are written in rack order.
                    lstr = lstr & "|" & lMasterRs.Item("MyItemNo")
                    lstr = lstr & "|" & lMasterRs.Item("PTS")
                    lstr = lstr & "|" & lMasterRs.Item("Barcode")
                    ' VGSTIN is the seller GSTIN from mGstin, while CGSTIN is the customer's GSTNo
                    ' from acm.
                    lstr = lstr & "|" & lMasterRs.Item("VGSTIN")
                    lstr = lstr & "|" & lMasterRs.Item("CGSTIN")
                    lstr = lstr & "|" & lMasterRs.Item("HSNCode")
                    ' Each GST rate and amount is null-defaulted to 0.00 and converted to two
                    ' decimals in the query, so these fields are never empty.
                    lstr = lstr & "|" & lMasterRs.Item("IGST")
                    lstr = lstr & "|" & lMasterRs.Item("IGSTAmt")
                    lstr = lstr & "|" & lMasterRs.Item("CGST")
                    lstr = lstr & "|" & lMasterRs.Item("CGSTAmt")
                    lstr = lstr & "|" & lMasterRs.Item("SGST")
                    lstr = lstr & "|" & lMasterRs.Item("SGSTAmt")
                    lstr = lstr & "|" & lMasterRs.Item("GCCESSPer")
                    lstr = lstr & "|" & lMasterRs.Item("GCCESSAmt")
                    lstr = lstr & "|" & lMasterRs.Item("UR")
                    lstr = lstr & "|" & lMasterRs.Item("EWBN")
                    ' MCode is the manufacturer's Altercode from Company, the last field of the
                    ' layout.
                    lstr = lstr & "|" & lMasterRs.Item("MCode")

                    ' Single quotes in any field become backticks. Pipes inside data are left as
                    ' they are.
                    lstr = Replace(lstr, "'", "`")
                    lTextFile.WriteLine(lstr)
                End While
            End If
            ' Closes the reader on the normal path. The Finally block repeats the close so the
            ' reader is also released when an exception is thrown mid-read.
            lMasterRs.Close()
        Catch ex As Exception
            ' Lines written before the failure stay in the file, because the writer is still
            ' closed in Finally.
            CreateTextFile("ErrlogText_Medica.txt", mStrsql & vbCrLf & ex.Message)
        Finally
            ' Finally runs on success and on failure, so both the reader and the file are released
            ' whichever path was taken.
            If lMasterRs IsNot Nothing Then lMasterRs.Close()
            If lTextFile IsNot Nothing Then
                ' Closing the writer flushes buffered lines to disk, including those written
                ' before an exception.
                lTextFile.Close()
            End If
        End Try
    End Sub

End Class
