' Stand-in for SQL Server. It listens on loopback (port 1433, or the first argument) and speaks
' as much TDS 7.4 as Mono's SqlClient uses with the program's connection string: PRELOGIN without
' encryption, LOGIN7 with a SQL login, MARS session multiplexing (SMUX), SQL batches answered with
' result sets, row counts and SQL errors. Each batch goes to PostgreSQL (host and port from the
' second and third arguments, 127.0.0.1:5432 by default) on a connection opened with the TDS
' login's user, password and database, so PostgreSQL does the authentication. Before that, the
' T-SQL the program writes is rewritten into PostgreSQL's dialect (see TSql.vb).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Module Program
    Friend PgHost As String = "127.0.0.1"
    Friend PgPort As Integer = 5432

    Sub Main(ByVal args As String())
        If args.Length > 1 Then PgHost = args(1)
        If args.Length > 2 Then PgPort = CInt(args(2))
        Dim lListener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 1433))
        lListener.Start()
        Do
            Dim lClient As TcpClient = lListener.AcceptTcpClient()
            Dim lThread As New Thread(Sub() Call New TdsConnection(lClient).Run()) With {.IsBackground = True}
            lThread.Start()
        Loop
    End Sub

End Module

''' <summary>One client connection: the TDS handshake, then one SQL batch after another.</summary>
Friend Class TdsConnection
    Private Const PacketSize As Integer = 4096
    Private Const SmuxData As Byte = &H8, SmuxAck As Byte = &H2, SmuxSyn As Byte = &H1, SmuxFin As Byte = &H4
    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private mPg As NpgsqlConnection
    Private mMars As Boolean
    ' Per MARS session: the message being received, and the next sequence number to send.
    Private ReadOnly mPending As New Dictionary(Of Integer, MemoryStream)
    Private ReadOnly mSendSeq As New Dictionary(Of Integer, UInteger)
    Private mWindow As UInteger = 4

    Public Sub New(ByVal lClient As TcpClient)
        mClient = lClient
        mStream = lClient.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim lType As Byte, lMessage As Byte() = ReadPlainMessage(lType)
            If lType <> &H12 Then Return
            Dim lWantsMars As Boolean = PreloginMars(lMessage)
            SendPlain(&H4, PreloginReply(lWantsMars))
            lMessage = ReadPlainMessage(lType)
            If lType <> &H10 OrElse Not Login(lMessage) Then Return
            mMars = lWantsMars
            Do
                Dim lSession As Integer
                lMessage = ReadMessage(lType, lSession)
                Select Case lType
                    Case &H1 : Send(lSession, Batch(lMessage))
                    Case &H6 : Send(lSession, Done(&H20, 0))
                    Case Else : Send(lSession, ErrorReply("Request type " & lType & " is not supported here."))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As EndOfStreamException
        Finally
            If mPg IsNot Nothing Then mPg.Dispose()
            mClient.Close()
        End Try
    End Sub

#Region "Packets"

    Private Sub ReadFully(ByVal lBuffer As Byte(), ByVal lCount As Integer)
        Dim lDone As Integer = 0
        While lDone < lCount
            Dim lRead As Integer = mStream.Read(lBuffer, lDone, lCount - lDone)
            If lRead = 0 Then Throw New EndOfStreamException
            lDone += lRead
        End While
    End Sub

    ''' <summary>Reads TDS packets up to the one marked end-of-message; returns their payloads joined.</summary>
    Private Function ReadPlainMessage(ByRef lType As Byte) As Byte()
        Dim lMessage As New MemoryStream
        Do
            Dim lHeader(7) As Byte
            ReadFully(lHeader, 8)
            Dim lBody(((CInt(lHeader(2)) << 8) Or lHeader(3)) - 9) As Byte
            ReadFully(lBody, lBody.Length)
            lType = lHeader(0)
            lMessage.Write(lBody, 0, lBody.Length)
            If (lHeader(1) And 1) = 1 Then Return lMessage.ToArray
        Loop
    End Function

    ''' <summary>
    ''' With MARS every TDS packet comes inside an SMUX DATA header of 16 bytes; SYN opens a
    ''' session, FIN closes it, ACK moves the window. A client that is gone ends in EndOfStreamException.
    ''' </summary>
    Private Function ReadMessage(ByRef lType As Byte, ByRef lSession As Integer) As Byte()
        If Not mMars Then Return ReadPlainMessage(lType)
        Do
            Dim lHeader(15) As Byte
            ReadFully(lHeader, 16)
            lSession = BitConverter.ToUInt16(lHeader, 2)
            Dim lBody(CInt(BitConverter.ToUInt32(lHeader, 4)) - 17) As Byte
            ReadFully(lBody, lBody.Length)
            Dim lSeq As UInteger = BitConverter.ToUInt32(lHeader, 8)
            Select Case lHeader(1)
                Case SmuxSyn
                    mPending(lSession) = New MemoryStream
                    mSendSeq(lSession) = 0
                Case SmuxFin
                    mPending.Remove(lSession)
                Case SmuxData
                    mWindow = lSeq + 4UI
                    lType = lBody(0)
                    mPending(lSession).Write(lBody, 8, lBody.Length - 8)
                    If (lBody(1) And 1) = 1 Then
                        Dim lMessage As Byte() = mPending(lSession).ToArray
                        mPending(lSession) = New MemoryStream
                        Return lMessage
                    End If
                    SendSmux(lSession, SmuxAck, New Byte() {})
            End Select
        Loop
    End Function

    Private Sub SendPlain(ByVal lType As Byte, ByVal lMessage As Byte())
        For Each lPacket As Byte() In Packets(lType, lMessage)
            mStream.Write(lPacket, 0, lPacket.Length)
        Next
    End Sub

    Private Sub Send(ByVal lSession As Integer, ByVal lMessage As Byte())
        If Not mMars Then
            SendPlain(&H4, lMessage)
            Return
        End If
        For Each lPacket As Byte() In Packets(&H4, lMessage)
            SendSmux(lSession, SmuxData, lPacket)
        Next
    End Sub

    Private Sub SendSmux(ByVal lSession As Integer, ByVal lFlags As Byte, ByVal lBody As Byte())
        Dim lOut As New BinaryWriter(New MemoryStream)
        Dim lSeq As UInteger = mSendSeq(lSession)
        If lFlags = SmuxData Then mSendSeq(lSession) = lSeq + 1UI
        lOut.Write(CByte(&H53)) : lOut.Write(lFlags) : lOut.Write(CUShort(lSession))
        lOut.Write(CUInt(16 + lBody.Length)) : lOut.Write(lSeq) : lOut.Write(mWindow)
        lOut.Write(lBody)
        Dim lBytes As Byte() = CType(lOut.BaseStream, MemoryStream).ToArray
        mStream.Write(lBytes, 0, lBytes.Length)
    End Sub

    ''' <summary>Splits a message into TDS packets of at most PacketSize bytes, the last marked end-of-message.</summary>
    Private Shared Iterator Function Packets(ByVal lType As Byte, ByVal lMessage As Byte()) As IEnumerable(Of Byte())
        Dim lOffset As Integer = 0, lId As Integer = 1
        Do
            Dim lCount As Integer = Math.Min(PacketSize - 8, lMessage.Length - lOffset)
            Dim lLast As Boolean = lOffset + lCount = lMessage.Length
            Dim lPacket(lCount + 7) As Byte
            lPacket(0) = lType
            lPacket(1) = CByte(If(lLast, 1, 0))
            lPacket(2) = CByte((lCount + 8) >> 8) : lPacket(3) = CByte((lCount + 8) And 255)
            lPacket(6) = CByte(lId And 255)
            Array.Copy(lMessage, lOffset, lPacket, 8, lCount)
            Yield lPacket
            lOffset += lCount : lId += 1
            If lLast Then Exit Do
        Loop
    End Function

#End Region

#Region "Handshake"

    ''' <summary>Whether the client's PRELOGIN asks for MARS (option 4).</summary>
    Private Shared Function PreloginMars(ByVal lMessage As Byte()) As Boolean
        Dim i As Integer = 0
        While lMessage(i) <> &HFF
            If lMessage(i) = 4 Then Return lMessage((CInt(lMessage(i + 1)) << 8) Or lMessage(i + 2)) = 1
            i += 5
        End While
        Return False
    End Function

    ''' <summary>VERSION, ENCRYPTION (not supported, so all stays in clear text), INSTOPT, THREADID, MARS.</summary>
    Private Shared Function PreloginReply(ByVal lMars As Boolean) As Byte()
        Dim lData As Byte()() = {New Byte() {15, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {CByte(If(lMars, 1, 0))}}
        Dim lOut As New MemoryStream
        Dim lOffset As Integer = lData.Length * 5 + 1
        For i As Integer = 0 To lData.Length - 1
            lOut.Write(New Byte() {CByte(i), CByte(lOffset >> 8), CByte(lOffset And 255), 0, CByte(lData(i).Length)}, 0, 5)
            lOffset += lData(i).Length
        Next
        lOut.WriteByte(&HFF)
        For Each lItem As Byte() In lData
            lOut.Write(lItem, 0, lItem.Length)
        Next
        Return lOut.ToArray
    End Function

    ''' <summary>Reads user, password and database from LOGIN7 and logs in to PostgreSQL with them.</summary>
    Private Function Login(ByVal lMessage As Byte()) As Boolean
        Dim lField = Function(lAt As Integer) Text.Encoding.Unicode.GetString(lMessage, BitConverter.ToUInt16(lMessage, lAt), BitConverter.ToUInt16(lMessage, lAt + 2) * 2)
        Dim lUser As String = lField(40), lDatabase As String = lField(68)
        ' The password's bytes are sent with their nibbles swapped and XORed with A5.
        Dim lPwd As Byte() = Text.Encoding.Unicode.GetBytes(lField(44))
        For i As Integer = 0 To lPwd.Length - 1
            Dim b As Integer = lPwd(i) Xor &HA5
            lPwd(i) = CByte(((b << 4) Or (b >> 4)) And 255)
        Next
        Try
            mPg = New NpgsqlConnection(New NpgsqlConnectionStringBuilder With {
                .Host = PgHost, .Port = PgPort, .Username = lUser, .Password = Text.Encoding.Unicode.GetString(lPwd),
                .Database = If(lDatabase = "", lUser, lDatabase), .Pooling = False}.ConnectionString)
            mPg.Open()
        Catch ex As Exception
            SendPlain(&H4, ErrorReply("Login failed for user '" & lUser & "'. " & ex.Message, 18456, 14))
            Return False
        End Try
        Dim lOut As New Tds
        lOut.Token(&HE3, Sub(t) t.U8(1).BVarChar(mPg.Database).BVarChar(""))
        lOut.Token(&HE3, Sub(t) t.U8(7).U8(5).Bytes(Tds.Collation).U8(0))
        lOut.Token(&HE3, Sub(t) t.U8(4).BVarChar(CStr(PacketSize)).BVarChar(""))
        lOut.Token(&HAD, Sub(t) t.U8(1).Bytes({&H74, 0, 0, 4}).BVarChar("SqlServer stand-in").Bytes({15, 0, 0, 0}))
        lOut.Bytes(Done(0, 0))
        SendPlain(&H4, lOut.ToArray)
        Return True
    End Function

