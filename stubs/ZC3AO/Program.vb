' Stand-in for the real three-output analog module, which is not rebuilt here: a Modbus RTU slave
' on one end of a virtual serial cable (see ../zc3ao.sh), enough for the wizard to talk to.
'
' Usage: ZC3AO.exe DEVICE [addr=N] [baud=N] [parity=None|Odd|Even] [REGISTER=VALUE ...]
' It answers functions 3, 6 and 16 at its address, stays silent on another address or a bad CRC,
' and answers exception 1 (illegal function) to any other function.
Imports System.Collections.Generic
Imports System.IO.Ports

Module Program

    ''' <summary>Register 0: identity, high byte 30.</summary>
    Const Identity As Integer = 30 * 256 + 5
    ''' <summary>Register 1: firmware release.</summary>
    Const Firmware As Integer = 123
    ''' <summary>Longest wait, in ms, for the rest of a frame that came in pieces.</summary>
    Const MaxWait As Integer = 100

    Dim address As Integer = 1
    Dim registers(65535) As Integer
    ''' <summary>Per-output parameters, keyed by (output 1..3, parameter number); 0 when never stored.</summary>
    Dim parameters As New Dictionary(Of (Integer, Integer), Integer)

    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: ZC3AO.exe DEVICE [addr=N] [baud=N] [parity=None|Odd|Even] [REGISTER=VALUE ...]")
            Return 2
        End If
        Dim baud As Integer = 38400
        Dim parity As Parity = Parity.None
        registers(0) = Identity
        registers(1) = Firmware
        ' Registers 17-18 hold the module's own address and baud index, unless an argument sets them.
        registers(17) = -1
        registers(18) = -1
        For Each arg As String In args.Skip(1)
            Dim kv() As String = arg.Split("="c)
            Dim number As Integer
            Try
                If kv.Length <> 2 Then
                    Throw New ArgumentException()
                ElseIf kv(0) = "addr" Then
                    address = CInt(kv(1))
                ElseIf kv(0) = "baud" Then
                    baud = CInt(kv(1))
                ElseIf kv(0) = "parity" AndAlso Array.IndexOf({"None", "Odd", "Even"}, kv(1)) >= 0 Then
                    parity = CType([Enum].Parse(GetType(Parity), kv(1)), Parity)
                ElseIf Integer.TryParse(kv(0), number) AndAlso number >= 0 AndAlso number <= 65535 Then
                    registers(number) = CInt(kv(1)) And &HFFFF
                Else
                    Throw New ArgumentException()
                End If
            Catch ex As Exception
                Console.Error.WriteLine("bad argument: " & arg)
                Return 2
            End Try
        Next
        If registers(17) < 0 Then registers(17) = address
        If registers(18) < 0 Then registers(18) = Array.IndexOf({2400, 4800, 9600, 19200, 38400, 57600, 115200}, baud) And &HFFFF

        Dim port As New SerialPort(args(0), baud, parity, 8, StopBits.One)
        Try
            port.Open()
        Catch ex As Exception
            Console.Error.WriteLine("cannot open " & args(0) & ": " & ex.Message)
            Return 1
        End Try
        ' 3.5 characters of 11 bits, at least a few ms: on a pty, bytes come with no timing at all.
        Dim gap As Integer = Math.Max(5, CInt(Math.Ceiling(38500.0 / baud)))
        Console.WriteLine("ready on " & args(0) & " addr=" & address & " baud=" & baud & " parity=" & parity.ToString())

        Do
            Dim frame() As Byte = ReadFrame(port, gap)
            Dim reply() As Byte = Answer(frame)
            Console.WriteLine(ToHex(frame) & " -> " & If(reply Is Nothing, "(silent)", ToHex(reply)))
            If reply IsNot Nothing Then port.Write(reply, 0, reply.Length)
        Loop
    End Function

    ''' <summary>
    ''' Waits for a frame: it ends as soon as a function 3, 6 or 16 request has its full length,
    ''' otherwise at a silence of gap ms; a frame still too short waits up to MaxWait ms for the rest.
    ''' </summary>
    Function ReadFrame(ByVal port As SerialPort, ByVal gap As Integer) As Byte()
        Dim buf As New List(Of Byte)
        port.ReadTimeout = SerialPort.InfiniteTimeout
        buf.Add(CByte(port.ReadByte()))
        port.ReadTimeout = gap
        Dim silence As Stopwatch = Stopwatch.StartNew()
        Do
            Dim need As Integer = Needed(buf)
            If buf.Count >= need AndAlso buf.Count >= 2 AndAlso (buf(1) = 3 OrElse buf(1) = 6 OrElse buf(1) = 16) Then Exit Do
            Try
                buf.Add(CByte(port.ReadByte()))
                silence.Restart()
            Catch ex As TimeoutException
                If buf.Count >= need OrElse silence.ElapsedMilliseconds >= MaxWait Then Exit Do
            End Try
        Loop
        Return buf.ToArray()
    End Function

    ''' <summary>
    ''' The length the frame needs: exact for functions 3, 6 and 16 (once the byte count of a 16 is
    ''' in), else the least one (address, function, CRC).
    ''' </summary>
    Function Needed(ByVal buf As List(Of Byte)) As Integer
        If buf.Count < 2 Then Return 4
        Select Case buf(1)
            Case 3, 6
                Return 8
            Case 16
                Return If(buf.Count < 7, 7, 9 + buf(6))
            Case Else
                Return 4
        End Select
    End Function

    ''' <summary>The answer to a request, or Nothing to stay silent.</summary>
    Function Answer(ByVal f() As Byte) As Byte()
        Dim n As Integer = f.Length
        If n < 4 OrElse Crc(f, n - 2) <> f(n - 2) + f(n - 1) * 256 Then Return Nothing
        If f(0) <> address Then Return Nothing
        Dim fn As Integer = f(1)
        Select Case fn
            Case 3
                If n <> 8 Then Return Nothing
                Dim start As Integer = Word(f, 2), count As Integer = Word(f, 4)
                If count < 1 OrElse count > 125 Then Return ExceptionReply(fn, 3)
                If start + count > 65536 Then Return ExceptionReply(fn, 2)
                Dim reply As New List(Of Byte) From {CByte(address), 3, CByte(2 * count)}
                For r As Integer = start To start + count - 1
                    reply.Add(CByte(registers(r) >> 8))
                    reply.Add(CByte(registers(r) And &HFF))
                Next
                Return WithCrc(reply)
            Case 6
                If n <> 8 Then Return Nothing
                WriteRegisters(Word(f, 2), New Integer() {Word(f, 4)})
                Return WithCrc(New List(Of Byte)(f.Take(6)))
            Case 16
                If n < 9 OrElse n <> 9 + f(6) Then Return Nothing
                Dim start As Integer = Word(f, 2), count As Integer = Word(f, 4)
                If count < 1 OrElse count > 123 OrElse f(6) <> 2 * count Then Return ExceptionReply(fn, 3)
                If start + count > 65536 Then Return ExceptionReply(fn, 2)
                Dim values(count - 1) As Integer
                For i As Integer = 0 To count - 1
                    values(i) = Word(f, 7 + 2 * i)
                Next
                WriteRegisters(start, values)
                Return WithCrc(New List(Of Byte)(f.Take(6)))
            Case Else
                Return ExceptionReply(fn, 1)
        End Select
    End Function

    ''' <summary>
    ''' Stores the values from register start on, in address order; then, if register 200 was
    ''' written, carries out its command on the per-output parameters.
    ''' </summary>
    Sub WriteRegisters(ByVal start As Integer, ByVal values() As Integer)
        For i As Integer = 0 To values.Length - 1
            registers(start + i) = values(i)
        Next
        If start > 200 OrElse start + values.Length <= 200 Then Return
        Dim command As Integer = registers(200)
        If command >= 15361 AndAlso command <= 15363 Then
            ' store: register 202 becomes parameter <register 201> of output n
            parameters((command - 15360, registers(201))) = registers(202)
        ElseIf command >= 7169 AndAlso command <= 7171 Then
            ' load: parameter <register 201> of output n goes into register 202
            Dim value As Integer = 0
            parameters.TryGetValue((command - 7168, registers(201)), value)
            registers(202) = value
        End If
    End Sub

    Function ExceptionReply(ByVal fn As Integer, ByVal code As Byte) As Byte()
        Return WithCrc(New List(Of Byte) From {CByte(address), CByte(fn Or &H80), code})
    End Function

    Function Word(ByVal f() As Byte, ByVal i As Integer) As Integer
        Return f(i) * 256 + f(i + 1)
    End Function

    Function WithCrc(ByVal frame As List(Of Byte)) As Byte()
        Dim c As Integer = Crc(frame.ToArray(), frame.Count)
        frame.Add(CByte(c And &HFF))
        frame.Add(CByte(c >> 8))
        Return frame.ToArray()
    End Function

    ''' <summary>Modbus CRC-16 (polynomial A001, start FFFF) of the first n bytes.</summary>
    Function Crc(ByVal data() As Byte, ByVal n As Integer) As Integer
        Dim c As Integer = &HFFFF
        For i As Integer = 0 To n - 1
            c = c Xor data(i)
            For b As Integer = 1 To 8
                If (c And 1) <> 0 Then c = (c >> 1) Xor &HA001 Else c >>= 1
            Next
        Next
        Return c
    End Function

    Function ToHex(ByVal bytes() As Byte) As String
        Return BitConverter.ToString(bytes).Replace("-", " ")
    End Function

End Module
