' Stand-in for the maker's Modbus library, which is not to be had: a small working Modbus RTU
' master over a clsSeriale port, with only the members the wizard calls.
Imports System.IO.Ports

Public Class clsModbus

    ''' <summary>The slave's address.</summary>
    Public Address As Integer = 1
    ''' <summary>How many times a request is tried before it gives up.</summary>
    Public nRetry As Integer = 1
    ''' <summary>How long, in ms, to wait for an answer.</summary>
    Public Timeout As Integer = 1000

    Private serial As clsSeriale

    Public Sub Modbus_setSerial(ByVal s As clsSeriale)
        serial = s
    End Sub

    ''' <summary>
    ''' Function 3: the registers read, or an empty array when no good answer came.
    ''' </summary>
    Public Function Read_Holding_Registers(ByVal start As Integer, ByVal count As Integer) As Integer()
        Dim answer() As Byte = request(New Byte() {3, hi(start), lo(start), hi(count), lo(count)})
        If answer.Length = 0 OrElse answer(2) <> 2 * count Then Return New Integer() {}
        Dim reply(count - 1) As Integer
        For i As Integer = 0 To count - 1
            reply(i) = answer(3 + 2 * i) * 256 + answer(4 + 2 * i)
        Next
        Return reply
    End Function

    ''' <summary>
    ''' Function 6: the register and value echoed by the slave, or an empty array.
    ''' </summary>
    Public Function Write_Single_Register(ByVal register As Integer, ByVal value As Integer) As Integer()
        Dim answer() As Byte = request(New Byte() {6, hi(register), lo(register), hi(value), lo(value)})
        If answer.Length = 0 Then Return New Integer() {}
        Return New Integer() {answer(2) * 256 + answer(3), answer(4) * 256 + answer(5)}
    End Function

    ''' <summary>
    ''' Function 16: the start and count echoed by the slave, or an empty array.
    ''' </summary>
    Public Function Write_Multiple_Register(ByVal start As Integer, ByVal count As Integer, ByVal values() As Integer) As Integer()
        Dim pdu(5 + 2 * count) As Byte
        pdu(0) = 16
        pdu(1) = hi(start)
        pdu(2) = lo(start)
        pdu(3) = hi(count)
        pdu(4) = lo(count)
        pdu(5) = CByte(2 * count)
        For i As Integer = 0 To count - 1
            pdu(6 + 2 * i) = hi(values(i))
            pdu(7 + 2 * i) = lo(values(i))
        Next
        Dim answer() As Byte = request(pdu)
        If answer.Length = 0 Then Return New Integer() {}
        Return New Integer() {answer(2) * 256 + answer(3), answer(4) * 256 + answer(5)}
    End Function

    Private Shared Function hi(ByVal v As Integer) As Byte
        Return CByte((v >> 8) And &HFF)
    End Function

    Private Shared Function lo(ByVal v As Integer) As Byte
        Return CByte(v And &HFF)
    End Function

    ''' <summary>
    ''' Sends the frame (address, pdu, CRC) up to nRetry times and gives the answer's address,
    ''' function and data, or an empty array when every try went unanswered, late, with a bad CRC,
    ''' from another address or with an exception code.
    ''' </summary>
    Private Function request(ByVal pdu() As Byte) As Byte()
        Dim frame(pdu.Length + 2) As Byte
        frame(0) = CByte(Address)
        Array.Copy(pdu, 0, frame, 1, pdu.Length)
        Dim c As Integer = crc(frame, frame.Length - 2)
        frame(frame.Length - 2) = lo(c)
        frame(frame.Length - 1) = hi(c)

        For attempt As Integer = 1 To Math.Max(1, nRetry)
            serial.port.DiscardInBuffer()
            serial.port.Write(frame, 0, frame.Length)
            Dim answer() As Byte = receive(pdu(0))
            If answer.Length > 0 Then Return answer
        Next
        Return New Byte() {}
    End Function

    Private Function receive(ByVal fn As Byte) As Byte()
        Dim buf(255) As Byte
        Dim n As Integer = 0
        Dim expected As Integer = 256
        Dim deadline As DateTime = DateTime.Now.AddMilliseconds(Timeout)
        Do While n < expected
            Dim left As Integer = CInt((deadline - DateTime.Now).TotalMilliseconds)
            If left <= 0 Then Return New Byte() {}
            serial.port.ReadTimeout = left
            Try
                n += serial.port.Read(buf, n, expected - n)
            Catch ex As TimeoutException
                Return New Byte() {}
            End Try
            If n >= 2 AndAlso (buf(1) And &H80) <> 0 Then
                expected = 5
            ElseIf n >= 3 AndAlso fn = 3 Then
                expected = 5 + buf(2)
            ElseIf fn <> 3 Then
                expected = 8
            End If
        Loop
        If buf(0) <> Address OrElse buf(1) <> fn OrElse crc(buf, expected - 2) <> buf(expected - 2) + buf(expected - 1) * 256 Then
            Return New Byte() {}
        End If
        Dim answer(expected - 3) As Byte
        Array.Copy(buf, answer, expected - 2)
        Return answer
    End Function

    ''' <summary>
    ''' Modbus CRC-16 (polynomial A001, start FFFF) of the first n bytes.
    ''' </summary>
    Private Shared Function crc(ByVal data() As Byte, ByVal n As Integer) As Integer
        Dim c As Integer = &HFFFF
        For i As Integer = 0 To n - 1
            c = c Xor data(i)
            For b As Integer = 1 To 8
                If (c And 1) <> 0 Then
                    c = (c >> 1) Xor &HA001
                Else
                    c >>= 1
                End If
            Next
        Next
        Return c
    End Function

End Class
