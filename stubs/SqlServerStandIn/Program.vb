' A stand-in for SQL Server, not SQL Server: a small TDS server for SpotAFault's tests and example site.
' It listens on 127.0.0.1 at the port given on its command line and answers the exchanges that SqlClient
' makes: PRELOGIN (encryption not supported), LOGIN7 (any login is accepted) and RPC calls of the four
' stored procedures of src/SpotAFault.sql, by name, doing what each does on rows kept in memory. Any other
' request gets a TDS error, so SqlClient raises a SqlException.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program

    Private Const PacketSize As Integer = 4096
    Private ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Private ReadOnly Events As New List(Of Dictionary(Of String, Object))

    Sub Main(ByVal args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message() As Byte = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 : Send(stream, PreLoginResponse())
                        Case &H10 : Send(stream, LoginResponse())
                        Case &H3 : Send(stream, RpcResponse(message))
                        Case &H6 : Send(stream, Done(&HFD, &H20, 0))
                        Case Else : Send(stream, ErrorResponse(40000, "The stand-in answers stored procedure calls only."))
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

#Region " Packets "

    ''' <summary>
    ''' Reads the packets of one message up to the one marked last; Nothing when the client closed.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header() As Byte = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            message.Write(ReadExactly(stream, (header(2) * 256 + header(3)) - 8), 0, (header(2) * 256 + header(3)) - 8)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer
        While done < count
            Dim read As Integer = stream.Read(buffer, done, count - done)
            If read = 0 Then Return Nothing
            done += read
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Sends a tabular response in packets of PacketSize bytes at most.
    ''' </summary>
    Private Sub Send(ByVal stream As Stream, ByVal payload() As Byte)
        Dim offset As Integer
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = &H4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

#End Region

#Region " Login "

    Private Function PreLoginResponse() As Byte()
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT and MARS, each as type, offset, length.
        Dim options()() As Byte = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim data As New MemoryStream()
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            data.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)}, 0, 5)
            offset += options(i).Length
        Next
        data.WriteByte(&HFF)
        For Each value() As Byte In options
            data.Write(value, 0, value.Length)
        Next
        Return data.ToArray()
    End Function

    ''' <summary>
    ''' The LOGIN7 message is never read. The reply names the master database and the fixed packet
    ''' size whatever the client asked for, whereas SQL Server switches to the requested database or
    ''' refuses the login.
    ''' </summary>
    Private Function LoginResponse() As Byte()
        Dim w As New BinaryWriter(New MemoryStream())
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(1))
                                WriteBVarChar(t, "SpotAFault")
                                WriteBVarChar(t, "master")
                            End Sub)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(7))
                                t.Write(CByte(Collation.Length))
                                t.Write(Collation)
                                t.Write(CByte(0))
                            End Sub)
        WriteToken(w, &HAD, Sub(t)
                                t.Write(CByte(1))
                                t.Write(New Byte() {&H74, 0, 0, 4})
                                WriteBVarChar(t, "SQL Server stand-in")
                                t.Write(New Byte() {15, 0, 0, 0})
                            End Sub)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(4))
                                WriteBVarChar(t, CStr(PacketSize))
                                WriteBVarChar(t, CStr(PacketSize))
                            End Sub)
        w.Write(Done(&HFD, 0, 0))
        Return DirectCast(w.BaseStream, MemoryStream).ToArray()
    End Function

#End Region

