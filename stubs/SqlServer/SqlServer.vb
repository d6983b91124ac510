' Stand-in for Microsoft SQL Server, which can't be had here. A small TDS 7.4 server, written from the
' MS-TDS specification, that answers System.Data.SqlClient on 127.0.0.1 and hands every SQL batch and
' procedure call on to PostgreSQL through Npgsql. It does only what AUServerNet's SqlClient sends:
' PRELOGIN without encryption, LOGIN7 without checking credentials, SQL batches, sp_executesql and
' stored procedures called by name, which run as the PostgreSQL functions of that name.
' Usage: SqlServer [port, 1433] [Npgsql connection string]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Accepts each loopback client on its own background thread with one PostgreSQL connection, and
''' answers each TDS message with one Reply whose tokens are buffered and then sent in packets.
''' </summary>
Module SqlServer
    ' SQL_Latin1_General_CP1_CI_AS. SqlClient needs a collation to send string parameters.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const PacketSize As Integer = 4096
    Private Const DoneMore As UShort = 1, DoneError As UShort = 2, DoneCount As UShort = &H10
    Private Const TokenDone As Byte = &HFD, TokenDoneProc As Byte = &HFE, TokenDoneInProc As Byte = &HFF
    Private PgConnectionString As String

    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        PgConnectionString = If(args.Length > 1, args(1), "Host=127.0.0.1;Username=postgres;Database=postgres")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' One SqlClient connection, served by one PostgreSQL connection until the client hangs up.
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Using pg As New NpgsqlConnection(PgConnectionString)
                Try
                    Dim stream As NetworkStream = client.GetStream()
                    pg.Open()
                    Do
                        Dim type As Byte
                        Dim message As Byte() = ReadMessage(stream, type)
                        Dim reply As New Reply
                        Select Case type
                            Case &H12 : reply.PreLogin()
                            ' The LOGIN7 body is never read, so any user name and password are
                            ' accepted, whereas SQL Server rejects bad credentials; the database
                            ' reported is the PostgreSQL one, not the one the client asked for.
                            Case &H10 : reply.Login(pg.Database)
                            Case &H1
                                Dim start As Integer = BitConverter.ToInt32(message, 0) ' past ALL_HEADERS
                                Dim sql As String = Encoding.Unicode.GetString(message, start, message.Length - start)
                                Run(New NpgsqlCommand(TopToLimit(sql), pg), reply, TokenDone)
                            Case &H3 : RunRpc(pg, message, reply)
                        End Select
                        reply.Send(stream)
                    Loop
                Catch ex As EndOfStreamException
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
            End Using
        End Using
    End Sub

    ' One message: its packets up to the one whose status has the end-of-message bit.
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
        Return message.ToArray()
    End Function

    ' T-SQL's SELECT TOP n ... runs as SELECT ... LIMIT n.
    Private Function TopToLimit(ByVal sql As String) As String
        ' Only a TOP at the very start of the whole batch is rewritten; TOP (n), TOP ... PERCENT
        ' or a TOP inside a subquery reach PostgreSQL unchanged, although SQL Server accepts them.
        Return Regex.Replace(sql, "^\s*select\s+top\s+(\d+)\s+(.*?)[\s;]*$", "select $2 limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    ' An RPC: sp_executesql (by ProcID) runs its statement with its named values; a procedure called by
    ' name runs as SELECT * FROM name(param => $1, ...), its values passed as parameters.
    Private Sub RunRpc(ByVal pg As NpgsqlConnection, ByVal m As Byte(), ByVal reply As Reply)
        Dim pos As Integer = BitConverter.ToInt32(m, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(m, pos)
        Dim procedure As String = Nothing
        If nameLength = &HFFFF Then
            pos += 4
        Else
            procedure = Encoding.Unicode.GetString(m, pos + 2, nameLength * 2).Trim()
            pos += 2 + nameLength * 2
        End If
        pos += 2 ' OptionFlags
        Dim names As New List(Of String), values As New List(Of Object)
        While pos < m.Length
            names.Add(Encoding.Unicode.GetString(m, pos + 1, m(pos) * 2).TrimStart("@"c).ToLowerInvariant())
            pos += 2 + m(pos) * 2 ' name and StatusFlags
            values.Add(If(ReadValue(m, pos), DBNull.Value))
        End While

        Dim command As New NpgsqlCommand("", pg)
        If procedure Is Nothing Then
            command.CommandText = TopToLimit(values(0))
            For i As Integer = 2 To names.Count - 1
                command.Parameters.AddWithValue(names(i), values(i))
            Next
        Else
            Dim arguments As New List(Of String)
            For i As Integer = 0 To names.Count - 1
                arguments.Add(Quote(names(i)) & " => $" & (i + 1))
                command.Parameters.Add(New NpgsqlParameter With {.Value = values(i)})
            Next
            command.CommandText = "SELECT * FROM " & Quote(procedure.ToLowerInvariant()) & "(" & String.Join(", ", arguments) & ")"
        End If
        Run(command, reply, TokenDoneProc)
    End Sub

    Private Function Quote(ByVal name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ' One parameter's TYPE_INFO and value: NVARCHAR (PLP when its length is 0xFFFF) or INTN, either may be NULL.
    Private Function ReadValue(ByVal m As Byte(), ByRef pos As Integer) As Object
        Select Case m(pos)
            Case &HE7
                Dim maxLength As Integer = BitConverter.ToUInt16(m, pos + 1)
                pos += 8 ' type, length, collation
                If maxLength = &HFFFF Then
                    pos += 8
                    If BitConverter.ToInt64(m, pos - 8) = -1 Then Return Nothing
                    Dim text As New MemoryStream
                    Dim chunk As Integer = BitConverter.ToInt32(m, pos)
                    While chunk > 0
                        text.Write(m, pos + 4, chunk)
                        pos += 4 + chunk
                        chunk = BitConverter.ToInt32(m, pos)
                    End While
                    pos += 4
                    Return Encoding.Unicode.GetString(text.ToArray())
                End If
                Dim length As Integer = BitConverter.ToUInt16(m, pos)
                pos += 2
                If length = &HFFFF Then Return Nothing
                pos += length
                Return Encoding.Unicode.GetString(m, pos - length, length)
            Case &H26
                Dim length As Integer = m(pos + 2)
                pos += 3 + length
                Select Case length
                    Case 0 : Return Nothing
                    Case 1 : Return CInt(m(pos - 1))
                    Case 2 : Return CInt(BitConverter.ToInt16(m, pos - 2))
                    Case 4 : Return BitConverter.ToInt32(m, pos - 4)
                    Case Else : Return BitConverter.ToInt64(m, pos - 8)
                End Select
        End Select
        ' Any parameter type other than NVARCHAR or INTN throws here, and Serve then drops the
        ' connection, whereas SQL Server accepts every parameter type.
        Throw New NotSupportedException("TDS type " & m(pos))
    End Function

    ' Runs a command and writes its result sets (a function returning void gives none), a column named
    ' return_value also as RETURNSTATUS, and the closing DONE; a PostgreSQL error as an ERROR token.
    Private Sub Run(ByVal command As NpgsqlCommand, ByVal reply As Reply, ByVal done As Byte)
        Dim status As Object = Nothing
        Dim results As Boolean = False
        Try
            Using command
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 AndAlso reader.GetDataTypeName(0) <> "void" Then
                            results = True
                            reply.Columns(reader)
                            Dim count As Long = 0
                            While reader.Read()
                                reply.Row(reader)
                                count += 1
                                For i As Integer = 0 To reader.FieldCount - 1
                                    If reader.GetName(i).ToLowerInvariant() = "return_value" Then status = reader.GetValue(i)
                                Next
                            End While
                            reply.Done(If(done = TokenDone, TokenDone, TokenDoneInProc), DoneMore Or DoneCount, count)
                        End If
                    Loop While reader.NextResult()
                    If status IsNot Nothing AndAlso Not IsDBNull(status) Then reply.ReturnStatus(CInt(status))
                    reply.Done(done, If(results, 0, DoneCount), Math.Max(reader.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As PostgresException
            ' Apart from the three SQLSTATEs mapped below, every PostgreSQL error becomes number
            ' 50000 with state 1 and severity 16, whereas SQL Server sends a number, state and
            ' severity of its own for each error.
            Dim number As Integer = 50000
            Select Case ex.SqlState
                Case "40P01" : number = 1205
                Case "25P01" : number = 3903
                Case "42883" : number = 2812
            End Select
            reply.Error(number, ex.MessageText)
            reply.Done(done, DoneError, 0)
        End Try
    End Sub

    ' The tokens of one response, sent in packets of PacketSize bytes.
    Private Class Reply
        Private ReadOnly Body As New MemoryStream
        Private ReadOnly W As New BinaryWriter(Body)

        Private Shared Function BVarChar(ByVal text As String) As Byte()
            Return New Byte() {text.Length}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
        End Function

        Private Sub Token(ByVal type As Byte, ByVal ParamArray parts As Byte()())
            Dim data As Byte() = parts.SelectMany(Function(p) p).ToArray()
            W.Write(type)
            W.Write(CUShort(data.Length))
            W.Write(data)
        End Sub

        Public Sub PreLogin()
            ' Option VERSION at offset 11, length 6; ENCRYPTION at 17, length 1: 2, not supported.
            W.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
        End Sub

        Public Sub Login(ByVal database As String)
            ' LOGINACK: SQL_TSQL, TDS 7.4, program name and version.
            Token(&HAD, {1, &H74, 0, 0, 4}, BVarChar("SQL Server stand-in"), {11, 0, 0, 0})
            Token(&HE3, {1}, BVarChar(database), BVarChar("master"))
            Token(&HE3, {7, 5}, Collation, {0})
            Token(&HE3, {4}, BVarChar(CStr(PacketSize)), BVarChar(CStr(PacketSize)))
            Done(TokenDone, 0, 0)
        End Sub

        ' COLMETADATA: every column as a nullable NVARCHAR(4000).
        Public Sub Columns(ByVal reader As NpgsqlDataReader)
            W.Write(CByte(&H81))
            W.Write(CUShort(reader.FieldCount))
            For i As Integer = 0 To reader.FieldCount - 1
                W.Write(0)
                W.Write(CUShort(1))
                W.Write(CByte(&HE7))
                W.Write(CUShort(8000))
                W.Write(Collation)
                W.Write(BVarChar(reader.GetName(i)))
            Next
        End Sub

        Public Sub Row(ByVal reader As NpgsqlDataReader)
            W.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                If reader.IsDBNull(i) Then
                    W.Write(UShort.MaxValue)
                Else
                    ' Every value is sent as its text from Convert.ToString, so clients read
                    ' strings even for numbers and dates, whereas SQL Server sends each column in
                    ' its own type.
                    Dim value As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i)))
                    W.Write(CUShort(value.Length))
                    W.Write(value)
                End If
            Next
        End Sub

        Public Sub Done(ByVal type As Byte, ByVal status As UShort, ByVal count As Long)
            W.Write(type)
            W.Write(status)
            W.Write(CUShort(0))
            W.Write(count)
        End Sub

        Public Sub ReturnStatus(ByVal value As Integer)
            W.Write(CByte(&H79))
            W.Write(value)
        End Sub

        Public Sub [Error](ByVal number As Integer, ByVal text As String)
            Token(&HAA, BitConverter.GetBytes(number), {1, 16}, BitConverter.GetBytes(CUShort(text.Length)),
                  Encoding.Unicode.GetBytes(text), BVarChar(""), BVarChar(""), BitConverter.GetBytes(0))
        End Sub

        Public Sub Send(ByVal stream As Stream)
            Dim data As Byte() = Body.ToArray()
            Dim offset As Integer = 0
            Dim id As Integer = 1
            Do
                Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
                Dim last As Integer = If(offset + size = data.Length, 1, 0)
                stream.Write(New Byte() {4, last, (size + 8) >> 8, (size + 8) And 255, 0, 0, id Mod 256, 0})
                stream.Write(data, offset, size)
                offset += size
                id += 1
            Loop While offset < data.Length
        End Sub
    End Class
End Module