#End Region

#Region "Batches"

    ''' <summary>Runs a SQL batch (after its ALL_HEADERS) on PostgreSQL and answers with its results.</summary>
    Private Function Batch(ByVal lMessage As Byte()) As Byte()
        Dim lSkip As Integer = CInt(BitConverter.ToUInt32(lMessage, 0))
        Dim lSql As String = TSql.ToPostgres(Text.Encoding.Unicode.GetString(lMessage, lSkip, lMessage.Length - lSkip))
        Dim lOut As New Tds
        Try
            Using lCmd As New NpgsqlCommand(lSql, mPg), lReader As NpgsqlDataReader = lCmd.ExecuteReader()
                Dim lTables As Integer = 0, lMore As Boolean
                Do
                    If lReader.FieldCount > 0 Then
                        Dim lRows As Long = ResultSet.Write(lOut, lReader)
                        lMore = lReader.NextResult()
                        lOut.Bytes(Done(&H10 Or If(lMore, 1, 0), lRows))
                        lTables += 1
                    Else
                        lMore = lReader.NextResult()
                    End If
                Loop While lMore
                If lTables = 0 Then lOut.Bytes(Done(&H10, Math.Max(lReader.RecordsAffected, 0), &HC5))
            End Using
        Catch ex As NpgsqlException
            Return ErrorReply(ex.Message)
        Catch ex As InvalidOperationException
            Return ErrorReply(ex.Message)
        End Try
        Return lOut.ToArray
    End Function

    ''' <summary>DONE: its status, the kind of statement (SELECT unless told), the row count.</summary>
    Private Shared Function Done(ByVal lStatus As Integer, ByVal lRows As Long, Optional ByVal lCommand As Integer = &HC1) As Byte()
        Return New Tds().U8(&HFD).U16(lStatus).U16(lCommand).I64(lRows).ToArray
    End Function

    ''' <summary>An ERROR token and a DONE marked as failed, which SqlClient raises as SqlException.</summary>
    Private Shared Function ErrorReply(ByVal lText As String, Optional ByVal lNumber As Integer = 50000, Optional ByVal lClass As Byte = 16) As Byte()
        Dim lOut As New Tds
        lOut.Token(&HAA, Sub(t) t.I32(lNumber).U8(1).U8(lClass).USVarChar(lText).BVarChar("SqlServer stand-in").BVarChar("").I32(1))
        Return lOut.Bytes(Done(2, 0)).ToArray
    End Function

#End Region

End Class
