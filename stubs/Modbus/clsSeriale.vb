' Stand-in for the maker's serial library, which is not to be had: a small working replacement on
' System.IO.Ports.SerialPort with only the members the wizard calls.
Imports System.IO.Ports

Public Class clsSeriale

    Friend port As New SerialPort()

    ''' <summary>
    ''' The names of the machine's serial ports.
    ''' </summary>
    Public Function Get_Serial() As String()
        Return SerialPort.GetPortNames()
    End Function

    ''' <summary>
    ''' Opens the port with these settings; timeout, in ms, bounds each read and write.
    ''' </summary>
    Public Sub Serial_Open(ByVal com As String, ByVal baud As Integer, ByVal parity As Parity, ByVal dataBits As Integer, ByVal stopBits As StopBits, ByVal timeout As Integer, ByVal handshake As Handshake)
        If port.IsOpen Then port.Close()
        port.PortName = com
        port.BaudRate = baud
        port.Parity = parity
        port.DataBits = dataBits
        port.StopBits = stopBits
        port.Handshake = handshake
        port.ReadTimeout = timeout
        port.WriteTimeout = timeout
        port.Open()
    End Sub

    Public Function Serial_isOpen() As Boolean
        Return port.IsOpen
    End Function

    Public Sub Serial_Close()
        port.Close()
    End Sub

End Class
