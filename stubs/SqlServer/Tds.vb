' Part of the SQL Server stand-in: writing TDS tokens and result sets.

''' <summary>A TDS message being built; every number little-endian.</summary>
Friend Class Tds
    ' SQL_Latin1_General_CP1_CI_AS: LCID 1033, case-insensitive, sort order 52.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly mOut As New MemoryStream

    Public Function U8(ByVal lValue As Integer) As Tds
        mOut.WriteByte(CByte(lValue And 255))
        Return Me
    End Function

    Public Function Bytes(ByVal lValue As Byte()) As Tds
        mOut.Write(lValue, 0, lValue.Length)
        Return Me
    End Function

    Public Function U16(ByVal lValue As Integer) As Tds
        Return Bytes(BitConverter.GetBytes(CUShort(lValue And &HFFFF)))
    End Function

    Public Function I32(ByVal lValue As Integer) As Tds
        Return Bytes(BitConverter.GetBytes(lValue))
    End Function

    Public Function I64(ByVal lValue As Long) As Tds
        Return Bytes(BitConverter.GetBytes(lValue))
    End Function

    ''' <summary>UCS-2 text after its length in characters, in one byte.</summary>
    Public Function BVarChar(ByVal lValue As String) As Tds
        Return U8(lValue.Length).Bytes(Text.Encoding.Unicode.GetBytes(lValue))
    End Function

    ''' <summary>UCS-2 text after its length in characters, in two bytes.</summary>
    Public Function USVarChar(ByVal lValue As String) As Tds
        Return U16(lValue.Length).Bytes(Text.Encoding.Unicode.GetBytes(lValue))
    End Function

    ''' <summary>A token with a two-byte length: its type, its length, then what lBody writes.</summary>
    Public Sub Token(ByVal lType As Byte, ByVal lBody As Action(Of Tds))
        Dim lInner As New Tds
        lBody(lInner)
        Dim lBytes As Byte() = lInner.ToArray
        U8(lType).U16(lBytes.Length).Bytes(lBytes)
    End Sub

    Public Function ToArray() As Byte()
        Return mOut.ToArray
    End Function
End Class

