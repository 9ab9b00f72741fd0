' Stand-in for SQL Server, not the real product: a TDS 7.4 listener on 127.0.0.1 that speaks what
' the SqlClient of Mono sends (PRELOGIN without TLS, LOGIN7, SQL batches, sp_executesql RPC calls)
' and answers with the tokens that client reads. Statements go to SqlEngine.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Each connection runs on its own background thread. The thread reads one whole message, builds
''' the complete reply in memory and only then sends it in packets, so requests on a connection are
''' answered strictly in turn. Unlike SQL Server, it never reads the password, reports one fixed
''' collation for every string, and sends each result column with a type inferred from its values
''' rather than a declared type.
''' </summary>
Public Class TdsServer

    Private Const ServerName As String = "SqlServerStandIn"
    ''' <summary>Latin1_General_CI_AS, code page 1252, as five collation bytes.</summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public ReadOnly Property Engine As New SqlEngine()
    Private listener As TcpListener

    ''' <summary>Listens on 127.0.0.1 only; port 0 takes a free port. Returns the port.</summary>
    Public Function Start(port As Integer) As Integer
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Thread(AddressOf AcceptConnections) With {.IsBackground = True}
        acceptor.Start()
        Return DirectCast(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub AcceptConnections()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>One connection: reads messages until the client closes it.</summary>
    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim session As New Session()
            Dim packetSize As Integer = 4096

            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    Dim reply As New MemoryStream()
                    Dim w As New BinaryWriter(reply)

                    Select Case type
                        Case &H12
                            WritePrelogin(w)
                        Case &H10
                            packetSize = Login(message, session, w)
                        Case &H1
                            Dim headers As Integer = BitConverter.ToInt32(message, 0)
                            WriteResults(w, Engine.Execute(session, Encoding.Unicode.GetString(message, headers, message.Length - headers), Nothing))
                        Case &H3
                            Rpc(message, session, w)
                        Case &H6
                            ' An attention is answered at once with DONE_ATTN. Requests on a
                            ' connection never overlap, so there is no running batch to cancel,
                            ' whereas SQL Server first stops the request in progress.
                            WriteDone(w, &H20, 0)
                        Case Else
                            Return
                    End Select

                    WriteMessage(stream, reply.ToArray(), packetSize)
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    ''' <summary>Joins the packets of one message; each has an 8-byte header, length big-endian.</summary>
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte

        Do
            stream.ReadExactly(header, 0, 8)
            type = header(0)
            Dim body((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            stream.ReadExactly(body, 0, body.Length)
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1

        Return message.ToArray()
    End Function

    ''' <summary>Splits a reply into packets of the negotiated size, type 4, the last marked.</summary>
    Private Shared Sub WriteMessage(stream As Stream, payload As Byte(), packetSize As Integer)
        Dim offset As Integer = 0
        Dim packetId As Integer = 1

        Do
            Dim length As Integer = Math.Min(packetSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + length >= payload.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((length + 8) >> 8), CByte((length + 8) And &HFF), 0, 0, CByte(packetId And &HFF), 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, length)
            offset += length
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>VERSION, ENCRYPTION not supported, INSTOPT, empty THREADID, MARS off.</summary>
    Private Shared Sub WritePrelogin(w As BinaryWriter)
        Dim options As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1

        For i As Integer = 0 To options.Length - 1
            w.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next

        w.Write(CByte(&HFF))
        For Each optionData As Byte() In options
            w.Write(optionData)
        Next
    End Sub

    ''' <summary>
    ''' Accepts any SQL login into an existing catalog, keeps user and host for SUSER_SNAME and
    ''' HOST_NAME, and returns the packet size the client asked for.
    ''' </summary>
    Private Function Login(message As Byte(), session As Session, w As BinaryWriter) As Integer
        session.HostName = LoginText(message, 36)
        session.UserName = LoginText(message, 40)
        Dim database As String = LoginText(message, 68)
        If database.Length = 0 Then database = "master"

        If Not Engine.Databases.ContainsKey(database) Then
            Console.WriteLine("Accesso rifiutato: il database " & database & " non esiste.")
            WriteError(w, New SqlError(4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed."))
            WriteDone(w, 2, 0)
            Return 4096
        End If

        session.DatabaseName = Engine.Databases(database).Name
        Console.WriteLine("[" & session.DatabaseName & "] accesso di '" & session.UserName & "' da '" & session.HostName & "'")
        ' The requested packet size is used exactly as sent, with no bounds, while SQL Server
        ' keeps it between 512 and 32767 bytes.
        Dim packetSize As Integer = BitConverter.ToInt32(message, 8)

        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + ServerName.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        w.Write(VarChar(ServerName))
        w.Write(New Byte() {16, 0, 0, 0})

        WriteEnvChange(w, 1, VarChar(session.DatabaseName), VarChar("master"))
        WriteEnvChange(w, 7, New Byte() {5}.Concat(Collation).ToArray(), New Byte() {0})
        WriteEnvChange(w, 4, VarChar(packetSize.ToString()), VarChar("4096"))
        WriteDone(w, 0, 0)
        Return packetSize
    End Function

    ''' <summary>A LOGIN7 field: offset and length in characters at the given place, UCS-2 data.</summary>
    Private Shared Function LoginText(message As Byte(), place As Integer) As String
        Return Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, place), BitConverter.ToUInt16(message, place + 2) * 2)
    End Function

    ''' <summary>sp_executesql: the statement, the declarations, then the named values.</summary>
    Private Sub Rpc(message As Byte(), session As Session, w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)

        Try
            Dim nameLength As UShort = r.ReadUInt16()
            Dim procedure As String = If(nameLength = &HFFFF, "ProcID " & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
            r.ReadUInt16()

            ' Only sp_executesql is run, whether named or given as procedure id 10, which TDS
            ' assigns to it. Any other procedure gets an unsupported error instead of being
            ' executed.
            If procedure <> "ProcID 10" AndAlso Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw SqlError.Unsupported("la procedura " & procedure)
            End If

            Dim values As New List(Of KeyValuePair(Of String, Object))
            Do While r.BaseStream.Position < r.BaseStream.Length
                Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
            Loop

            Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ' The first two values are taken as the statement and the declarations. The
            ' declarations are never parsed, so parameter types come only from the values
            ' themselves, unlike SQL Server.
            For Each value As KeyValuePair(Of String, Object) In values.Skip(2)
                parameters(value.Key) = value.Value
            Next

            WriteResults(w, Engine.Execute(session, CStr(values(0).Value), parameters))

        Catch ex As SqlError
            Console.WriteLine("[" & session.DatabaseName & "] rifiutata, errore " & ex.Number & ": " & ex.Message)
            WriteError(w, ex)
            WriteDone(w, 2, 0)
        End Try
    End Sub

    ''' <summary>An RPC value: NVARCHAR (PLP for max), BITN or INTN.</summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()

        If type = &HE7 Then
            Dim maxLength As UShort = r.ReadUInt16()
            r.ReadBytes(5)
            If maxLength <> &HFFFF Then
                Dim length As UShort = r.ReadUInt16()
                Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
            End If

            If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
            Dim text As New MemoryStream()
            Do
                Dim chunk As Integer = r.ReadInt32()
                If chunk = 0 Then Exit Do
                text.Write(r.ReadBytes(chunk), 0, chunk)
            Loop
            Return Encoding.Unicode.GetString(text.ToArray())
        End If

        If type = &H68 OrElse type = &H26 Then
            r.ReadByte()
            Select Case r.ReadByte()
                Case 0 : Return Nothing
                Case 1 : Return If(type = &H68, CObj(r.ReadByte() <> 0), CInt(r.ReadByte()))
                Case 2 : Return CInt(r.ReadInt16())
                Case 4 : Return r.ReadInt32()
                Case Else : Return r.ReadInt64()
            End Select
        End If

        Throw SqlError.Unsupported("il tipo di parametro 0x" & type.ToString("X2"))
    End Function

    ''' <summary>One DONE per statement, DONE_MORE on all but the last; errors carry DONE_ERROR.</summary>
    Private Shared Sub WriteResults(w As BinaryWriter, results As List(Of StatementResult))
        For i As Integer = 0 To results.Count - 1
            Dim more As Integer = If(i < results.Count - 1, 1, 0)
            Dim result As StatementResult = results(i)

            If result.Error IsNot Nothing Then
                WriteError(w, result.Error)
                WriteDone(w, 2 Or more, 0)
            ElseIf result.Columns IsNot Nothing Then
                WriteResultSet(w, result)
                WriteDone(w, &H10 Or more, result.Rows.Count)
            Else
                WriteDone(w, If(result.RowCount >= 0, &H10, 0) Or more, Math.Max(result.RowCount, 0))
            End If
        Next

        If results.Count = 0 Then WriteDone(w, 0, 0)
    End Sub

    ''' <summary>
    ''' COLMETADATA and ROW tokens. Each column's type follows its first non-NULL value: INTN,
    ''' BITN, DECIMALN, FLTN, DATETIME2N, or NVARCHAR(max) sent as PLP.
    ''' </summary>
    Private Shared Sub WriteResultSet(w As BinaryWriter, result As StatementResult)
        Dim kinds As New List(Of Type)
        Dim scales As New List(Of Byte)

        w.Write(CByte(&H81))
        w.Write(CUShort(result.Columns.Count))

        For c As Integer = 0 To result.Columns.Count - 1
            Dim position As Integer = c
            Dim values As List(Of Object) = result.Rows.Select(Function(row) row(position)).Where(Function(v) v IsNot Nothing).ToList()
            ' A column whose values are all NULL is described as a 4-byte INTN. Every column is
            ' sent with user type 0 and the nullable flag, whatever the engine holds.
            Dim kind As Type = If(values.Count = 0, GetType(Integer), values(0).GetType())
            Dim scale As Byte = CByte(values.OfType(Of Decimal)().Select(Function(d) (Decimal.GetBits(d)(3) >> 16) And &HFF).DefaultIfEmpty(0).Max())
            kinds.Add(kind)
            scales.Add(scale)

            w.Write(0)
            w.Write(CUShort(1))
            If kind Is GetType(Integer) OrElse kind Is GetType(Long) Then
                w.Write(New Byte() {&H26, CByte(If(kind Is GetType(Integer), 4, 8))})
            ElseIf kind Is GetType(Boolean) Then
                w.Write(New Byte() {&H68, 1})
            ElseIf kind Is GetType(Decimal) Then
                ' Decimals always go out with precision 38, and the scale is the largest found
                ' among the column's values.
                w.Write(New Byte() {&H6A, 17, 38, scale})
            ElseIf kind Is GetType(Double) Then
                w.Write(New Byte() {&H6D, 8})
            ElseIf kind Is GetType(DateTime) Then
                w.Write(New Byte() {&H2A, 7})
            Else
                w.Write(New Byte() {&HE7, &HFF, &HFF})
                w.Write(Collation)
            End If
            w.Write(VarChar(result.Columns(c)))
        Next

        For Each row As Object() In result.Rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To row.Length - 1
                WriteValue(w, kinds(c), scales(c), row(c))
            Next
        Next
    End Sub

    Private Shared Sub WriteValue(w As BinaryWriter, kind As Type, scale As Byte, value As Object)
        If value Is Nothing Then
            If kind Is GetType(String) Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
        ElseIf kind Is GetType(Integer) Then
            w.Write(CByte(4))
            w.Write(CInt(value))
        ElseIf kind Is GetType(Long) Then
            w.Write(CByte(8))
            w.Write(CLng(value))
        ElseIf kind Is GetType(Boolean) Then
            w.Write(New Byte() {1, CByte(If(CBool(value), 1, 0))})
        ElseIf kind Is GetType(Decimal) Then
            Dim number As Decimal = Math.Round(CDec(value), scale)
            Dim magnitude As Decimal = Decimal.Truncate(Math.Abs(number) * CDec(Math.Pow(10, scale)))
            Dim bits As Integer() = Decimal.GetBits(magnitude)
            w.Write(New Byte() {17, CByte(If(number >= 0, 1, 0))})
            w.Write(bits(0))
            w.Write(bits(1))
            w.Write(bits(2))
            w.Write(0)
        ElseIf kind Is GetType(Double) Then
            w.Write(CByte(8))
            w.Write(CDbl(value))
        ElseIf kind Is GetType(DateTime) Then
            Dim moment As DateTime = CDate(value)
            w.Write(CByte(8))
            w.Write(BitConverter.GetBytes(moment.TimeOfDay.Ticks), 0, 5)
            w.Write(BitConverter.GetBytes((moment.Date - DateTime.MinValue).Days), 0, 3)
        Else
            Dim bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            w.Write(CULng(bytes.Length))
            If bytes.Length > 0 Then
                w.Write(bytes.Length)
                w.Write(bytes)
            End If
            w.Write(0)
        End If
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, e As SqlError)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + e.Message.Length * 2 + 1 + ServerName.Length * 2 + 1 + 4))
        w.Write(e.Number)
        w.Write(New Byte() {1, e.Severity})
        w.Write(CUShort(e.Message.Length))
        w.Write(Encoding.Unicode.GetBytes(e.Message))
        w.Write(VarChar(ServerName))
        w.Write(VarChar(""))
        ' State and line number are always 1 and no procedure name is sent, whatever statement
        ' failed.
        w.Write(1)
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, status As Integer, rowCount As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(rowCount)
    End Sub

    Private Shared Sub WriteEnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    ''' <summary>B_VARCHAR: a length byte in characters, then UCS-2.</summary>
    Private Shared Function VarChar(text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

End Class
