' Stand-in for SQL Server: speaks enough TDS for SqlClient and hands each call to MariaDB.
' Session.vb: one client connection: packets, PRELOGIN, LOGIN7, SQL batches, RPCs and attentions,
' each call run on the session's own MariaDB connection.
Imports System.Data
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

Public Class Session
    Private Class RpcParam
        Public Name As String, Status As Byte, Type As TdsType, Value As Object
    End Class

    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private packetSize As Integer = 4096
    Private db As MySqlConnection
    Private loginDb As String

    Public Sub New(client As TcpClient)
        Me.client = client : net = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type, status As Integer
                Dim data = Receive(type, status)
                If data Is Nothing Then Exit Do
                Select Case type
                    Case 18 : Send(Prelogin())
                    Case 16 : If Not Login(data) Then Exit Do
                    Case 1, 3
                        ' RESETCONNECTION(SKIPTRAN): a pooled connection is reused; go back to the login database.
                        If (status And &H18) <> 0 AndAlso Not String.Equals(db.Database, loginDb, StringComparison.OrdinalIgnoreCase) Then db.ChangeDatabase(loginDb)
                        Send(If(type = 1, Batch(data), Rpc(data)))
                    Case 6
                        Dim w As New TdsWriter()
                        w.Done(&HFD, &H20, 0, 0) ' DONE_ATTN
                        Send(w)
                    Case Else : Throw New NotSupportedException($"TDS packet type {type} is not supported")
                End Select
            Loop
        Catch ex As EndOfStreamException
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine($"session ended: {ex}")
        Finally
            db?.Dispose()
            client.Dispose()
        End Try
    End Sub

    ''' <summary>One client message (all packets up to EOM); Nothing when the client has gone.</summary>
    Private Function Receive(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream(), h(7) As Byte, first = True
        Do
            If net.Read(h, 0, 1) = 0 Then Return Nothing
            net.ReadExactly(h, 1, 7)
            If first Then type = h(0) : status = h(1) : first = False
            Dim body((CInt(h(2)) << 8 Or h(3)) - 9) As Byte
            net.ReadExactly(body, 0, body.Length)
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    ''' <summary>Sends a token stream as tabular-result packets of the negotiated size.</summary>
    Private Sub Send(w As TdsWriter)
        Dim data = w.Buf.ToArray(), out As New MemoryStream(), pos = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + n >= data.Length
            out.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}, 0, 8)
            out.Write(data, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        net.Write(out.GetBuffer(), 0, CInt(out.Length))
    End Sub

    ''' <summary>PRELOGIN answer: VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, MARS off.</summary>
    Private Function Prelogin() As TdsWriter
        ' ENCRYPTION is answered as not supported, so the session never switches to TLS; a real
        ' SQL Server supports encryption, and a client that requires it cannot connect here.
        Dim opts = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim ids = {0, 1, 2, 4}
        Dim w As New TdsWriter(), off = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            w.U8(ids(i)) : w.U8(off >> 8) : w.U8(off) : w.U8(0) : w.U8(opts(i).Length)
            off += opts(i).Length
        Next
        w.U8(&HFF)
        For Each o In opts : w.Raw(o) : Next
        Return w
    End Function

    ''' <summary>LOGIN7: opens MariaDB with the login's user, password and database; LOGINACK or ERROR.</summary>
    Private Function Login(d As Byte()) As Boolean
        Dim field = Function(o As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, o), BitConverter.ToUInt16(d, o + 2) * 2)
        Dim user = field(40)
        ' The password is obfuscated: each byte had its nibbles swapped, then was XORed with &HA5.
        Dim pwd = CType(Encoding.Unicode.GetBytes(field(44)).Select(Function(b)
                                                                         Dim x = b Xor &HA5
                                                                         Return CByte(((x << 4) Or (x >> 4)) And &HFF)
                                                                     End Function).ToArray(), Byte())
        loginDb = field(68)
        Dim csb As New MySqlConnectionStringBuilder(MariaBase) With {
            .UserID = user, .Password = Encoding.Unicode.GetString(pwd), .Database = loginDb,
            .AllowUserVariables = True, .GuidFormat = MySqlGuidFormat.None}
        Dim w As New TdsWriter()
        Try
            db = New MySqlConnection(csb.ConnectionString)
            db.Open()
        Catch ex As Exception
            w.Error(18456, 14, $"Login failed for user '{user}'. {ex.Message}", "")
            w.Done(&HFD, 2, 0, 0)
            Send(w)
            Return False
        End Try
        w.EnvChange(1, loginDb, "master")
        w.U8(&HE3) : w.U16(8) : w.U8(7) : w.U8(5) : w.Raw(TdsType.Collation) : w.U8(0) ' ENVCHANGE SQL collation
        Const prog = "TdsServer"
        w.U8(&HAD) : w.U16(10 + prog.Length * 2) : w.U8(1) : w.Raw({&H74, 0, 0, 4}) : w.BStr(prog) : w.Raw({15, 0, 7, &HD0}) ' LOGINACK, TDS 7.4
        Dim size = BitConverter.ToInt32(d, 8)
        w.EnvChange(4, size.ToString(), packetSize.ToString())
        w.Done(&HFD, 0, 0, 0)
        Send(w)
        packetSize = size
        Return True
    End Function

    ''' <summary>SQLBatch: ALL_HEADERS, then the text, run as given.</summary>
    Private Function Batch(d As Byte()) As TdsWriter
        Dim skip = BitConverter.ToInt32(d, 0)
        Return Execute(New MySqlCommand(Encoding.Unicode.GetString(d, skip, d.Length - skip), db), Nothing, "")
    End Function

    ''' <summary>RPC: sp_executesql (ProcID 10 or by name) or a stored procedure by name.</summary>
    Private Function Rpc(d As Byte()) As TdsWriter
        Dim r As New TdsReader(d, BitConverter.ToInt32(d, 0))
        Dim n = r.U16()
        Dim proc = If(n = &HFFFF, "#" & r.U16(), r.Str(n))
        r.U16() ' option flags
        Dim ps As New List(Of RpcParam)()
        Try
            While r.More AndAlso r.Peek() <> &HFF AndAlso r.Peek() <> &HFE ' stop at a batch separator
                Dim p As New RpcParam With {.Name = r.Str(r.U8()), .Status = r.U8()}
                p.Type = r.TypeInfo()
                p.Value = r.Value(p.Type)
                ' A parameter flagged to use its default is sent as NULL, whereas SQL Server uses
                ' the default declared by the procedure.
                If (p.Status And 2) <> 0 Then p.Value = DBNull.Value ' fDefaultValue: NULL in MariaDB
                ps.Add(p)
            End While
        Catch ex As NotSupportedException
            Dim w As New TdsWriter()
            w.Error(50000, 16, ex.Message, proc)
            w.Done(&HFE, 2, 0, 0)
            Return w
        End Try
        Dim cmd As MySqlCommand
        If proc = "#10" OrElse proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            cmd = New MySqlCommand(Regex.Replace(CStr(ps(0).Value), "\[?dbo\]?\.", "", RegexOptions.IgnoreCase), db)
            For Each p In ps.Skip(2) : cmd.Parameters.AddWithValue(p.Name, p.Value) : Next
            ps.Clear()
        Else
            proc = Regex.Replace(proc, "^\[?dbo\]?\.|\[|\]", "", RegexOptions.IgnoreCase)
            cmd = New MySqlCommand(proc, db) With {.CommandType = CommandType.StoredProcedure}
            For Each p In ps
                Dim mp = cmd.Parameters.AddWithValue(p.Name.TrimStart("@"c), p.Value)
                If (p.Status And 1) <> 0 Then mp.Direction = ParameterDirection.InputOutput
            Next
        End If
        Return Execute(cmd, ps, proc)
    End Function

    ''' <summary>Runs a command and writes its result sets, row counts, output values or error.
    ''' ps is Nothing for a SQL batch (DONE tokens), else the RPC's parameters (DONEINPROC, DONEPROC).</summary>
    Private Function Execute(cmd As MySqlCommand, ps As List(Of RpcParam), proc As String) As TdsWriter
        Dim w As New TdsWriter(), rpc = ps IsNot Nothing, doneTok = If(rpc, &HFF, &HFD)
        cmd.CommandTimeout = 0
        Try
            If db.State <> ConnectionState.Open Then db.Close() : db.Open()
            Dim affected As Integer
            Using rd = cmd.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then
                        Dim schema = rd.GetColumnSchema()
                        Dim types = Enumerable.Range(0, rd.FieldCount).Select(Function(i) TdsType.ForColumn(rd.GetFieldType(i), schema(i))).ToArray()
                        w.ColMetadata(types, Enumerable.Range(0, rd.FieldCount).Select(Function(i) rd.GetName(i)).ToArray())
                        Dim rows = 0L
                        Dim values(types.Length - 1) As Object
                        While rd.Read()
                            rd.GetValues(values) ' before the ROW token, so a conversion error can't cut a row
                            w.U8(&HD1)
                            For i = 0 To types.Length - 1 : w.Value(types(i), values(i)) : Next
                            rows += 1
                        End While
                        w.Done(doneTok, &H11, &HC1, rows) ' MORE | COUNT, SELECT
                    End If
                Loop While rd.NextResult()
                rd.Close()
                affected = rd.RecordsAffected
            End Using
            If Not rpc Then
                w.Done(&HFD, If(affected >= 0, &H10, 0), &HC5, Math.Max(affected, 0))
                Return w
            End If
            If affected >= 0 Then w.Done(&HFF, &H11, &HC5, affected)
            ' The return status is always 0, unlike SQL Server, which sends the value that the
            ' procedure returned.
            w.U8(&H79) : w.I32(0) ' RETURNSTATUS
            For i = 0 To ps.Count - 1
                If (ps(i).Status And 1) <> 0 Then w.ReturnValue(i, ps(i).Name, ps(i).Type, cmd.Parameters(i).Value)
            Next
            w.Done(&HFE, 0, &HE0, 0)
        Catch ex As Exception
            Console.WriteLine($"{proc}: {ex.Message}")
            w.Error(50000, 16, ex.Message, proc)
            w.Done(If(rpc, &HFE, &HFD), 2, 0, 0)
        End Try
        Return w
    End Function
End Class