#Region " Stored procedures "

    Private Function RpcResponse(ByVal message() As Byte) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = r.ReadUInt32()
        Dim nameLength As UShort = r.ReadUInt16()
        If nameLength = &HFFFF Then Return ErrorResponse(2812, "The stand-in calls stored procedures by name only.")
        Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        r.ReadUInt16()
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            ' Parameters are not checked against the procedure, so an unknown name is kept or
            ' ignored, whereas SQL Server raises an error for it.
            While r.BaseStream.Position < r.BaseStream.Length
                Dim parameter As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                ' The status flags are read and dropped, so a parameter marked for output never
                ' comes back, unlike SQL Server, which returns each one after the call.
                r.ReadByte()
                parameters(parameter) = ReadValue(r)
            End While
        Catch ex As NotSupportedException
            Return ErrorResponse(8016, ex.Message)
        End Try

        Dim w As New BinaryWriter(New MemoryStream())
        SyncLock Events
            ' Only the bare name is matched, ignoring case. A name qualified with a schema or put
            ' in brackets, which SQL Server resolves, gets error 2812 here.
            Select Case name.ToUpperInvariant()
                Case "SPOTAFAULT_INSERTEVENT"
                    If Events.Exists(Function(e) CStr(e("@EventID")) = CStr(parameters("@EventID"))) Then
                        Return ErrorResponse(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object 'SpotAFault_Events'.")
                    End If
                    Events.Add(parameters)
                    w.Write(Done(&HFF, &H11, 1))
                Case "SPOTAFAULT_SELECTEVENTS"
                    Dim rows = Events.Where(Function(e) CDate(e("@EventTime")) >= CDate(parameters("@StartDate")) AndAlso CDate(e("@EventTime")) <= CDate(parameters("@EndDate"))) _
                                     .OrderByDescending(Function(e) CDate(e("@EventTime"))).ToList()
                    WriteRows(w, rows, "EventID", "ApplicationName", "EventCode", "EventDetailCode", "EventMessage", "EventTime", "EventType")
                Case "SPOTAFAULT_SELECTEVENT"
                    WriteRows(w, Events.Where(Function(e) CStr(e("@EventID")) = CStr(parameters("@EventID"))).ToList(), "EventDetails")
                Case "SPOTAFAULT_DELETEEVENT"
                    w.Write(Done(&HFF, &H11, Events.RemoveAll(Function(e) CStr(e("@EventID")) = CStr(parameters("@EventID")))))
                Case Else
                    Return ErrorResponse(2812, "Could not find stored procedure '" & name & "'.")
            End Select
        End SyncLock
        w.Write(CByte(&H79))
        w.Write(0)
        w.Write(Done(&HFE, 0, 0))
        Return DirectCast(w.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' Reads one parameter value of the types SqlClient sends for SpotAFault's calls.
    ''' </summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return Nothing
                    Case 1 : Return CInt(r.ReadByte())
                    Case 2 : Return CInt(r.ReadInt16())
                    Case 4 : Return r.ReadInt32()
                    ' An eight-byte integer is narrowed to Integer, so a value beyond its range
                    ' raises OverflowException instead of being kept as SQL Server keeps a bigint.
                    Case Else : Return CInt(r.ReadInt64())
                End Select
            Case &H6F
                r.ReadByte()
                If r.ReadByte() = 0 Then Return Nothing
                Return BaseDate.AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10.0 / 3.0)
            Case &HE7, &HA5
                Dim maxLength As UShort = r.ReadUInt16()
                If type = &HE7 Then r.ReadBytes(5)
                Dim data() As Byte
                If maxLength = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim length As UShort = r.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If data Is Nothing OrElse type = &HA5 Then Return data
                Return Encoding.Unicode.GetString(data)
            Case Else
                Throw New NotSupportedException("The stand-in does not take parameters of TDS type " & type & ".")
        End Select
    End Function

    Private Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As UInteger = r.ReadUInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(CInt(chunk)), 0, CInt(chunk))
        Loop
    End Function

#End Region

#Region " Tokens "

    ''' <summary>
    ''' Writes a result set of the named columns, typed as in src/SpotAFault.sql, then its row count.
    ''' </summary>
    Private Sub WriteRows(ByVal w As BinaryWriter, ByVal rows As List(Of Dictionary(Of String, Object)), ByVal ParamArray columns() As String)
        w.Write(CByte(&H81))
        w.Write(CUShort(columns.Length))
        For Each column As String In columns
            w.Write(0UI)
            w.Write(CUShort(1))
            Select Case column
                Case "EventCode", "EventDetailCode", "EventType"
                    w.Write(New Byte() {&H26, 4})
                Case "EventTime"
                    w.Write(New Byte() {&H6F, 8})
                Case "EventDetails"
                    w.Write(CByte(&HA5))
                    w.Write(UShort.MaxValue)
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(If(column = "EventMessage", UShort.MaxValue, CUShort(If(column = "EventID", 72, 512))))
                    w.Write(Collation)
            End Select
            WriteBVarChar(w, column)
        Next
        ' No value is ever written as NULL here, unlike SQL Server, which marks a NULL column
        ' value with a length of its own.
        For Each row As Dictionary(Of String, Object) In rows
            w.Write(CByte(&HD1))
            For Each column As String In columns
                Dim value As Object = row("@" & column)
                Select Case column
                    Case "EventCode", "EventDetailCode", "EventType"
                        w.Write(CByte(4))
                        w.Write(CInt(value))
                    Case "EventTime"
                        Dim time As DateTime = CDate(value)
                        w.Write(CByte(8))
                        w.Write((time.Date - BaseDate).Days)
                        w.Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case "EventDetails", "EventMessage"
                        Dim data() As Byte = If(column = "EventMessage", Encoding.Unicode.GetBytes(CStr(value)), DirectCast(value, Byte()))
                        w.Write(CULng(data.Length))
                        If data.Length > 0 Then
                            w.Write(CUInt(data.Length))
                            w.Write(data)
                        End If
                        w.Write(0UI)
                    Case Else
                        Dim data() As Byte = Encoding.Unicode.GetBytes(CStr(value))
                        w.Write(CUShort(data.Length))
                        w.Write(data)
                End Select
            Next
        Next
        w.Write(Done(&HFF, &H11, rows.Count))
    End Sub

    Private Function ErrorResponse(ByVal number As Integer, ByVal text As String) As Byte()
        Dim w As New BinaryWriter(New MemoryStream())
        WriteToken(w, &HAA, Sub(t)
                                t.Write(number)
                                t.Write(New Byte() {1, 16})
                                t.Write(CUShort(text.Length))
                                t.Write(Encoding.Unicode.GetBytes(text))
                                WriteBVarChar(t, "stand-in")
                                WriteBVarChar(t, String.Empty)
                                t.Write(1)
                            End Sub)
        w.Write(Done(&HFD, 2, 0))
        Return DirectCast(w.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' A DONE (FD), DONEPROC (FE) or DONEINPROC (FF) token.
    ''' </summary>
    Private Function Done(ByVal token As Byte, ByVal status As UShort, ByVal count As Long) As Byte()
        Dim data(12) As Byte
        data(0) = token
        BitConverter.GetBytes(status).CopyTo(data, 1)
        BitConverter.GetBytes(count).CopyTo(data, 5)
        Return data
    End Function

    ''' <summary>
    ''' Writes a token whose body follows its two-byte length.
    ''' </summary>
    Private Sub WriteToken(ByVal w As BinaryWriter, ByVal token As Byte, ByVal body As Action(Of BinaryWriter))
        Dim t As New BinaryWriter(New MemoryStream())
        body(t)
        Dim data() As Byte = DirectCast(t.BaseStream, MemoryStream).ToArray()
        w.Write(token)
        w.Write(CUShort(data.Length))
        w.Write(data)
    End Sub

    Private Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

#End Region

End Module
