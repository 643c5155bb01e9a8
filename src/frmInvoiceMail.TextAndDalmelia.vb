' Exports the invoice lines held in the table named by mTableName to disk in three layouts: a
' pipe-separated line per item with customer details, a comma-separated file with a header row,
' and a pipe-separated file in the same GST column layout. Each method builds its SQL in the
' shared mStrsql field, reads it through gClsDA.GetRecords and appends one output line per
' returned row. All three queries join the table to Item and Company, keep only rows whose
' quantity plus free quantity is above zero, and order by serial number. On an exception the query
' text and message go to an error log through CreateTextFile, and the reader and writer are closed
' in Finally.
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO

Partial Public Class frmInvoiceMail

    ''' <summary>
    ''' Appends one pipe-separated line per invoice item, with the customer name passed in as the
    ''' first field, to lfilename.
    ''' </summary>
    Private Sub CreateText(ByVal lfilename As String, ByVal lSmark As String, ByVal lCustName As String, ByVal lCustAltercode As String, ByVal lPicPack As String, ByVal lSbtype As String)
        Dim ln As String = String.Empty
        Dim lsw As StreamWriter = Nothing
        Dim LDr As SqlDataReader = Nothing
        Try
            ' lSmark is embedded as a quoted literal with apostrophes doubled, while lPicPack is
            ' spliced in unquoted as a SQL expression for the pack column. TotInvAmt is a subquery
            ' over the whole table, so every row carries the same invoice total rounded to whole
            ' units: for example, net 1000.40 plus tax 180.20 gives 1181.00. Qty and Fqty are
            ' divided by the item's unit.
            mStrsql = "select '" & Replace(lSmark, "'", "''") & "' as vno,Convert(nvarchar,(E.vdt),103) as vdt,c.Name as CompName,E.Itemc,i.BarCode," & _
            "i.Name as ItName," & lPicPack & " as pack,E.Batch1, E.Expiry,E.Qty / i.unit as qty,E.Fqty/ i.unit as fqty," & _
            "E.HalfP,E.FTRate,E.Trate,E.MRP,E.Dis,E.Excise,E.Tax,E.AdnlVat,E.NetAmt,E.LocalCent, E.Scm1,E.Scm2,E.Scmper," & _
            "left(Convert(nvarchar,(E.vdt),103),2) as Invday,right(left(Convert(nvarchar,(E.vdt),103),5),2) as InvMonth," & _
            " right(Convert(nvarchar,(E.vdt),103),4) as Invyear,'1' as Expday,left(E.Expiry,2) as ExpMonth,right(E.Expiry,2) as Expyear," & _
            "i.escode, (select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as TotInvAmt,i.hsncode, " & _
            "case when i.cgst is null then 0 else i.cgst end as cgst," & _
            "case when i.sgst is null then 0 else i.sgst end as sgst, " & _
            "case when i.igst is null then 0 else i.igst end as igst,GSTvno from (" & mTableName & " E inner join Item i on E.Itemc = i.Code)" & _
            " inner join Company c on i.CompCode = c.Code where E.qty+E.fqty > 0 Order By E.Srlno"

            LDr = gClsDA.GetRecords(mStrsql)
            ' When the query returns no rows, no file is opened or created.
            If LDr.HasRows Then
                ' True makes the writer append to an existing file rather than replace it, and
                ' ASCII encoding turns any non-ASCII character into a question mark.
                lsw = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, System.Text.Encoding.ASCII)
                While LDr.Read
                    ln = ""
                    ' Each line starts with a separator, so field one is empty and the customer
                    ' name is field two.
                    ln = ln & "|" & lCustName
                    ' GSTvno fills the bill number slot; the vno column built from lSmark is not
                    ' written.
                    ln = ln & "|" & LDr("GSTvno")
                    ln = ln & "|" & LDr("vdt")
                    ln = ln & "|" & LDr("CompName")
                    ln = ln & "|" & LDr("Itemc")
                    ln = ln & "|" & LDr("BarCode")
                    ln = ln & "|" & LDr("ItName")
                    ln = ln & "|" & LDr("pack")
                    ln = ln & "|" & LDr("Batch1")
                    ln = ln & "|" & LDr("Expiry")
                    ln = ln & "|" & LDr("qty")
                    ln = ln & "|" & LDr("fqty")
                    ln = ln & "|" & LDr("HalfP")
                    ' Sale type "4" puts FTRate in this slot. Any other value writes Trate here,
                    ' and Trate is also the next field, so outside type 4 both fields are equal.
                    If lSbtype = "4" Then
                        ln = ln & "|" & LDr("FTRate")
                    Else
                        ln = ln & "|" & LDr("Trate")
                    End If
                    ln = ln & "|" & LDr("Trate")
                    ln = ln & "|" & LDr("MRP")
                    ln = ln & "|" & LDr("Dis")
                    ln = ln & "|" & LDr("Excise")
                    ' Two fixed zeros hold these positions in the layout.
                    ln = ln & "|" & "0"
                    ln = ln & "|" & "0"
                    ln = ln & "|" & LDr("NetAmt")
                    ln = ln & "|" & LDr("LocalCent")
                    ln = ln & "|" & LDr("Scm1")
                    ln = ln & "|" & LDr("Scm2")
                    ln = ln & "|" & LDr("Scmper")
                    ln = ln & "|" & LDr("escode")

                    ln = ln & "|" & LDr("hsncode")
                    ' The query already turns null rates into 0. Val then makes any zero value,
                    ' such as 0.00, print as a bare 0, while non-zero rates print as the reader
                    ' returns them.
                    ln = ln & "|" & IIf(Val(LDr("cgst")) = 0, 0, LDr("cgst"))
                    ln = ln & "|" & IIf(Val(LDr("sgst")) = 0, 0, LDr("sgst"))
                    ln = ln & "|" & IIf(Val(LDr("igst")) = 0, 0, LDr("igst"))


                    lsw.WriteLine(ln)
                End While
            End If
            ' A closed SqlDataReader can be closed again, so the second call in Finally is
            ' harmless; that call covers the exception path.
            LDr.Close()

        Catch ex As Exception
            ' mStrsql was assigned before the query ran, so the log records the exact SQL that
            ' failed.
            CreateTextFile("ErrlogText.txt", mStrsql & vbNewLine & ex.Message)
        Finally
            If LDr IsNot Nothing Then LDr.Close()
            If lsw IsNot Nothing Then lsw.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Appends a comma-separated GST export, with a header row, to lfilename.
    ''' </summary>
    Private Sub CreateCSV_DalmeliaGST(ByVal lfilename As String, ByVal lSmark As String, ByVal lPicPack As String)
        Dim lsw As StreamWriter = Nothing
        Dim LDr As SqlDataReader = Nothing
        Try
            ' Expiry is read as a month in its first two characters and a two-digit year in its
            ' last two, so "06/25" becomes "01-06-2025", while an empty or null expiry gives an
            ' empty string. itemvalue is the unit-converted quantity times the trade rate: Qty 20
            ' with unit 10 at Trate 45.50 gives 91.00. The scheme amount adds hsamt and ScmPerAmt
            ' with nulls as zero, and mGstin is embedded as a literal with apostrophes doubled.
            mStrsql = "select E.GSTVno as billno,Convert(nvarchar,(E.vdt),103) as billdate,E.srlno as [srno]," & _
             "i.BarCode,i.Name as ItName," & lPicPack & " as pack,c.Shortname as manf ,c.name as companyname," & _
             "E.Batch as batchno,case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt ,E.Trate as Rate,E.MRP," & _
             "convert(decimal(18,2),((E.Qty / i.unit) * E.Trate)) as itemvalue,convert(decimal(18,2),(E.Qty / i.unit)) as qnty," & _
             "convert(decimal(18,2),(E.Fqty/ i.unit)) as fqty,(isnull(E.hsamt,0.00) + isnull(E.ScmPerAmt,0.00)) as [ScmPerAmt]," & _
             "E.Dis as cd,E.Disamt as disc ,0 as cnno,0 as cnamount,0 as [add]," & _
             "(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as InvNetAmt,'' as [upc] ," & _
             "Convert(nvarchar,(E.vdt),103) as duedate,E.Trate as ptr,convert(decimal(18,2),isnull(E.SGST,0.00)) as [SGST],convert(decimal(18,2),isnull(E.SGSTAmt,0.00)) as [SGSTAmt] ," & _
             "convert(decimal(18,2),isnull(E.CGST,0.00)) as [CGST],convert(decimal(18,2),isnull(E.CGSTAmt,0.00)) as [CGSTAmt]," & _
            "convert(decimal(18,2),isnull(E.IGST,0.00)) as [IGST] ,convert(decimal(18,2),isnull(E.IGSTAmt,0.00)) as [IGSTAmt]," & _
            "convert(decimal(18,2),isnull(E.GSTCess,0.00)) as CESSPer,convert(decimal(18,2),isnull(E.GSTCessAmt,0.00)) as CESSAmt ," & _
            "isnull(E.HSNCode,'') as [HSNCode] ,'" & Replace(mGstin, "'", "''") & "' as gstin,'' as ewbno  from (" & mTableName & " E inner join Item i on E.Itemc = i.Code)" & _
            " inner join Company c on i.CompCode = c.Code where E.qty+E.fqty > 0 Order By E.Srlno "

            LDr = gClsDA.GetRecords(mStrsql)
            If LDr.HasRows Then
                lsw = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, System.Text.Encoding.ASCII)
                Dim ln As String
                ' The 36 header names match, by position, the 36 fields written per row, so adding
                ' or moving a field means changing both. Some names differ from the column read:
                ' itemcode carries BarCode, free carries fqty, scheme carries ScmPerAmt and netamt
                ' carries the invoice total.
                ln = "billno,billdate,srno,itemcode,itemdescription,packing,manf,companyname,batchno,expdt,rate,mrp,itemvalue,qnty,free,scheme,cd,disc,cnno,cnamount," & _
                    "add,netamt,upc,duedate,ptr,sgstper,sgstamt,cgstper,cgstamt,igstper,igstamt,cessper,cessamt,hsncode,gstin,ewbno"
                ' The file is opened in append mode, so this header is written every time the
                ' method finds rows.
                lsw.WriteLine(ln)
                While LDr.Read
                    ln = LDr("billno").ToString
                    ln = ln & "," & LDr("billdate")
                    ln = ln & "," & LDr("srno")
                    ln = ln & "," & LDr("BarCode")
                    ' Only item name, pack and company name pass through CsvField; every other
                    ' field is written as the reader returns it.
                    ln = ln & "," & CsvField(LDr("ItName"))
                    ln = ln & "," & CsvField(LDr("pack"))
                    ln = ln & "," & LDr("manf").ToString
                    ln = ln & "," & CsvField(LDr("companyname"))
                    ln = ln & "," & LDr("batchno")
                    ln = ln & "," & LDr("Expdt")
                    ln = ln & "," & LDr("Rate")
                    ln = ln & "," & LDr("MRP")
                    ln = ln & "," & LDr("itemvalue")
                    ln = ln & "," & LDr("qnty")
                    ln = ln & "," & LDr("fqty")
                    ln = ln & "," & LDr("ScmPerAmt")
                    ln = ln & "," & LDr("cd")
                    ln = ln & "," & LDr("disc")
                    ln = ln & "," & LDr("cnno")
                    ln = ln & "," & LDr("cnamount")
                    ln = ln & "," & LDr("add")
                    ' This is the whole-invoice total from the subquery, repeated on every row.
                    ln = ln & "," & LDr("InvNetAmt")
                    ln = ln & "," & LDr("upc")
                    ' duedate is the same formatted value as billdate.
                    ln = ln & "," & LDr("duedate")
                    ln = ln & "," & LDr("ptr")
                    ln = ln & "," & LDr("SGST")
                    ln = ln & "," & LDr("SGSTAmt")
                    ln = ln & "," & LDr("CGST")
                    ln = ln & "," & LDr("CGSTAmt")
                    ln = ln & "," & LDr("IGST")
                    ln = ln & "," & LDr("IGSTAmt")
                    ln = ln & "," & LDr("CESSPer")
                    ln = ln & "," & LDr("CESSAmt")
                    ln = ln & "," & LDr("HSNCode")
                    ln = ln & "," & LDr("gstin")
                    ln = ln & "," & LDr("ewbno")
                    ' Every apostrophe anywhere on the finished line becomes a backtick before the
                    ' line is written.
                    ln = Replace(ln, "'", "`")
                    lsw.WriteLine(ln)
                End While
            End If
            LDr.Close()

        Catch ex As Exception
            ' This method logs to its own file, while both pipe-separated exporters share
            ' ErrlogText.txt.
            CreateTextFile("Errlog_DalmeliaGST.txt", mStrsql & vbNewLine & ex.Message)
        Finally
            If LDr IsNot Nothing Then LDr.Close()
            If lsw IsNot Nothing Then lsw.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Appends the same fields in the same order as CreateCSV_DalmeliaGST, but pipe-separated,
    ''' without a header and without a leading separator.
    ''' </summary>
    Private Sub CreateText_DalmeliaGST(ByVal lfilename As String, ByVal lSmark As String, ByVal lPicPack As String)
        Dim ln As String = String.Empty
        Dim lsw As StreamWriter = Nothing
        Dim LDr As SqlDataReader = Nothing
        Try
            ' The query text matches CreateCSV_DalmeliaGST, so the two outputs differ only in
            ' separator, header and the CsvField treatment of three fields.
            mStrsql = "select E.GSTVno as billno,Convert(nvarchar,(E.vdt),103) as billdate,E.srlno as [srno]," & _
             "i.BarCode,i.Name as ItName," & lPicPack & " as pack,c.Shortname as manf ,c.name as companyname," & _
             "E.Batch as batchno,case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt ,E.Trate as Rate,E.MRP," & _
             "convert(decimal(18,2),((E.Qty / i.unit) * E.Trate)) as itemvalue,convert(decimal(18,2),(E.Qty / i.unit)) as qnty," & _
             "convert(decimal(18,2),(E.Fqty/ i.unit)) as fqty,(isnull(E.hsamt,0.00) + isnull(E.ScmPerAmt,0.00)) as [ScmPerAmt]," & _
             "E.Dis as cd,E.Disamt as disc ,0 as cnno,0 as cnamount,0 as [add]," & _
             "(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as InvNetAmt,'' as [upc] ," & _
             "Convert(nvarchar,(E.vdt),103) as duedate,E.Trate as ptr,convert(decimal(18,2),isnull(E.SGST,0.00)) as [SGST],convert(decimal(18,2),isnull(E.SGSTAmt,0.00)) as [SGSTAmt] ," & _
             "convert(decimal(18,2),isnull(E.CGST,0.00)) as [CGST],convert(decimal(18,2),isnull(E.CGSTAmt,0.00)) as [CGSTAmt]," & _
            "convert(decimal(18,2),isnull(E.IGST,0.00)) as [IGST] ,convert(decimal(18,2),isnull(E.IGSTAmt,0.00)) as [IGSTAmt]," & _
            "convert(decimal(18,2),isnull(E.GSTCess,0.00)) as CESSPer,convert(decimal(18,2),isnull(E.GSTCessAmt,0.00)) as CESSAmt ," & _
            "isnull(E.HSNCode,'') as [HSNCode] ,'" & Replace(mGstin, "'", "''") & "' as gstin,'' as ewbno  from (" & mTableName & " E inner join Item i on E.Itemc = i.Code)" & _
            " inner join Company c on i.CompCode = c.Code where E.qty+E.fqty > 0 Order By E.Srlno "

            LDr = gClsDA.GetRecords(mStrsql)
            If LDr.HasRows Then
                lsw = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, System.Text.Encoding.ASCII)
                While LDr.Read
                    ln = LDr("billno").ToString
                    ln = ln & "|" & LDr("billdate")
                    ln = ln & "|" & LDr("srno")
                    ln = ln & "|" & LDr("BarCode")
                    ' Names go out unaltered here, so a pipe inside a name, pack or company name
                    ' would add an extra field to the line.
                    ln = ln & "|" & LDr("ItName")
                    ln = ln & "|" & LDr("pack")
                    ln = ln & "|" & LDr("manf").ToString
                    ln = ln & "|" & LDr("companyname")
                    ln = ln & "|" & LDr("batchno")
                    ln = ln & "|" & LDr("Expdt")
                    ln = ln & "|" & LDr("Rate")
                    ln = ln & "|" & LDr("MRP")
                    ln = ln & "|" & LDr("itemvalue")
                    ln = ln & "|" & LDr("qnty")
                    ln = ln & "|" & LDr("fqty")
                    ln = ln & "|" & LDr("ScmPerAmt")
                    ln = ln & "|" & LDr("cd")
                    ln = ln & "|" & LDr("disc")
                    ln = ln & "|" & LDr("cnno")
                    ln = ln & "|" & LDr("cnamount")
                    ln = ln & "|" & LDr("add")
                    ln = ln & "|" & LDr("InvNetAmt")
                    ln = ln & "|" & LDr("upc")
                    ln = ln & "|" & LDr("duedate")
                    ln = ln & "|" & LDr("ptr")
                    ln = ln & "|" & LDr("SGST")
                    ln = ln & "|" & LDr("SGSTAmt")
                    ln = ln & "|" & LDr("CGST")
                    ln = ln & "|" & LDr("CGSTAmt")
                    ln = ln & "|" & LDr("IGST")
                    ln = ln & "|" & LDr("IGSTAmt")
                    ln = ln & "|" & LDr("CESSPer")
                    ln = ln & "|" & LDr("CESSAmt")
                    ln = ln & "|" & LDr("HSNCode")
                    ln = ln & "|" & LDr("gstin")
                    ln = ln & "|" & LDr("ewbno")
                    ' As in the CSV export, apostrophes on the whole line are swapped for
                    ' backticks.
                    ln = Replace(ln, "'", "`")
                    lsw.WriteLine(ln)
                End While
            End If
            LDr.Close()

        Catch ex As Exception
            ' This log file is shared with CreateText, so entries from both methods land together.
            CreateTextFile("ErrlogText.txt", mStrsql & vbNewLine & ex.Message)
        Finally
            If LDr IsNot Nothing Then LDr.Close()
            If lsw IsNot Nothing Then lsw.Close()
        End Try
    End Sub

End Class
