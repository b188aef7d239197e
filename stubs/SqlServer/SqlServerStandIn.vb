' Stand-in for SQL Server: a small TDS server on 127.0.0.1 that answers the project's three
' statements on in-memory tables. Prelogin without encryption; the login (with its Kerberos token)
' is accepted unchecked. Statements arrive as SQL batches or as sp_executesql RPC calls:
'   SELECT Name,DataType FROM [FIMService].[fim].[AttributeInternal] ...  rows from the data file
'   INSERT INTO tblUniqueStringList (stringType, string, ID) VALUES (...)   key stringType+string
'   SELECT COUNT(*) ... where (stringType=@stringType and string=@string and ID=@ID)
' Usage: SqlServerStandIn.exe <port> <attribute data file: Name<TAB>DataType per line>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Answers SQL Server's TDS protocol on the loopback address, with one background thread per
''' connection, and turns each request message into a single reply made of tokens. Attribute rows
''' are loaded once from the file named by the second argument. Unique strings live only in memory,
''' are shared by all connections under a lock, and are gone when the process ends.
''' </summary>
Public Module SqlServerStandIn

    Private mAttributes As New List(Of String())
    Private ReadOnly mUniqueStrings As New Dictionary(Of String, String()) ' key: type & vbTab & string (no case) -> {type, string, ID}

    Public Sub Main(args As String())
        mAttributes = File.ReadAllLines(args(1)).Where(Function(l) l.Trim <> "").Select(Function(l) l.Split(ControlChars.Tab)).ToList
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim packetType As Byte
                    Dim message As Byte() = ReadMessage(stream, packetType)
                    If message Is Nothing Then Exit Do
                    Select Case packetType
                        Case &H12 ' PRELOGIN: no encryption, no MARS
                            ' The prelogin reply is fixed and always turns encryption off, unlike
                            ' SQL Server, which negotiates encryption with the client.
                            Dim reply As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                   15, 0, 0, 0, 0, 0, 2, 0, 0}
                            Send(stream, reply)
                        Case &H10 ' LOGIN7: accepted
                            ' Any login is accepted without checking credentials, unlike SQL
                            ' Server, which authenticates the login before answering.
                            Send(stream, LoginReply())
                        Case &H1 ' SQL batch
                            Send(stream, Execute(BatchText(message), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), False))
                        Case &H3 ' RPC: sp_executesql
                            Dim parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            Dim statement As String = ReadRpc(message, parameters)
                            Send(stream, Execute(statement, parameters, True))
                        Case Else
                            Exit Do
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: " & ex.Message)
        End Try
    End Sub

