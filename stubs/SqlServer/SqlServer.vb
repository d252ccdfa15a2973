' Stand-in for SQL Server: a small TDS server on 127.0.0.1 that runs each statement on an in-memory
' SQLite database loaded from the given T-SQL files, text columns ignoring case as SQL Server's
' default collation does. Usage: SqlServer.exe port file.sql ...
Module SqlServer

    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    ReadOnly Db As New SqliteConnection("Data Source=:memory:")

    Sub Main(ByVal Args As String())
        Db.Open()
        For Each Script In Args.Skip(1)
            ' Only NVARCHAR(n) columns get NOCASE. Other text types, such as VARCHAR, keep
            ' SQLite's case-sensitive comparison, unlike SQL Server's case-insensitive default
            ' collation.
            Using Command As New SqliteCommand(Regex.Replace(File.ReadAllText(Script), "NVARCHAR\(\d+\)", "$0 COLLATE NOCASE"), Db)
                Command.ExecuteNonQuery()
            End Using
        Next
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Do
            Dim Client = Listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(Client.GetStream())).Start()
        Loop
    End Sub

    Sub Serve(ByVal Stream As Stream)
        Dim Input As New BinaryReader(Stream)
        Do
            Dim Message As New List(Of Byte), Header As Byte()
            Do
                Header = Input.ReadBytes(8)
                If Header.Length < 8 Then Stream.Dispose() : Return
                Message.AddRange(Input.ReadBytes(Header(2) * 256 + Header(3) - 8))
            Loop Until (Header(1) And 1) = 1
            Dim Data = Message.ToArray(), Start = BitConverter.ToInt32(Data, 0)
            Select Case Header(0)
                Case &H12 ' PRELOGIN: version, and encryption not supported
                    Send(Stream, New Byte() {0, 0, &HB, 0, 6, 1, 0, &H11, 0, 1, &HFF, 1, 0, 0, 0, 0, 0, 2})
                Case &H10 ' LOGIN7: the collation, LOGINACK, DONE
                    ' Any LOGIN7 gets a LOGINACK, and the user name and password are never
                    ' checked, unlike SQL Server.
                    Dim Reply = NewWriter(), Ack = NewWriter()
                    Reply.Write(New Byte() {&HE3, 8, 0, 7, 5}) : Reply.Write(Collation) : Reply.Write(CByte(0))
                    Ack.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(Ack, "SqlServer") : Ack.Write(1)
                    Token(Reply, &HAD, Ack)
                    Done(Reply, 0, 0)
                    Send(Stream, Bytes(Reply))
                Case 1 ' SQL batch
                    Send(Stream, Execute(Encoding.Unicode.GetString(Data, Start, Data.Length - Start)))
                Case 3 ' RPC sp_executesql: the statement, its declarations, then @P1, @P2 ...
                    Dim Reader As New BinaryReader(New MemoryStream(Data))
                    Reader.BaseStream.Position = Start + 6
                    Dim Values As New List(Of String)
                    Do While Reader.BaseStream.Position < Data.Length
                        ' Every parameter is read as if it were NVARCHAR with a collation. SQL
                        ' Server accepts other parameter types, whose layouts differ and would be
                        ' misread here.
                        Reader.ReadBytes(Reader.ReadByte() * 2 + 9) ' name, status, NVARCHAR, max length, collation
                        Dim Length = Reader.ReadUInt16()
                        Values.Add(If(Length = &HFFFF, Nothing, Encoding.Unicode.GetString(Reader.ReadBytes(Length))))
                    Loop
                    Send(Stream, Execute(Values(0), Values.Skip(2).ToArray()))
            End Select
        Loop
    End Sub

    ' Sends a reply in packets of at most 4096 bytes.
    Sub Send(ByVal Stream As Stream, ByVal Data As Byte())
        For Offset = 0 To Data.Length - 1 Step 4088
            Dim Size = Math.Min(4088, Data.Length - Offset)
            Stream.Write({4, If(Offset + Size = Data.Length, 1, 0), (Size + 8) \ 256, (Size + 8) Mod 256, 0, 2, 1, 0}, 0, 8)
            Stream.Write(Data, Offset, Size)
        Next
    End Sub

    Function NewWriter() As BinaryWriter
        Return New BinaryWriter(New MemoryStream)
    End Function

    Function Bytes(ByVal Writer As BinaryWriter) As Byte()
        Return CType(Writer.BaseStream, MemoryStream).ToArray()
    End Function

    Sub BVarChar(ByVal Writer As BinaryWriter, ByVal Text As String)
        Writer.Write(CByte(Text.Length))
        Writer.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Sub Token(ByVal Writer As BinaryWriter, ByVal Type As Byte, ByVal Content As BinaryWriter)
        Writer.Write(Type)
        Writer.Write(CUShort(Content.BaseStream.Length))
        Writer.Write(Bytes(Content))
    End Sub

    Sub Done(ByVal Writer As BinaryWriter, ByVal Status As UShort, ByVal Count As Long)
        Writer.Write(CByte(&HFD)) : Writer.Write(Status) : Writer.Write(CUShort(&HC1)) : Writer.Write(Count)
    End Sub

    ' Runs one statement with its values as @P1, @P2 ...; a BIT column goes out as BITN, the rest
    ' as NVARCHAR. A failing statement answers with an ERROR token.
    Function Execute(ByVal Statement As String, ByVal ParamArray Values As String()) As Byte()
        Dim Reply = NewWriter()
        ' Statements from all connections run one at a time on the single shared database, unlike
        ' SQL Server, which runs them concurrently.
        SyncLock Db
            Try
                Using Command As New SqliteCommand(Statement, Db)
                    For i = 0 To Values.Length - 1
                        Command.Parameters.AddWithValue("@P" & (i + 1), Values(i))
                    Next
                    Using Reader = Command.ExecuteReader()
                        Dim Rows As Long = 0, Count = Reader.FieldCount
                        Dim IsBit = Enumerable.Range(0, Count).Select(Function(i) Reader.GetDataTypeName(i).ToUpper() = "BIT").ToArray()
                        If Count > 0 Then
                            Reply.Write(CByte(&H81)) : Reply.Write(CUShort(Count))
                            For i = 0 To Count - 1
                                Reply.Write(0) : Reply.Write(CUShort(1))
                                If IsBit(i) Then
                                    Reply.Write(New Byte() {&H68, 1})
                                Else
                                    Reply.Write(CByte(&HE7)) : Reply.Write(CUShort(8000)) : Reply.Write(Collation)
                                End If
                                BVarChar(Reply, Reader.GetName(i))
                            Next
                        End If
                        Do While Reader.Read()
                            Reply.Write(CByte(&HD1))
                            For i = 0 To Count - 1
                                If IsBit(i) Then
                                    Reply.Write(Not Reader.IsDBNull(i))
                                    If Not Reader.IsDBNull(i) Then Reply.Write(CBool(Reader(i)))
                                ElseIf Reader.IsDBNull(i) Then
                                    Reply.Write(UShort.MaxValue)
                                Else
                                    Dim Text = Encoding.Unicode.GetBytes(Reader(i).ToString())
                                    Reply.Write(CUShort(Text.Length)) : Reply.Write(Text)
                                End If
                            Next
                            Rows += 1
                        Loop
                        Done(Reply, &H10, Math.Max(Rows, Reader.RecordsAffected))
                    End Using
                End Using
            Catch ex As Exception
                Dim [Error] = NewWriter()
                ' Every failure reports error number 50000 with class 16 and the SQLite message,
                ' where SQL Server would give the specific error number.
                [Error].Write(50000) : [Error].Write(New Byte() {1, 16}) : [Error].Write(CUShort(ex.Message.Length)) : [Error].Write(Encoding.Unicode.GetBytes(ex.Message))
                BVarChar([Error], "SqlServer") : BVarChar([Error], "") : [Error].Write(1)
                Reply = NewWriter()
                Token(Reply, &HAA, [Error])
                Done(Reply, 2, 0)
            End Try
        End SyncLock
        Return Bytes(Reply)
    End Function

End Module
