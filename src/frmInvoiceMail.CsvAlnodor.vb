' Builds invoice export files in two CSV layouts from the invoice line table named by mTableName,
' joined to Item and Company. Each method runs one query through gClsDA.GetRecords. Only when rows
' come back does it open the target file in append mode with ASCII encoding, write a leading line,
' then write one comma-joined line per invoice row in serial-number order. The query text is kept
' in the shared mStrsql field so that the catch block can log it with the exception message
' through CreateTextFile. The Finally block closes the reader and the writer on every path.
Imports System.Data.SqlClient
Partial Public Class frmInvoiceMail

    ''' <summary>
    ''' Writes the H/T layout: one H line with the mark, date and state, then a T line per row
    ''' carrying branch, item, batch, rates, quantities, discounts and GST rates and amounts.
    ''' </summary>
    Private Sub CreateCSV_AlnodorAICOD(ByVal lfilename As String, ByVal lSmark As String, ByVal lSuppcode As String, ByVal lCustName As String, ByVal lCustAltercode As String, ByVal lPicPack As String, ByVal lSbtype As String, ByVal lState As String, ByVal ldate As String)
        Dim mSqlSt As SqlDataReader = Nothing
        Dim oWriter As System.IO.StreamWriter = Nothing
        Dim mStr As String = ""
        Try
            ' Quotes are doubled in the branch code, company name and mark before they become
            ' literal columns. lPicPack must be a SQL expression, because it is placed in the text
            ' unquoted. Expiry is read as MMYY, so MMYY becomes Expiry 01MM20YY and Expdt
            ' 01-MM-20YY. Qty and free qty are divided by the item unit. TotInvAmt sums
            ' netamt+taxamt over the whole table, not only the filtered rows, rounds the sum to a
            ' whole unit and repeats it on every row. Lines whose qty+fqty is zero or less are
            ' dropped.
            mStrsql = "select '" & Replace(mBranch, "'", "''") & "' as BranchCode,'" & Replace(mCompname, "'", "''") & "' as BranchName,'" & Replace(lSmark, "'", "''") & "' as vno,replace(Convert(nvarchar,(E.vdt),103),'-','') as vdt,c.Name as CompName,E.Itemc,i.BarCode,i.Name as ItName," & lPicPack & " as pack,E.Batch1, '01'+LEFT(E.expiry,2) + '20'+RIGHT(E.Expiry,2) as  Expiry,E.Qty / i.unit as qty,E.Fqty/ i.unit as fqty,E.HalfP,E.FTRate,E.Trate,E.MRP,E.Dis,E.Excise,E.Tax,E.AdnlVat,E.NetAmt,E.LocalCent, " & _
            "E.Scm1,E.Scm2,E.Scmper,left(Convert(nvarchar,(E.vdt),103),2) as Invday,right(left(Convert(nvarchar,(E.vdt),103),5),2) as InvMonth, right(Convert(nvarchar,(E.vdt),103),4) as Invyear,'1' as Expday,left(E.Expiry,2) as ExpMonth,right(E.Expiry,2) as Expyear,(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as TotInvAmt," & _
            "i.hsncode,case when i.cgst is null then 0 else i.cgst end as cgst,case when i.sgst is null then 0 else i.sgst end as sgst ,case when i.igst is null then 0 else i.igst end as igst,GSTvno,E.SgstAmt,E.CgstAmt,E.IgstAmt,case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt,i.CompUPC,i.compcode,E.scmperamt,E.disamt from (" & mTableName & " E inner join Item i on E.Itemc = i.Code) inner join Company c on i.CompCode = c.Code where E.qty+E.fqty > 0 Order By E.Srlno"
            mSqlSt = gClsDA.GetRecords(mStrsql)

            ' With no rows, no file is opened and nothing is written.
            If mSqlSt.HasRows Then
                ' Passing True appends, so each call adds its own H line and rows after whatever
                ' the file already holds.
                oWriter = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, System.Text.Encoding.ASCII)

                ' The state value keeps a trailing space before the two closing empty fields.
                mStr = "H,1.0," & lSmark & "," & ldate & ",,,,,,,,,," & lState & " ,,"
                oWriter.WriteLine(mStr)

                While mSqlSt.Read
                    mStr = "T"
                    mStr &= "," & mSqlSt!BranchCode
                    mStr &= "," & mSqlSt!BranchName
                    mStr &= "," & mSqlSt!CompUPC
                    mStr &= "," & mSqlSt!Itemc
                    mStr &= "," & CsvField(mSqlSt!ItName)
                    mStr &= "," & CsvField(mSqlSt!pack)
                    mStr &= "," & CsvField(mSqlSt!CompName)
                    mStr &= "," & mSqlSt!Batch1.ToString
                    mStr &= "," & mSqlSt!Expiry
                    mStr &= "," & mSqlSt!FTRate
                    mStr &= "," & mSqlSt!Trate
                    mStr &= "," & mSqlSt!MRP
                    ' These two empty fields, like the pair after the last GST amount, hold fixed
                    ' positions in the T layout.
                    mStr &= ","
                    mStr &= ","
                    mStr &= "," & mSqlSt!qty
                    mStr &= "," & mSqlSt!fqty
                    mStr &= "," & mSqlSt!Dis
                    mStr &= "," & mSqlSt!Disamt
                    mStr &= "," & mSqlSt!Scmper
                    mStr &= "," & mSqlSt!Scmperamt
                    mStr &= "," & mSqlSt!NetAmt
                    ' IIf writes a plain 0 whenever Val reads the value as zero, so 0.00 comes out
                    ' as 0. Any other value is written as the reader returns it.
                    mStr &= "," & IIf(Val(mSqlSt!cgst) = 0, 0, mSqlSt!cgst)
                    mStr &= "," & IIf(Val(mSqlSt!SgstAmt) = 0, 0, mSqlSt!SgstAmt)
                    mStr &= "," & IIf(Val(mSqlSt!igst) = 0, 0, mSqlSt!igst)
                    mStr &= "," & IIf(Val(mSqlSt!IgstAmt) = 0, 0, mSqlSt!IgstAmt)
                    mStr &= "," & IIf(Val(mSqlSt!sgst) = 0, 0, mSqlSt!sgst)
                    mStr &= "," & IIf(Val(mSqlSt!cgstAmt) = 0, 0, mSqlSt!cgstAmt)
                    mStr &= ","
                    mStr &= ","
                    mStr &= "," & mSqlSt!hsncode
                    ' Every apostrophe in the finished line, including those in item and company
                    ' names, becomes a backtick.
                    mStr = Replace(mStr, "'", "`")
                    oWriter.WriteLine(mStr)
                End While
            End If
            mSqlSt.Close()
        Catch ex As Exception
            ' Lines written before the failure stay in the file, because Finally only closes the
            ' writer.
            CreateTextFile("ErrlogCSVBradelix1.txt", mStrsql + vbCrLf + ex.Message)
        Finally
            If mSqlSt IsNot Nothing Then mSqlSt.Close()
            If oWriter IsNot Nothing Then oWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the column-headed layout: a fixed row of column names, then one row per invoice line.
    ''' Customer name, customer alternate code and supplier code come from the parameters. The
    ''' voucher number, dates, item data, date parts and invoice total come from the query.
    ''' </summary>
    Private Sub CreateCSV_Alnodor(ByVal lfilename As String, ByVal lSmark As String, ByVal lSuppcode As String, ByVal lCustName As String, ByVal lCustAltercode As String, ByVal lPicPack As String, ByVal lSbtype As String)
        Dim mSqlSt As SqlDataReader = Nothing
        Dim oWriter As System.IO.StreamWriter = Nothing
        Dim mStr As String
        Try
            ' Uses the same joins and filter as the H/T query, but vdt stays in style 103
            ' (dd/mm/yyyy) and Expiry passes through raw. From dd/mm/yyyy, the left 2 characters
            ' give Invday, the right 2 of the left 5 give InvMonth and the right 4 give Invyear.
            ' ExpMonth and Expyear are the first and last two characters of Expiry.
            mStrsql = "select '" & Replace(lSmark, "'", "''") & "' as vno,Convert(nvarchar,(E.vdt),103) as vdt,c.Name as CompName,E.Itemc,i.BarCode,i.Name as ItName," & lPicPack & " as pack,E.Batch1, E.Expiry,E.Qty / i.unit as qty,E.Fqty/ i.unit as fqty,E.HalfP,E.FTRate,E.Trate,E.MRP,E.Dis,E.Excise,E.Tax,E.AdnlVat,E.NetAmt,E.LocalCent, " & _
            "E.Scm1,E.Scm2,E.Scmper,left(Convert(nvarchar,(E.vdt),103),2) as Invday,right(left(Convert(nvarchar,(E.vdt),103),5),2) as InvMonth, right(Convert(nvarchar,(E.vdt),103),4) as Invyear,'1' as Expday,left(E.Expiry,2) as ExpMonth,right(E.Expiry,2) as Expyear,(select convert(decimal(18,2),round(sum(netamt+taxamt),0)) from " & mTableName & ") as TotInvAmt," & _
            "i.hsncode,case when i.cgst is null then 0 else i.cgst end as cgst,case when i.sgst is null then 0 else i.sgst end as sgst ,case when i.igst is null then 0 else i.igst end as igst,GSTvno,E.SgstAmt,E.CgstAmt,E.IgstAmt,case when E.Expiry<>'' and E.expiry is not null then '01-'+LEFT(E.expiry,2) + '-20'+RIGHT(E.Expiry,2) else '' End as Expdt from (" & mTableName & " E inner join Item i on E.Itemc = i.Code) inner join Company c on i.CompCode = c.Code where E.qty+E.fqty > 0 Order By E.Srlno"
            mSqlSt = gClsDA.GetRecords(mStrsql)

            If mSqlSt.HasRows Then
                oWriter = My.Computer.FileSystem.OpenTextFileWriter(lfilename, True, System.Text.Encoding.ASCII)
                ' The 43 names match, in order, the 43 values appended for each row below.
                mStr = "SUPPLIER, BILL NO., DATE, COMPANY, CODE, BARCODE, ITEM NAME, PACK, BATCH, EXPIRY, QTY, F.QTY, HALFP, FTRATE, SRATE, MRP, DIS, EXCISE, VAT, ADNLVAT, AMOUNT, LOCALCENT, SCM1, SCM2, SCMPER, CUSTCODE, INVDAY, INVMONTH, INVYEAR, EXPDAY, EXPMONTH, EXPYEAR, SUPPCODE, INV.AMT, CGST, SGST, IGST, HSNCode, CGSTAmt, SGSTAmt, IGSTAmt, EXPDT, CUSTORDNO"
                oWriter.WriteLine(mStr)
                While mSqlSt.Read
                    mStr = lCustName
                    ' The BILL NO. column takes GSTvno from the row rather than lSmark.
                    mStr &= "," & mSqlSt!GSTvno
                    mStr &= "," & mSqlSt!vdt
                    mStr &= "," & CsvField(mSqlSt!CompName)
                    mStr &= "," & mSqlSt!Itemc
                    mStr &= "," & mSqlSt!BarCode
                    mStr &= "," & CsvField(mSqlSt!ItName)
                    mStr &= "," & CsvField(mSqlSt!pack)
                    mStr &= "," & mSqlSt!Batch1.ToString
                    mStr &= "," & mSqlSt!Expiry
                    mStr &= "," & mSqlSt!qty
                    mStr &= "," & mSqlSt!fqty
                    mStr &= "," & mSqlSt!HalfP
                    ' When lSbtype is "4", FTRate fills the FTRATE column. Any other value repeats
                    ' Trate there, so FTRATE and SRATE then hold the same figure.
                    If lSbtype = "4" Then
                        mStr &= "," & mSqlSt!FTRate
                    Else
                        mStr &= "," & mSqlSt!Trate
                    End If
                    mStr &= "," & mSqlSt!Trate
                    mStr &= "," & mSqlSt!MRP
                    mStr &= "," & mSqlSt!Dis
                    mStr &= "," & mSqlSt!Excise
                    ' VAT and ADNLVAT are always written as 0.
                    mStr &= ",0"
                    mStr &= ",0"
                    mStr &= "," & mSqlSt!NetAmt
                    mStr &= "," & mSqlSt!LocalCent
                    mStr &= "," & mSqlSt!Scm1
                    mStr &= "," & mSqlSt!Scm2
                    mStr &= "," & mSqlSt!Scmper
                    mStr &= "," & lCustAltercode
                    mStr &= "," & mSqlSt!Invday
                    mStr &= "," & mSqlSt!InvMonth
                    mStr &= "," & mSqlSt!Invyear
                    mStr &= "," & mSqlSt!Expday
                    mStr &= "," & mSqlSt!ExpMonth
                    mStr &= "," & mSqlSt!ExpYear
                    mStr &= "," & lSuppcode
                    mStr &= "," & mSqlSt!TotInvAmt
                    ' Rates and amounts that Val reads as zero collapse to a plain 0, as in the
                    ' H/T layout.
                    mStr &= "," & IIf(Val(mSqlSt!cgst) = 0, 0, mSqlSt!cgst)
                    mStr &= "," & IIf(Val(mSqlSt!sgst) = 0, 0, mSqlSt!sgst)
                    mStr &= "," & IIf(Val(mSqlSt!igst) = 0, 0, mSqlSt!igst)
                    mStr &= "," & mSqlSt!hsncode
                    mStr &= "," & IIf(Val(mSqlSt!cgstAmt) = 0, 0, mSqlSt!cgstAmt)
                    mStr &= "," & IIf(Val(mSqlSt!SgstAmt) = 0, 0, mSqlSt!SgstAmt)
                    mStr &= "," & IIf(Val(mSqlSt!IgstAmt) = 0, 0, mSqlSt!IgstAmt)
                    mStr &= "," & mSqlSt!Expdt
                    ' CUSTORDNO is always written as 0.
                    mStr &= ",0"
                    mStr = Replace(mStr, "'", "`")
                    oWriter.WriteLine(mStr)
                End While
            End If
            mSqlSt.Close()
        Catch ex As Exception
            ' Failures are logged to a different file name from the H/T method, so the two
            ' layouts' errors stay apart.
            CreateTextFile("ErrlogCSVBradelix.txt", mStrsql + vbCrLf + ex.Message)
        Finally
            If mSqlSt IsNot Nothing Then mSqlSt.Close()
            If oWriter IsNot Nothing Then oWriter.Close()
        End Try
    End Sub

End Class