#Region "Statements"
    Private Function Execute(statement As String, parameters As Dictionary(Of String, String), isRpc As Boolean) As Byte()
        Dim tokens As New TokenWriter
        Dim text As String = statement.Trim
        ' Statements are recognised only by their leading text. SQL Server parses and runs any
        ' valid statement, while here the rest of this SELECT is ignored and every attribute row
        ' is returned.
        If text.StartsWith("SELECT Name,DataType FROM [FIMService].[fim].[AttributeInternal]", StringComparison.OrdinalIgnoreCase) Then
            tokens.ColumnsNVarChar("Name", "DataType")
            For Each row As String() In mAttributes
                tokens.RowNVarChar(row(0), row(1))
            Next
            tokens.Done(mAttributes.Count, isRpc)
        ElseIf text.StartsWith("INSERT INTO tblUniqueStringList", StringComparison.OrdinalIgnoreCase) Then
            ' The row is built from the @stringType, @string and @ID parameters and the VALUES
            ' text is never read. An INSERT sent as a plain batch has no parameters, so it fails
            ' on the dictionary lookup, unlike SQL Server.
            Dim key As String = (parameters("@stringType") & vbTab & parameters("@string")).ToLowerInvariant
            SyncLock mUniqueStrings
                If mUniqueStrings.ContainsKey(key) Then
                    tokens.[Error](2627, String.Format("Violation of PRIMARY KEY constraint 'PK_tblUniqueStringList'. Cannot insert duplicate key in object 'dbo.tblUniqueStringList'. The duplicate key value is ({0}, {1}).", parameters("@stringType"), parameters("@string")))
                    tokens.Done(0, isRpc, True)
                Else
                    mUniqueStrings(key) = {parameters("@stringType"), parameters("@string"), parameters("@ID")}
                    tokens.Done(1, isRpc)
                End If
            End SyncLock
        ElseIf text.StartsWith("SELECT COUNT(*)", StringComparison.OrdinalIgnoreCase) AndAlso text.Contains("tblUniqueStringList") Then
            Dim count As Integer
            SyncLock mUniqueStrings
                ' The WHERE clause is not parsed: the count always compares all three parameters
                ' with the stored rows, ignoring case.
                count = mUniqueStrings.Values.Where(Function(r) String.Equals(r(0), parameters("@stringType"), StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(r(1), parameters("@string"), StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(r(2), parameters("@ID"), StringComparison.OrdinalIgnoreCase)).Count
            End SyncLock
            tokens.ColumnInt("")
            tokens.RowInt(count)
            tokens.Done(1, isRpc)
        Else
            ' Any other statement gets an error instead of being run, unlike SQL Server.
            tokens.[Error](156, "The SQL Server stand-in does not know this statement: " & text)
            tokens.Done(0, isRpc, True)
        End If
        Return tokens.ToArray
    End Function
#End Region

#Region "Reading requests"
    ''' <summary>
    ''' Reads packets up to the end-of-message flag; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(stream As Stream, ByRef packetType As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            packetType = header(0)
            Dim length As Integer = header(2) * 256 + header(3)
            message.Write(ReadExactly(stream, length - 8), 0, length - 8)
            If (header(1) And 1) = 1 Then Return message.ToArray
        Loop
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        Do While done < count
            Dim read As Integer = stream.Read(buffer, done, count - done)
            If read = 0 Then Return Nothing
            done += read
        Loop
        Return buffer
    End Function

    Private Function BatchText(message As Byte()) As String
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        Return Encoding.Unicode.GetString(message, headers, message.Length - headers)
    End Function

    ''' <summary>
    ''' Reads an sp_executesql call: returns @stmt and fills the other parameters by name.
    ''' </summary>
    Private Function ReadRpc(message As Byte(), parameters As Dictionary(Of String, String)) As String
        Dim position As Integer = BitConverter.ToInt32(message, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(message, position)
        position += 2
        position += If(nameLength = &HFFFF, 2, nameLength * 2) ' procedure id or name
        position += 2 ' option flags
        Dim statement As String = Nothing
        Dim index As Integer = 0
        Do While position < message.Length
            Dim name As String = Encoding.Unicode.GetString(message, position + 1, message(position) * 2)
            position += 1 + message(position) * 2 + 1 ' name, status flags
            Dim value As String = ReadValue(message, position)
            If index = 0 Then
                statement = value
            ElseIf index > 1 Then
                parameters(name) = value
            End If
            index += 1
        Loop
        Return statement
    End Function

    Private Function ReadValue(message As Byte(), ByRef position As Integer) As String
        Dim type As Byte = message(position)
        position += 1
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR with collation
                Dim maxLength As Integer = BitConverter.ToUInt16(message, position)
                position += 2 + 5
                Dim unicode As Boolean = (type = &HE7 OrElse type = &HEF)
                Dim bytes As New MemoryStream
                Dim isNull As Boolean
                If maxLength = &HFFFF Then ' PLP: total length, then chunks ending with an empty one
                    isNull = BitConverter.ToUInt64(message, position) = UInt64.MaxValue
                    position += 8
                    Do While Not isNull
                        Dim chunk As Integer = BitConverter.ToInt32(message, position)
                        position += 4
                        If chunk = 0 Then Exit Do
                        bytes.Write(message, position, chunk)
                        position += chunk
                    Loop
                Else
                    Dim length As Integer = BitConverter.ToUInt16(message, position)
                    position += 2
                    isNull = (length = &HFFFF)
                    If Not isNull Then
                        bytes.Write(message, position, length)
                        position += length
                    End If
                End If
                If isNull Then Return Nothing
                Return If(unicode, Encoding.Unicode, Encoding.Default).GetString(bytes.ToArray)
            Case &H26 ' INTN
                position += 1
                Dim length As Integer = message(position)
                position += 1 + length
                Select Case length
                    Case 0 : Return Nothing
                    Case 1 : Return message(position - 1).ToString
                    Case 2 : Return BitConverter.ToInt16(message, position - 2).ToString
                    Case 4 : Return BitConverter.ToInt32(message, position - 4).ToString
                    Case Else : Return BitConverter.ToInt64(message, position - 8).ToString
                End Select
            Case Else
                Throw New NotSupportedException(String.Format("parameter type 0x{0:X2}", type))
        End Select
    End Function
#End Region

#Region "Writing replies"
    Private Function LoginReply() As Byte()
        Dim tokens As New TokenWriter
        tokens.EnvChangeText(1, "FIMService", "master")
        tokens.EnvChangeCollation()
        tokens.LoginAck()
        tokens.EnvChangeText(4, "4096", "4096")
        tokens.Done(0, False)
        Return tokens.ToArray
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4096 - 8, payload.Length - offset)
            Dim last As Boolean = (offset + size = payload.Length)
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) \ 256)
            packet(3) = CByte((size + 8) Mod 256)
            packet(6) = packetId
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Class TokenWriter
        Private ReadOnly mBytes As New MemoryStream
        Private ReadOnly mCollation As Byte() = {9, 4, &HD0, 0, &H34}

        Public Function ToArray() As Byte()
            Return mBytes.ToArray
        End Function

        Private Sub Add(ParamArray values As Byte())
            mBytes.Write(values, 0, values.Length)
        End Sub

        Private Sub AddUShort(value As Integer)
            Add(BitConverter.GetBytes(CUShort(value)))
        End Sub

        Private Sub AddBText(text As String)
            Add(CByte(text.Length))
            Add(Encoding.Unicode.GetBytes(text))
        End Sub

        ''' <summary>
        ''' A token whose body has a 2-byte length in front.
        ''' </summary>
        Private Sub AddWithLength(token As Byte, body As Byte())
            Add(token)
            AddUShort(body.Length)
            Add(body)
        End Sub

        Private Shared Function BText(text As String) As Byte()
            Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray
        End Function

        Public Sub EnvChangeText(type As Byte, newValue As String, oldValue As String)
            AddWithLength(&HE3, New Byte() {type}.Concat(BText(newValue)).Concat(BText(oldValue)).ToArray)
        End Sub

        Public Sub EnvChangeCollation()
            AddWithLength(&HE3, New Byte() {7, 5}.Concat(mCollation).Concat({CByte(0)}).ToArray)
        End Sub

        Public Sub LoginAck()
            AddWithLength(&HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BText("SQL Server stand-in")).Concat({CByte(11), CByte(0), CByte(0), CByte(0)}).ToArray)
        End Sub

        Public Sub ColumnsNVarChar(ParamArray names As String())
            Add(&H81)
            AddUShort(names.Length)
            For Each name As String In names
                Add(0, 0, 0, 0, 9, 0, &HE7) ' user type, flags (nullable, updatable unknown), NVARCHAR
                AddUShort(8000)
                Add(mCollation)
                AddBText(name)
            Next
        End Sub

        Public Sub RowNVarChar(ParamArray values As String())
            Add(&HD1)
            For Each value As String In values
                Dim bytes As Byte() = Encoding.Unicode.GetBytes(value)
                AddUShort(bytes.Length)
                Add(bytes)
            Next
        End Sub

        Public Sub ColumnInt(name As String)
            Add(&H81)
            AddUShort(1)
            Add(0, 0, 0, 0, 0, 0, &H38) ' user type, flags, INT
            AddBText(name)
        End Sub

        Public Sub RowInt(value As Integer)
            Add(&HD1)
            Add(BitConverter.GetBytes(value))
        End Sub

        Public Sub [Error](number As Integer, text As String)
            Dim body As New MemoryStream
            body.Write(BitConverter.GetBytes(number), 0, 4)
            body.Write({CByte(1), CByte(14)}, 0, 2) ' state, class
            body.Write(BitConverter.GetBytes(CUShort(text.Length)), 0, 2)
            Dim textBytes As Byte() = Encoding.Unicode.GetBytes(text)
            body.Write(textBytes, 0, textBytes.Length)
            Dim server As Byte() = BText("localhost")
            body.Write(server, 0, server.Length)
            body.Write({CByte(0)}, 0, 1) ' procedure name
            body.Write(BitConverter.GetBytes(1), 0, 4) ' line number
            AddWithLength(&HAA, body.ToArray)
        End Sub

        ''' <summary>
        ''' Ends a statement: DONE for a batch; DONEINPROC, return status and DONEPROC for an RPC.
        ''' </summary>
        Public Sub Done(rowCount As Long, isRpc As Boolean, Optional failed As Boolean = False)
            Dim status As Integer = If(failed, 2, &H10)
            If isRpc Then
                Add(&HFF)
                AddUShort(status Or 1)
                AddUShort(0)
                Add(BitConverter.GetBytes(rowCount))
                Add(&H79)
                Add(BitConverter.GetBytes(If(failed, 1, 0)))
                Add(&HFE)
                AddUShort(If(failed, 2, 0))
                AddUShort(0)
                Add(BitConverter.GetBytes(0L))
            Else
                Add(&HFD)
                AddUShort(status)
                AddUShort(0)
                Add(BitConverter.GetBytes(rowCount))
            End If
        End Sub
    End Class
#End Region

End Module
