' Stand-in for SQL Server, which can't be had here: it speaks SQL Server's wire protocol (TDS 7.4)
' on 127.0.0.1 just far enough for System.Data.SqlClient (pre-login without encryption, login,
' SQL batches, sp_executesql RPCs, transactions, result sets and errors) and hands each statement
' and its parameters unchanged to SQLite, one SQLite connection per client connection.
' Start: dotnet run --project stubs/SqlServerStandIn -- <port> <sqlite file>
Public Class TdsServer
    Private objListener As TcpListener
    Private strDbFile As String

    Public Shared Sub Main(args As String())
        Dim objServer As New TdsServer(CInt(args(0)), args(1))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & objServer.Port & " with " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 (port 0 takes a free one) and serves every client on its own thread.
    ''' </summary>
    Public Sub New(parPort As Integer, parDbFile As String)
        strDbFile = parDbFile
        objListener = New TcpListener(IPAddress.Loopback, parPort)
        objListener.Start()
        Dim objThread As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        objThread.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(objListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub AcceptClients()
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Dim objThread As New Thread(Sub() Serve(objClient)) With {.IsBackground = True}
            objThread.Start()
        Loop
    End Sub

    Private Sub Serve(parClient As TcpClient)
        Try
            Using objClient As TcpClient = parClient, objDb As New SqliteConnection("Data Source=" & strDbFile)
                objDb.Open()
                Execute(New BinaryWriter(Stream.Null), objDb, "PRAGMA journal_mode=WAL", Nothing, False)
                ' SCOPE_IDENTITY here is SQLite's last inserted rowid on this connection: a
                ' bigint, 0 before any insert and not limited to the current batch. SQL Server's
                ' SCOPE_IDENTITY returns numeric(38,0), only for the current scope, and NULL when
                ' nothing was inserted there.
                objDb.CreateFunction(Of Long)("SCOPE_IDENTITY", Function() SQLitePCL.raw.sqlite3_last_insert_rowid(objDb.Handle))
                objClient.NoDelay = True
                Dim objStream As NetworkStream = objClient.GetStream()
                Dim lngTransId As Long = 0
                Dim intType As Integer
                Dim arrMsg As Byte() = Nothing
                Do While ReadMessage(objStream, intType, arrMsg)
                    Dim objOut As New MemoryStream
                    Dim w As New BinaryWriter(objOut)
                    Dim r As New BinaryReader(New MemoryStream(arrMsg))
                    ' Batches, RPCs and transaction requests start with ALL_HEADERS: skip them.
                    If intType = 1 OrElse intType = 3 OrElse intType = 14 Then r.BaseStream.Position = r.ReadInt32()
                    Select Case intType
                        Case &H12 ' pre-login: version, and encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 16, 0, 0, 0, 2})
                        Case &H10 ' login: any login is accepted
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                            Dim strName As String = "SqlServerStandIn"
                            w.Write(CByte(&HAD)) : w.Write(CUShort(10 + strName.Length * 2)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
                            WriteBVarChar(w, strName) : w.Write(New Byte() {16, 0, 0, 0})
                            WriteDone(w, &HFD, 0, 0, 0)
                        Case 1 ' SQL batch
                            Execute(w, objDb, Encoding.Unicode.GetString(r.ReadBytes(CInt(r.BaseStream.Length - r.BaseStream.Position))), Nothing, False)
                        Case 3 ' RPC: sp_executesql(statement, declarations, parameters...)
                            ' Every RPC is treated as sp_executesql, unlike SQL Server, which
                            ' calls the named procedure. The procedure name or id is skipped
                            ' unread, the first parameter runs as the statement, and the second,
                            ' the declarations, is dropped.
                            Dim intNameLen As Integer = r.ReadUInt16()
                            r.ReadBytes(If(intNameLen = &HFFFF, 2, intNameLen * 2) + 2)
                            Dim lstValues As New List(Of SqliteParameter)
                            Do While r.BaseStream.Position < r.BaseStream.Length
                                Dim strParName As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                                r.ReadByte()
                                lstValues.Add(New SqliteParameter(strParName, ReadValue(r)))
                            Loop
                            Execute(w, objDb, lstValues(0).Value, lstValues.Skip(2), True)
                        Case 14 ' transaction manager: begin, commit, rollback
                            Dim intRequest As Integer = r.ReadUInt16()
                            Dim objResult As New MemoryStream
                            Dim strSql As String = If(intRequest = 5, "BEGIN", If(intRequest = 7, "COMMIT", "ROLLBACK"))
                            If Not Execute(New BinaryWriter(objResult), objDb, strSql, Nothing, False) AndAlso intRequest <> 8 Then
                                ' the ERROR token; a rollback that SQLite already did is no error
                                w.Write(objResult.ToArray())
                            ElseIf intRequest = 5 Then
                                lngTransId += 1
                                w.Write(New Byte() {&HE3, 11, 0, 8, 8}) : w.Write(lngTransId) : w.Write(CByte(0))
                                WriteDone(w, &HFD, 0, 0, 0)
                            Else
                                w.Write(New Byte() {&HE3, 11, 0, If(intRequest = 7, 9, 10), 0, 8}) : w.Write(lngTransId)
                                WriteDone(w, &HFD, 0, 0, 0)
                            End If
                    End Select
                    WriteMessage(objStream, objOut.ToArray())
                Loop
            End Using
        Catch ex As Exception
            ' a request that the stand-in can't read ends that connection, not the server
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the statements on SQLite and writes their result sets and rows affected, or an ERROR
    ''' token with SQLite's message; False when it failed.
    ''' </summary>
    Private Shared Function Execute(w As BinaryWriter, parDb As SqliteConnection, parSql As String, parValues As IEnumerable(Of SqliteParameter), parRpc As Boolean) As Boolean
        Dim bytDone As Byte = If(parRpc, &HFF, &HFD)
        Try
            Using objCmd As New SqliteCommand(parSql, parDb)
                If parValues IsNot Nothing Then objCmd.Parameters.AddRange(parValues)
                Using objReader As SqliteDataReader = objCmd.ExecuteReader()
                    Do
                        If objReader.FieldCount > 0 Then WriteDone(w, bytDone, &H11, &HC1, WriteResult(w, objReader))
                    Loop While objReader.NextResult()
                    WriteDone(w, bytDone, If(objReader.RecordsAffected >= 0, &H10, 0), 0, Math.Max(objReader.RecordsAffected, 0))
                End Using
            End Using
            If parRpc Then w.Write(New Byte() {&H79, 0, 0, 0, 0}) : WriteDone(w, &HFE, 0, 0, 0)
            Return True
        Catch ex As Exception
            w.Write(CByte(&HAA)) : w.Write(CUShort(14 + ex.Message.Length * 2))
            ' Every error goes out with the same number, 50000, and SQLite's message, whereas SQL
            ' Server reports each error's own number. Code that checks SqlException.Number
            ' therefore always sees 50000 here.
            w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CUShort(ex.Message.Length)) : w.Write(Encoding.Unicode.GetBytes(ex.Message))
            WriteBVarChar(w, "") : WriteBVarChar(w, "") : w.Write(0)
            WriteDone(w, If(parRpc, &HFE, &HFD), 2, 0, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One result set: a column is bigint when all its values are integers, float when they are
    ''' numbers, varbinary(max) for blobs and nvarchar(max) otherwise. Returns the row count.
    ''' </summary>
    Private Shared Function WriteResult(w As BinaryWriter, parReader As SqliteDataReader) As Integer
        Dim lstRows As New List(Of Object())
        ' Column types are worked out from the values read, not from the declared types that SQL
        ' Server reports. An all-integer column goes out as bigint, so a DECIMAL(18,2) column
        ' holding 3 reads back as 3, not 3.00. A mix of integers and reals goes out as float, and
        ' an all-null column as nvarchar(max).
        Dim arrTypes(parReader.FieldCount - 1) As Type
        Do While parReader.Read()
            Dim arrRow(parReader.FieldCount - 1) As Object
            parReader.GetValues(arrRow)
            lstRows.Add(arrRow)
            For i As Integer = 0 To arrRow.Length - 1
                If arrRow(i) Is DBNull.Value OrElse arrRow(i).GetType() Is arrTypes(i) Then Continue For
                If arrTypes(i) Is Nothing Then
                    arrTypes(i) = arrRow(i).GetType()
                ElseIf TypeOf arrRow(i) Is Long OrElse TypeOf arrRow(i) Is Double Then
                    arrTypes(i) = If(arrTypes(i) Is GetType(Long) OrElse arrTypes(i) Is GetType(Double), GetType(Double), GetType(String))
                Else
                    arrTypes(i) = GetType(String)
                End If
            Next
        Loop
        w.Write(CByte(&H81)) : w.Write(CUShort(arrTypes.Length))
        For i As Integer = 0 To arrTypes.Length - 1
            w.Write(0) : w.Write(CUShort(1))
            If arrTypes(i) Is GetType(Long) Then
                w.Write(New Byte() {&H26, 8})
            ElseIf arrTypes(i) Is GetType(Double) Then
                w.Write(New Byte() {&H6D, 8})
            ElseIf arrTypes(i) Is GetType(Byte()) Then
                w.Write(New Byte() {&HA5, &HFF, &HFF})
            Else
                w.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End If
            WriteBVarChar(w, parReader.GetName(i))
        Next
        For Each arrRow As Object() In lstRows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To arrRow.Length - 1
                If arrTypes(i) Is GetType(Long) OrElse arrTypes(i) Is GetType(Double) Then
                    w.Write(CByte(If(arrRow(i) Is DBNull.Value, 0, 8)))
                    If arrRow(i) Is DBNull.Value Then Continue For
                    If arrTypes(i) Is GetType(Long) Then w.Write(CLng(arrRow(i))) Else w.Write(CDbl(arrRow(i)))
                ElseIf arrRow(i) Is DBNull.Value Then
                    w.Write(ULong.MaxValue)
                Else
                    ' PLP: total length, one chunk, terminator
                    Dim arrData As Byte() = If(TypeOf arrRow(i) Is Byte(), arrRow(i), Encoding.Unicode.GetBytes(Convert.ToString(arrRow(i), Globalization.CultureInfo.InvariantCulture)))
                    w.Write(CULng(arrData.Length))
                    If arrData.Length > 0 Then w.Write(arrData.Length) : w.Write(arrData)
                    w.Write(0)
                End If
            Next
        Next
        Return lstRows.Count
    End Function

    ''' <summary>
    ''' One RPC parameter's TYPE_INFO and value, for the types SqlClient sends for int, bigint,
    ''' nvarchar (short, long and ntext), decimal, datetime, bit and float; DBNull for a null.
    ''' </summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim bytType As Byte = r.ReadByte()
        Select Case bytType
            Case &H26, &H68, &H6D, &H6F ' intn, bitn, floatn, datetimen
                r.ReadByte()
                Dim arrData As Byte() = r.ReadBytes(r.ReadByte())
                If arrData.Length = 0 Then Return DBNull.Value
                If bytType = &H68 Then Return arrData(0) <> 0
                If bytType = &H6D Then Return If(arrData.Length = 4, BitConverter.ToSingle(arrData, 0), BitConverter.ToDouble(arrData, 0))
                If bytType = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(arrData, 0)).AddTicks(BitConverter.ToUInt32(arrData, 4) * 100000L \ 3)
                If arrData.Length = 8 Then Return BitConverter.ToInt64(arrData, 0)
                Return If(arrData.Length = 4, BitConverter.ToInt32(arrData, 0), If(arrData.Length = 2, BitConverter.ToInt16(arrData, 0), arrData(0)))
            Case &H6C, &H6A ' decimaln, numericn: sign byte, then the magnitude
                r.ReadBytes(2)
                Dim bytScale As Byte = r.ReadByte()
                Dim arrData As Byte() = r.ReadBytes(r.ReadByte())
                If arrData.Length = 0 Then Return DBNull.Value
                Array.Resize(arrData, 17)
                Return New Decimal(BitConverter.ToInt32(arrData, 1), BitConverter.ToInt32(arrData, 5), BitConverter.ToInt32(arrData, 9), arrData(0) = 0, bytScale)
            Case &HE7 ' nvarchar, or nvarchar(max) as PLP
                Dim intMax As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If intMax = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim objText As New MemoryStream
                    Dim intChunk As Integer = r.ReadInt32()
                    Do While intChunk > 0
                        objText.Write(r.ReadBytes(intChunk))
                        intChunk = r.ReadInt32()
                    Loop
                    Return Encoding.Unicode.GetString(objText.ToArray())
                End If
                Dim intLen As Integer = r.ReadUInt16()
                If intLen = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(intLen))
            Case &H63 ' ntext
                r.ReadBytes(9)
                Dim intLen As Integer = r.ReadInt32()
                If intLen = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(intLen))
        End Select
        ' Parameter types outside the cases above, such as uniqueidentifier or varbinary, throw
        ' here and end the client's connection, while SQL Server accepts them.
        Throw New NotSupportedException("TDS type " & bytType & " is not supported by the stand-in.")
    End Function

    ''' <summary>
    ''' Reads one client message (packets up to the one marked end of message).
    ''' </summary>
    Private Shared Function ReadMessage(parStream As Stream, ByRef parType As Integer, ByRef parMsg As Byte()) As Boolean
        Dim objMsg As New MemoryStream
        Dim arrHeader(7) As Byte
        Do
            Try
                parStream.ReadExactly(arrHeader)
            Catch ex As IOException
                Return False
            End Try
            parType = arrHeader(0)
            Dim arrData(arrHeader(2) * 256 + arrHeader(3) - 9) As Byte
            parStream.ReadExactly(arrData)
            objMsg.Write(arrData)
        Loop Until (arrHeader(1) And 1) = 1
        parMsg = objMsg.ToArray()
        Return True
    End Function

    ''' <summary>
    ''' Sends one reply in packets of type 4 of at most 4096 bytes.
    ''' </summary>
    Private Shared Sub WriteMessage(parStream As Stream, parData As Byte())
        Dim intPos As Integer = 0
        Dim bytId As Byte = 1
        Do
            Dim intLen As Integer = Math.Min(4088, parData.Length - intPos)
            Dim bolLast As Boolean = intPos + intLen = parData.Length
            parStream.Write(New Byte() {4, If(bolLast, 1, 0), (intLen + 8) \ 256, (intLen + 8) Mod 256, 0, 0, bytId, 0})
            parStream.Write(parData, intPos, intLen)
            intPos += intLen
            bytId = (bytId + 1) Mod 256
        Loop Until intPos = parData.Length
    End Sub

    Private Shared Sub WriteBVarChar(w As BinaryWriter, parText As String)
        w.Write(CByte(parText.Length)) : w.Write(Encoding.Unicode.GetBytes(parText))
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, parToken As Byte, parStatus As Integer, parCommand As Integer, parCount As Long)
        w.Write(parToken) : w.Write(CUShort(parStatus)) : w.Write(CUShort(parCommand)) : w.Write(parCount)
    End Sub
End Class
