' Stand-in for SQL Server: speaks as much TDS on 127.0.0.1 as Mono's SqlClient needs, accepts a
' login with the password given at start (any login when none is given), and runs each SQL batch,
' each sp_executesql call, with its parameters, and each transaction request on a SQLite file
' through Microsoft.Data.Sqlite, with getdate() registered. Every column is answered as NVARCHAR;
' a SQL error is answered as an ERROR token. A transaction left open by a client that goes away
' is rolled back.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Data.Sqlite

Public Module SqlServerStandIn

    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    ' Usage: [MSSQL_SA_PASSWORD=...] SqlServer PORT DATABASE-FILE [SCRIPT.sql]
    Sub Main(ByVal args As String())
        Start(CInt(args(0)), args(1), If(args.Length > 2, args(2), Nothing), Environment.GetEnvironmentVariable("MSSQL_SA_PASSWORD"))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0) & ", database " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start(ByVal port As Integer, ByVal databaseFile As String, ByVal script As String, ByVal password As String)
        If script IsNot Nothing Then
            Using db As SqliteConnection = Open(databaseFile), cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = File.ReadAllText(script)
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Threading.Thread(
            Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim worker As New Threading.Thread(Sub() Serve(client, databaseFile, password)) With {.IsBackground = True}
                    worker.Start()
                Loop
            End Sub) With {.IsBackground = True}
        acceptor.Start()
    End Sub

    Private Function Open(ByVal databaseFile As String) As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & databaseFile & ";Pooling=False")
        db.Open()
        ' getdate() answers local time as text in this stub, where SQL Server's getdate() returns
        ' a datetime value.
        db.CreateFunction("getdate", Function() Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Return db
    End Function

    Private Sub Serve(ByVal client As TcpClient, ByVal databaseFile As String, ByVal password As String)
        Using stream As NetworkStream = client.GetStream(), db As SqliteConnection = Open(databaseFile)
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 ' PRELOGIN: version, encryption not supported, no instance, no MARS
                            Send(stream, {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                          16, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7
                            ' Only the password is compared in this stub and the login name is
                            ' never read, while SQL Server checks the login as well.
                            If password IsNot Nothing AndAlso LoginPassword(message) <> password Then
                                Dim output As New MemoryStream
                                ErrorToken(New BinaryWriter(output), 18456, "Login failed.")
                                Send(stream, output.ToArray)
                                Exit Do
                            End If
                            Send(stream, LoginAck())
                        Case &H1 ' SQL batch
                            Dim reader As New BinaryReader(New MemoryStream(message))
                            reader.ReadBytes(reader.ReadInt32() - 4)
                            ' The batch text runs as SQLite SQL in this stub, so T-SQL syntax that
                            ' SQLite lacks comes back as an error token where SQL Server would run
                            ' it.
                            Send(stream, Execute(db, Text.Encoding.Unicode.GetString(reader.ReadBytes(message.Length)), New Dictionary(Of String, String)))
                        Case &H3 ' RPC: sp_executesql
                            Send(stream, ExecuteRpc(db, message))
                        Case &HE ' Transaction manager request
                            Send(stream, Transaction(db, message))
                    End Select
                Loop
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Joins the packets of one message; EndOfStreamException when the client has gone.
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0, packet As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            stream.Write({4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packet, 0})
            stream.Write(payload, offset, size)
            offset += size
            packet = CByte((packet + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    ' The password's bytes come with their nibbles swapped and XORed with A5.
    Private Function LoginPassword(ByVal message As Byte()) As String
        Dim offset As Integer = BitConverter.ToUInt16(message, 44), length As Integer = 2 * BitConverter.ToUInt16(message, 46)
        Dim plain(length - 1) As Byte
        For i As Integer = 0 To length - 1
            Dim b As Integer = message(offset + i) Xor &HA5
            plain(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Return Text.Encoding.Unicode.GetString(plain)
    End Function

    ' Begins (5), commits (7) or rolls back (8) the session's transaction; its descriptor is always 1.
    Private Function Transaction(ByVal db As SqliteConnection, ByVal message As Byte()) As Byte()
        Dim request As UShort = BitConverter.ToUInt16(message, BitConverter.ToInt32(message, 0))
        Using cmd As SqliteCommand = db.CreateCommand()
            ' Any request type other than begin or commit, a save point for one, runs as a
            ' rollback in this stub, while SQL Server handles each type in its own way.
            cmd.CommandText = If(request = 5, "BEGIN", If(request = 7, "COMMIT", "ROLLBACK"))
            cmd.ExecuteNonQuery()
        End Using
        Dim output As New MemoryStream, w As New BinaryWriter(output)
        w.Write(CByte(&HE3)) : w.Write(CUShort(1 + 1 + 8 + 1)) : w.Write(CByte(If(request = 5, 8, If(request = 7, 9, 10))))
        If request = 5 Then
            w.Write(CByte(8)) : w.Write(1L) : w.Write(CByte(0))
        Else
            w.Write(CByte(0)) : w.Write(CByte(8)) : w.Write(1L)
        End If
        Done(w, 0, 0)
        Return output.ToArray
    End Function

    Private Function LoginAck() As Byte()
        Dim output As New MemoryStream, w As New BinaryWriter(output)
        ' The current database is always reported as master, and every query goes to the one
        ' SQLite file whatever database the login names, unlike SQL Server, which switches to that
        ' database.
        EnvChange(w, 1, "master")
        w.Write({&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + 2 * 10 + 4))
        w.Write({1, &H74, 0, 0, 4}) : BVarChar(w, "SQL Server") : w.Write({16, 0, 0, 0})
        EnvChange(w, 4, "4096")
        Done(w, 0, 0)
        Return output.ToArray
    End Function

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal value As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(1 + 2 * (1 + 2 * value.Length)))
        w.Write(type) : BVarChar(w, value) : BVarChar(w, value)
    End Sub

    Private Sub BVarChar(ByVal w As BinaryWriter, ByVal value As String)
        w.Write(CByte(value.Length)) : w.Write(Text.Encoding.Unicode.GetBytes(value))
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal status As UShort, ByVal count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(&HC1)) : w.Write(count)
    End Sub

    ' Reads sp_executesql's parameters, all NVARCHAR: the statement and the declarations (both
    ' unnamed), then each value by its name.
    Private Function ExecuteRpc(ByVal db As SqliteConnection, ByVal message As Byte()) As Byte()
        Dim reader As New BinaryReader(New MemoryStream(message))
        reader.ReadBytes(reader.ReadInt32() - 4)
        ' The bytes that name the procedure and its option flags are skipped, so every RPC runs as
        ' sp_executesql in this stub, while SQL Server runs the procedure the request names.
        reader.ReadBytes(2 + 2 + 2)
        Dim sql As String = Nothing
        Dim values As New Dictionary(Of String, String)
        Dim index As Integer = 0
        Do While reader.BaseStream.Position < message.Length
            Dim name As String = Text.Encoding.Unicode.GetString(reader.ReadBytes(2 * reader.ReadByte()))
            reader.ReadBytes(1 + 1 + 2 + 5)
            Dim length As UShort = reader.ReadUInt16()
            Dim value As String = If(length = &HFFFF, Nothing, Text.Encoding.Unicode.GetString(reader.ReadBytes(length)))
            If index = 0 Then sql = value
            If index >= 2 Then values(name) = value
            index += 1
        Loop
        Return Execute(db, sql, values)
    End Function

    ' Answers the rows of the first result as NVARCHAR columns, or the count of changed rows.
    Private Function Execute(ByVal db As SqliteConnection, ByVal sql As String, ByVal parameters As Dictionary(Of String, String)) As Byte()
        Dim output As New MemoryStream, w As New BinaryWriter(output)
        Try
            Using cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = sql
                For Each p As KeyValuePair(Of String, String) In parameters
                    cmd.Parameters.AddWithValue(p.Key, If(p.Value, CObj(DBNull.Value)))
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    If reader.FieldCount = 0 Then
                        Done(w, &H10, reader.RecordsAffected)
                        Return output.ToArray
                    End If
                    w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
                    For i As Integer = 0 To reader.FieldCount - 1
                        w.Write(0UI) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                        BVarChar(w, reader.GetName(i))
                    Next
                    Dim rows As Long = 0
                    While reader.Read()
                        w.Write(CByte(&HD1))
                        For i As Integer = 0 To reader.FieldCount - 1
                            If reader.IsDBNull(i) Then
                                w.Write(CUShort(&HFFFF))
                            Else
                                Dim value As Byte() = Text.Encoding.Unicode.GetBytes(reader.GetValue(i).ToString)
                                w.Write(CUShort(value.Length)) : w.Write(value)
                            End If
                        Next
                        rows += 1
                    End While
                    Done(w, &H10, rows)
                End Using
            End Using
        Catch ex As SqliteException
            output.SetLength(0)
            ' Every SQLite failure becomes error 50000 with state 1 and class 16, where SQL Server
            ' gives each error its own number and class; rows already written for the answer are
            ' dropped first.
            ErrorToken(w, 50000, ex.Message)
        End Try
        Return output.ToArray
    End Function

    Private Sub ErrorToken(ByVal w As BinaryWriter, ByVal number As Integer, ByVal message As String)
        w.Write(CByte(&HAA)) : w.Write(CUShort(14 + 2 * message.Length))
        w.Write(number) : w.Write({1, 16}) : w.Write(CUShort(message.Length)) : w.Write(Text.Encoding.Unicode.GetBytes(message))
        w.Write({0, 0}) : w.Write(0)
        Done(w, 2, 0)
    End Sub

End Module