''' <summary>A PostgreSQL result as COLMETADATA and ROW tokens.</summary>
Friend Module ResultSet
    Private Enum Kind
        Int4
        Int8
        Dec
        Flt
        Bit
        DateOnly
        DateAndTime
        Text
        LongText
    End Enum

    ''' <summary>Writes the columns and every row of the reader's current result; returns the row count.</summary>
    Public Function Write(ByVal lOut As Tds, ByVal lReader As Npgsql.NpgsqlDataReader) As Long
        Dim lRows As New List(Of Object())
        While lReader.Read()
            Dim lRow(lReader.FieldCount - 1) As Object
            lReader.GetValues(lRow)
            lRows.Add(lRow)
        End While
        Dim lCount As Integer = lReader.FieldCount
        Dim lKinds(lCount - 1) As Kind, lScales(lCount - 1) As Integer
        lOut.U8(&H81).U16(lCount)
        For c As Integer = 0 To lCount - 1
            Dim lColumn As Integer = c
            Dim lValues = lRows.Select(Function(r) r(lColumn)).Where(Function(v) Not IsDBNull(v))
            lKinds(c) = KindOf(lReader.GetFieldType(c), lReader.GetDataTypeName(c), lValues)
            If lKinds(c) = Kind.Dec Then lScales(c) = lValues.Select(Function(v) (Decimal.GetBits(CDec(v))(3) >> 16) And 255).DefaultIfEmpty(0).Max()
            lOut.I32(0).U16(1)
            Select Case lKinds(c)
                Case Kind.Int4 : lOut.U8(&H26).U8(4)
                Case Kind.Int8 : lOut.U8(&H26).U8(8)
                Case Kind.Dec : lOut.U8(&H6A).U8(17).U8(38).U8(lScales(c))
                Case Kind.Flt : lOut.U8(&H6D).U8(8)
                Case Kind.Bit : lOut.U8(&H68).U8(1)
                Case Kind.DateOnly : lOut.U8(&H28)
                Case Kind.DateAndTime : lOut.U8(&H6F).U8(8)
                Case Kind.Text : lOut.U8(&HE7).U16(8000).Bytes(Tds.Collation)
                Case Kind.LongText : lOut.U8(&HE7).U16(&HFFFF).Bytes(Tds.Collation)
            End Select
            lOut.BVarChar(lReader.GetName(c))
        Next
        For Each lRow As Object() In lRows
            lOut.U8(&HD1)
            For c As Integer = 0 To lCount - 1
                WriteValue(lOut, lKinds(c), lScales(c), lRow(c))
            Next
        Next
        Return lRows.Count
    End Function

    Private Function KindOf(ByVal lType As Type, ByVal lTypeName As String, ByVal lValues As IEnumerable(Of Object)) As Kind
        If lType Is GetType(Short) OrElse lType Is GetType(Integer) Then Return Kind.Int4
        If lType Is GetType(Long) Then Return Kind.Int8
        If lType Is GetType(Decimal) Then Return Kind.Dec
        If lType Is GetType(Double) OrElse lType Is GetType(Single) Then Return Kind.Flt
        If lType Is GetType(Boolean) Then Return Kind.Bit
        If lType Is GetType(DateTime) Then Return If(lTypeName = "date", Kind.DateOnly, Kind.DateAndTime)
        Return If(lValues.Any(Function(v) v.ToString.Length > 4000), Kind.LongText, Kind.Text)
    End Function

    Private Sub WriteValue(ByVal lOut As Tds, ByVal lKind As Kind, ByVal lScale As Integer, ByVal lValue As Object)
        Dim lNull As Boolean = IsDBNull(lValue)
        Select Case lKind
            Case Kind.Text
                If lNull Then lOut.U16(&HFFFF) Else lOut.U16(lValue.ToString.Length * 2).Bytes(Text.Encoding.Unicode.GetBytes(lValue.ToString))
            Case Kind.LongText
                ' PLP: the total length, the text as one chunk, then a chunk of length 0.
                If lNull Then
                    lOut.I64(-1)
                Else
                    Dim lBytes As Byte() = Text.Encoding.Unicode.GetBytes(lValue.ToString)
                    lOut.I64(lBytes.Length)
                    If lBytes.Length > 0 Then lOut.I32(lBytes.Length).Bytes(lBytes)
                    lOut.I32(0)
                End If
            Case Else
                If lNull Then
                    lOut.U8(0)
                    Return
                End If
                Select Case lKind
                    Case Kind.Int4 : lOut.U8(4).I32(Convert.ToInt32(lValue))
                    Case Kind.Int8 : lOut.U8(8).I64(Convert.ToInt64(lValue))
                    Case Kind.Flt : lOut.U8(8).Bytes(BitConverter.GetBytes(Convert.ToDouble(lValue)))
                    Case Kind.Bit : lOut.U8(1).U8(If(CBool(lValue), 1, 0))
                    Case Kind.DateOnly
                        Dim lDays As Integer = CDate(lValue).Subtract(DateTime.MinValue).Days
                        lOut.U8(3).U8(lDays).U8(lDays >> 8).U8(lDays >> 16)
                    Case Kind.DateAndTime
                        ' Days since 1900, then three-hundredths of a second since midnight.
                        Dim lDate As DateTime = CDate(lValue)
                        lOut.U8(8).I32((lDate.Date - New DateTime(1900, 1, 1)).Days).I32(CInt(lDate.TimeOfDay.TotalMilliseconds * 0.3))
                    Case Kind.Dec
                        ' A sign byte (1 for positive), then the value times 10^scale as a 128-bit integer.
                        Dim lNumber As Decimal = CDec(lValue), lFactor As Decimal = 1D
                        For i As Integer = 1 To lScale
                            lFactor *= 10D
                        Next
                        Dim lBits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(lNumber) * lFactor))
                        lOut.U8(17).U8(If(lNumber < 0, 0, 1)).I32(lBits(0)).I32(lBits(1)).I32(lBits(2)).I32(0)
                End Select
        End Select
    End Sub
End Module
