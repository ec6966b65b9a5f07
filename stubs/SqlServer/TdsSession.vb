' Stand-in for Microsoft SQL Server (TDS) used for development and tests; it is not the real server.
' One TdsSession serves one TCP connection: it reads TDS messages (PRELOGIN, LOGIN7, SQL batch,
' RPC sp_executesql, transaction requests, attention) and answers with TDS tokens.
Imports System.IO
Imports System.Text
Imports Mono.Data.Sqlite

Public Class TdsSession
    Private Const ServerName As String = "SqlServerStandIn"
    Private ReadOnly net As Stream
    Private ReadOnly outBuf As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(outBuf)
    Private db As SqliteConnection
    Private dbName As String = ""
    Private packetSize As Integer = 4096
    Private packetId As Byte
    Private inTransaction As Boolean
    Private transactionId As Long

    Public Sub New(stream As Stream)
        net = stream
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer, status As Integer
                Dim data As Byte() = ReadMessage(type, status)
                If data Is Nothing Then Exit Do
                ' On RESETCONNECTION only an open transaction is rolled back, whereas SQL Server
                ' also resets the rest of the session state, such as temporary tables and SET
                ' options.
                If (status And &H8) <> 0 Then RollbackOpenTransaction() ' RESETCONNECTION (pool reuse)
                Try
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(data)
                        Case &H1 : RunBatch(Encoding.Unicode.GetString(data, SkipHeaders(data), data.Length - SkipHeaders(data)), Nothing)
                        Case &H3 : RunRpc(data)
                        Case &HE : RunTransactionRequest(data)
                        ' Each request here runs to the end before the next message is read, so an
                        ' attention only gets its acknowledging DONE and cancels nothing, unlike
                        ' SQL Server.
                        Case &H6 : Done(&H20, 0) ' attention acknowledged
                        Case Else : Throw New NotSupportedException("TDS packet type " & type & " is not supported.")
                    End Select
                Catch ex As Exception
                    outBuf.SetLength(0)
                    WriteError(ex.Message)
                    Done(&H2, 0)
                End Try
                Send()
            Loop
        Finally
            If db IsNot Nothing Then db.Dispose()
        End Try
    End Sub

    ' ---- packets ----

    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        status = 0
        Do
            If Not ReadFully(header, 8) Then Return Nothing
            type = header(0)
            status = status Or header(1)
            Dim length As Integer = header(2) * 256 + header(3) - 8
            Dim part(length - 1) As Byte
            If Not ReadFully(part, length) Then Return Nothing
            body.Write(part, 0, length)
            If (header(1) And 1) <> 0 Then Return body.ToArray() ' end of message
        Loop
    End Function

    Private Function ReadFully(buffer As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = net.Read(buffer, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends the tokens written so far as tabular-result packets of the negotiated size.</summary>
    Private Sub Send()
        Dim data As Byte() = outBuf.ToArray()
        outBuf.SetLength(0)
        Dim pos As Integer = 0
        While pos < data.Length
            Dim size As Integer = Math.Min(packetSize - 8, data.Length - pos)
            Dim last As Boolean = pos + size >= data.Length
            Dim header As Byte() = {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, packetId, 0}
            packetId = CByte((packetId + 1) And 255)
            net.Write(header, 0, 8)
            net.Write(data, pos, size)
            pos += size
        End While
        net.Flush()
    End Sub

    ' ALL_HEADERS (TDS 7.2+) starts with its own total length.
    Private Shared Function SkipHeaders(data As Byte()) As Integer
        Return BitConverter.ToInt32(data, 0)
    End Function

    ' ---- requests ----

    Private Sub PreLogin()
        ' Options VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS (off), then their data.
        Dim lengths As Integer() = {6, 1, 1, 4, 1}
        ' ENCRYPTION is always answered as not supported, where SQL Server can negotiate TLS.
        Dim values As Byte() = {15, 0, &H7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            w.Write(New Byte() {i, offset >> 8, offset And 255, 0, lengths(i)})
            offset += lengths(i)
        Next
        w.Write(CByte(&HFF))
        w.Write(values)
    End Sub

    Private Sub Login(data As Byte())
        ' The login's user name and password are never read here, so any credentials are accepted,
        ' unlike SQL Server, which checks them.
        Dim tdsVersion As Byte() = BitConverter.GetBytes(BitConverter.ToUInt32(data, 4))
        Array.Reverse(tdsVersion) ' LOGINACK carries it big-endian
        Dim requested As Integer = BitConverter.ToInt32(data, 8)
        Dim nameAt As Integer = BitConverter.ToUInt16(data, 68)
        dbName = Encoding.Unicode.GetString(data, nameAt, BitConverter.ToUInt16(data, 70) * 2)
        If dbName = "" Then dbName = "master"
        db = Program.OpenDatabase(dbName)
        Dim newSize As Integer = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)

        EnvChange(1, BVarChar(dbName), BVarChar("master"))
        EnvChange(7, BVarBytes(TdsColumn.Collation), BVarBytes({}))
        EnvChange(4, BVarChar(newSize.ToString()), BVarChar("4096"))
        Dim progName As Byte() = BVarChar("Microsoft SQL Server")
        w.Write(CByte(&HAD)) ' LOGINACK
        w.Write(CUShort(1 + 4 + progName.Length + 4))
        w.Write(CByte(1))
        w.Write(tdsVersion)
        w.Write(progName)
        w.Write(New Byte() {15, 0, &H7, &HD0})
        Done(0, 0)
        Send() ' still in 4096-byte packets
        packetSize = newSize
    End Sub

    Private Sub RunRpc(data As Byte())
        Dim pos As Integer = SkipHeaders(data)
        Dim nameLength As Integer = BitConverter.ToUInt16(data, pos)
        Dim proc As String
        If nameLength = &HFFFF Then
            Dim procId As Integer = BitConverter.ToUInt16(data, pos + 2)
            proc = If(procId = 10, "sp_executesql", "procedure #" & procId)
            pos += 4
        Else
            proc = Encoding.Unicode.GetString(data, pos + 2, nameLength * 2)
            pos += 2 + nameLength * 2
        End If
        ' Only sp_executesql is run, while SQL Server executes any stored procedure by name or id.
        If Not proc.ToLowerInvariant().EndsWith("sp_executesql") Then
            Throw New NotSupportedException("Only sp_executesql is supported, not " & proc & ".")
        End If
        pos += 2 ' option flags
        ' Parameters: the statement, the declaration string, then the named values.
        Dim values As New List(Of Object)
        Dim named As New Dictionary(Of String, Object)
        While pos < data.Length
            Dim n As Integer = data(pos)
            Dim name As String = Encoding.Unicode.GetString(data, pos + 1, n * 2)
            ' Parameter status flags are skipped, so output parameters get no value back, unlike
            ' SQL Server, which returns them in RETURNVALUE tokens.
            pos += 1 + n * 2 + 1 ' name and status flags
            Dim value As Object = TdsColumn.ReadParameter(data, pos)
            If values.Count >= 2 Then named(name.ToLowerInvariant()) = value
            values.Add(value)
        End While
        RunBatch(CStr(values(0)), named)
    End Sub

    Private Sub RunTransactionRequest(data As Byte())
        Dim request As Integer = BitConverter.ToUInt16(data, SkipHeaders(data))
        Dim id As Byte() = BVarBytes(BitConverter.GetBytes(transactionId))
        Select Case request
            Case 5 ' TM_BEGIN_XACT
                Program.Execute(db, "BEGIN")
                inTransaction = True
                transactionId += 1
                EnvChange(8, BVarBytes(BitConverter.GetBytes(transactionId)), {0})
            Case 7 ' TM_COMMIT_XACT
                Program.Execute(db, "COMMIT")
                inTransaction = False
                EnvChange(9, {0}, id)
            Case 8 ' TM_ROLLBACK_XACT
                RollbackOpenTransaction()
                EnvChange(10, {0}, id)
            Case Else
                Throw New NotSupportedException("Transaction request " & request & " is not supported.")
        End Select
        Done(0, 0)
    End Sub

    Private Sub RollbackOpenTransaction()
        If Not inTransaction Then Return
        inTransaction = False
        Try
            Program.Execute(db, "ROLLBACK")
        Catch ex As SqliteException
            ' SQLite may already have ended it.
        End Try
    End Sub

    ' ---- running SQL ----

    ''' <summary>Runs each statement of a batch; the first failing one ends the batch with an error.</summary>
    Private Sub RunBatch(sql As String, parameters As Dictionary(Of String, Object))
        Dim statements As List(Of String) = SqlRewriter.SplitStatements(sql)
        If statements.Count = 0 Then Done(0, 0)
        For i As Integer = 0 To statements.Count - 1
            Dim mark As Long = outBuf.Length
            Try
                RunStatement(statements(i), parameters, i < statements.Count - 1)
            Catch ex As Exception
                outBuf.SetLength(mark)
                WriteError(ex.Message)
                Done(&H2, 0)
                Exit For
            End Try
        Next
    End Sub

    Private Sub RunStatement(statement As String, parameters As Dictionary(Of String, Object), more As Boolean)
        Dim sql As String = SqlRewriter.Rewrite(statement, dbName)
        Dim verb As String = SqlRewriter.FirstWord(sql)
        Dim moreFlag As Integer = If(more, 1, 0)
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = sql
            If parameters IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Object) In parameters
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
            End If
            If verb = "SELECT" OrElse verb = "WITH" Then
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Done(moreFlag Or &H10, WriteRows(reader), &HC1)
                End Using
            Else
                Dim count As Integer = cmd.ExecuteNonQuery()
                If verb = "INSERT" OrElse verb = "UPDATE" OrElse verb = "DELETE" Then
                    Done(moreFlag Or &H10, count)
                Else
                    Done(moreFlag, 0)
                End If
            End If
        End Using
    End Sub

    ''' <summary>Writes COLMETADATA and one ROW per row; returns the row count.</summary>
    Private Function WriteRows(reader As SqliteDataReader) As Integer
        Dim count As Integer = reader.FieldCount
        Dim names(count - 1) As String, declared(count - 1) As String
        For i As Integer = 0 To count - 1
            names(i) = reader.GetName(i)
            declared(i) = reader.GetDataTypeName(i)
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(count - 1) As Object
            For i As Integer = 0 To count - 1
                values(i) = reader.GetValue(i)
            Next
            rows.Add(values)
        End While

        Dim columns(count - 1) As TdsColumn
        w.Write(CByte(&H81))
        w.Write(CUShort(count))
        For i As Integer = 0 To count - 1
            columns(i) = New TdsColumn(names(i), declared(i), rows, i)
            columns(i).WriteMetadata(w)
        Next
        For Each values As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To count - 1
                columns(i).WriteValue(w, values(i))
            Next
        Next
        Return rows.Count
    End Function

    ' ---- tokens ----

    Private Sub Done(status As Integer, count As Long, Optional command As Integer = 0)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    Private Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Private Sub WriteError(message As String)
        message = message.Trim().Split(ChrW(10)).Last() ' SQLite's detail line, without "SQLite error"
        Console.Error.WriteLine("error: " & message)
        Dim text As Byte() = Encoding.Unicode.GetBytes(message)
        Dim server As Byte() = BVarChar(ServerName), proc As Byte() = BVarChar("")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + text.Length + server.Length + proc.Length + 4))
        w.Write(50000) ' number
        w.Write(CByte(1)) ' state
        w.Write(CByte(16)) ' class
        w.Write(CUShort(message.Length))
        w.Write(text)
        w.Write(server)
        w.Write(proc)
        w.Write(1) ' line
    End Sub

    ' A one-byte length in characters, then the UCS-2 text.
    Private Shared Function BVarChar(s As String) As Byte()
        Dim result As Byte() = BVarBytes(Encoding.Unicode.GetBytes(s))
        result(0) = CByte(s.Length)
        Return result
    End Function

    ' A one-byte length, then the bytes.
    Private Shared Function BVarBytes(bytes As Byte()) As Byte()
        Dim result(bytes.Length) As Byte
        result(0) = CByte(bytes.Length)
        bytes.CopyTo(result, 1)
        Return result
    End Function
End Class
