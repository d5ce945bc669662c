' Exchanges an output-module configuration over Modbus RTU for the wizard form: from an INI file,
' from the device, or back to the device. sendModbus and receiveModbus first open the serial port
' from the connection combos and set address, retries and timeout. They then run a fixed chain of
' register writes and reads, advancing a progress bar, and stop at the first empty reply. The
' out1/out2/out3 scale and fault fields are the shared state between file loading, reading and
' sending, while modes, enables and types live in combo indices. In both directions the scale
' fields are handled before the fault values, because fault values are converted against each
' output's scale span.
Option Explicit On
Imports Modbus
Imports System.IO.Ports

Partial Public Class Procedura_guidata
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Scale and fault values go into fields, not controls, and reach the device only through
    ''' sendModbus. handlersEnabled stays False while the controls are filled and turns True only at
    ''' the end, so an exception partway through leaves it False.
    ''' </summary>
    Private Sub loadCfgFromFile(ByRef f As String)
        handlersEnabled = False

        ' Each key is read with an empty default, so a missing key hands decodeCmb or the target
        ' an empty string instead of being skipped.
        decodeCmb(cmbMBon, clsINI.INI_LEGGI(f, sezMain, keyModConfiguration, ""))
        ' The string is converted implicitly to the control's Decimal Value, so an empty or
        ' non-numeric entry throws here.
        NumericUpDownModbusNewAddr.Value = clsINI.INI_LEGGI(f, sezMain, keyModAddr, "")
        decodeCmb(ComboBoxNewBaud, clsINI.INI_LEGGI(f, sezMain, keyModBaud, ""))
        decodeCmb(cmbOut1Tipo, clsINI.INI_LEGGI(f, sezMain, KeyOut1mode, ""))
        decodeCmb(cmbOut1enable, clsINI.INI_LEGGI(f, sezMain, KeyOut1enable, ""))
        decodeCmb(cmbOut1fault, clsINI.INI_LEGGI(f, sezMain, KeyOut1faultMode, ""))
        ' Scale and fault values are kept as read; they become numbers only when sendModbus
        ' multiplies or subtracts them.
        out1VinizioScala = clsINI.INI_LEGGI(f, sezMain, KeyOut1inizioScala, "")
        out1VfineScala = clsINI.INI_LEGGI(f, sezMain, KeyOut1fineScala, "")
        out1Vfault = clsINI.INI_LEGGI(f, sezMain, KeyOut1faultValue, "")


        decodeCmb(cmbOut2tipo, clsINI.INI_LEGGI(f, sezMain, KeyOut2mode, ""))
        decodeCmb(cmbOut2en, clsINI.INI_LEGGI(f, sezMain, KeyOut2enable, ""))
        decodeCmb(cmbOut2fault, clsINI.INI_LEGGI(f, sezMain, KeyOut2faultMode, ""))
        out2VinizioScala = clsINI.INI_LEGGI(f, sezMain, KeyOut2inizioScala, "")
        out2VfineScala = clsINI.INI_LEGGI(f, sezMain, KeyOut2fineScala, "")
        out2Vfault = clsINI.INI_LEGGI(f, sezMain, KeyOut2faultValue, "")


        decodeCmb(cmbOut3tipo, clsINI.INI_LEGGI(f, sezMain, KeyOut3mode, ""))
        decodeCmb(cmbOut3en, clsINI.INI_LEGGI(f, sezMain, KeyOut3enable, ""))
        decodeCmb(cmbOut3fault, clsINI.INI_LEGGI(f, sezMain, KeyOut3faultMode, ""))
        out3VinizioScala = clsINI.INI_LEGGI(f, sezMain, KeyOut3inizioScala, "")
        out3VfineScala = clsINI.INI_LEGGI(f, sezMain, KeyOut3fineScala, "")
        out3Vfault = clsINI.INI_LEGGI(f, sezMain, KeyOut3faultValue, "")
        handlersEnabled = True
    End Sub


    Private Sub btnTestCfg_Click(sender As System.Object, e As System.EventArgs) Handles btnTestCfg.Click
        ' stato is set before nuovaTab runs, the same order every handler in this file uses.
        stato = 10
        nuovaTab()
        btnAvanti.Enabled = False
        btnIndietro.Enabled = True
        Timer4.Start()
    End Sub

#Region "gestione modbus"

    ''' <summary>
    ''' Splits a value into a high word and a low word, high word first: 70000 gives reply(ind) = 1
    ''' and reply(ind+1) = 4464, since 1 * 65536 + 4464 = 70000.
    ''' </summary>
    Private Sub setUnsignedLong(ByRef reply() As Integer, ByVal ind As Integer, ByVal v As ULong)
        reply(ind) = v \ 65536
        reply(ind + 1) = v Mod 65536
    End Sub

    ''' <summary>
    ''' Returns True only if every checked write gets a non-empty reply. When sh is False, no
    ''' success or error message is shown, but the port is still closed on failure.
    ''' </summary>
    Public Function sendModbus(ByRef pBar1 As ProgressBar, Optional ByVal sh As Boolean = True) As Boolean

        Try


            Dim T As Integer
            Dim P As System.IO.Ports.Parity
            If mCom.Serial_isOpen Then mCom.Serial_Close()
            Dim s As String
            ' The baud rate is the item text up to its first space, so "9600 bps" yields 9600. An
            ' item with no space makes IndexOf return -1, Substring throws, and the Catch reports
            ' a failed send.
            s = cmbModbusBaud.Items(cmbModbusBaud.SelectedIndex)
            s = s.Substring(0, s.IndexOf(" "))
            T = s
            ' Index 0 maps to None and index 2 to Even. Every other index, including 1, maps to
            ' Odd.
            If cmbModbusParity.SelectedIndex = 0 Then
                P = IO.Ports.Parity.None
            ElseIf cmbModbusParity.SelectedIndex = 2 Then
                P = IO.Ports.Parity.Even
            Else
                P = IO.Ports.Parity.Odd
            End If
            mCom.Serial_Open(cmbModbusCom.Items(cmbModbusCom.SelectedIndex), T, P, 8, IO.Ports.StopBits.One, 300, IO.Ports.Handshake.None)
            mRtu.Modbus_setSerial(mCom)
            ' Every request below gets three retries and a 3000 timeout through mRtu.
            mRtu.nRetry = 3
            mRtu.Address = numModbusAddr.Value
            mRtu.Timeout = 3000

            Dim writedata(-1)  As Integer

            ReDim writedata(2)


            ' The new address and baud index go to registers &H11–&H12 (17–18), the same pair
            ' receiveModbus reads from register 17.
            writedata(0) = NumericUpDownModbusNewAddr.Value
            writedata(1) = ComboBoxNewBaud.SelectedIndex

            ' An empty reply marks a failed request. The port is closed, the error is shown if sh
            ' is set, and the remaining steps are skipped, so the device may hold only part of the
            ' configuration.
            If mRtu.Write_Multiple_Register(&H11, 2, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            pBar1.Value = 4
            RitardoBloccante()

            ReDim writedata(5)

            ' Scale values are sent in thousandths: 4.5 becomes 4500 before
            ' Int32_To_UnsignedShort. receiveModbus divides by 1000 to undo this.
            writedata(0) = Int32_To_UnsignedShort(out1VinizioScala * 1000)
            writedata(1) = Int32_To_UnsignedShort(out2VinizioScala * 1000)
            writedata(2) = Int32_To_UnsignedShort(out3VinizioScala * 1000)
            writedata(3) = Int32_To_UnsignedShort(out1VfineScala * 1000)
            writedata(4) = Int32_To_UnsignedShort(out2VfineScala * 1000)
            writedata(5) = Int32_To_UnsignedShort(out3VfineScala * 1000)

            ' Registers 9–11 hold the three start values and 12–14 the three end values, the same
            ' layout receiveModbus reads.
            If mRtu.Write_Multiple_Register(9, 6, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            ' Each output's fault value follows the same pattern: 47792 to register 200, the
            ' payload to 202, 25668 to 201, then a per-output value to 200, then 0 to 200 and
            ' 47792 again. The values are only sent, not interpreted here.
            If mRtu.Write_Single_Register(200, 47792).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = 8
            RitardoBloccante()

            If mRtu.Write_Single_Register(201, 25668).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            RitardoBloccante()

            '''''invio tutti i fault di 1
            ReDim writedata(3)

            Dim valMax As Double
            Dim valMin As Double

            valMax = out1VfineScala
            valMin = out1VinizioScala

            ' The fault value is sent as a fraction of the scale span in units of 1/10000. With
            ' start 4, end 20 and fault 12, (12 − 4) * 10000 / 16 = 5000. The Double-to-Integer
            ' assignment rounds, with ties to even. If start equals end, the quotient is not
            ' finite, the assignment throws, and the Catch fails the send.
            writedata(0) = ((out1Vfault - valMin) * 10000) / (valMax - valMin)
            ' The clamp keeps the value inside the signed 16-bit range before it is converted to a
            ' register word.
            If writedata(0) > 32767 Then writedata(0) = 32767
            If writedata(0) < -32768 Then writedata(0) = -32768
            writedata(0) = Int32_To_UnsignedShort(writedata(0))

            writedata(1) = 0
            writedata(2) = 0
            writedata(3) = 0

            If mRtu.Write_Single_Register(202, writedata(0)).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            pBar1.Value = &H10
            RitardoBloccante()

            ' The value written to register 200 here steps by one per output: 15361, 15362 and
            ' 15363 for outputs 1, 2 and 3.
            If mRtu.Write_Single_Register(200, 15361).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H18
            RitardoBloccante()
            ' The result of this write is not checked, so a failure here does not stop the
            ' sequence.
            mRtu.Write_Single_Register(200, 0)
            RitardoBloccante()

            If mRtu.Write_Single_Register(200, 47792).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            RitardoBloccante()
            ReDim writedata(3)

            valMax = out2VfineScala
            valMin = out2VinizioScala

            ' Same scaling and clamping as output 1, but against output 2's start and end values.
            writedata(0) = ((out2Vfault - valMin) * 10000) / (valMax - valMin)
            If writedata(0) > 32767 Then writedata(0) = 32767
            If writedata(0) < -32768 Then writedata(0) = -32768
            writedata(0) = Int32_To_UnsignedShort(writedata(0))

            writedata(1) = 0
            writedata(2) = 0
            writedata(3) = 0
            If mRtu.Write_Multiple_Register(202, 4, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H1C
            RitardoBloccante()
            If mRtu.Write_Single_Register(201, 25668).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H20
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 15362).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H24
            RitardoBloccante()
            mRtu.Write_Single_Register(200, 0)
            RitardoBloccante()

            If mRtu.Write_Single_Register(200, 47792).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            RitardoBloccante()

            ReDim writedata(3)

            valMax = out3VfineScala
            valMin = out3VinizioScala

            ' Same scaling and clamping, against output 3's span.
            writedata(0) = ((out3Vfault - valMin) * 10000) / (valMax - valMin)
            If writedata(0) > 32767 Then writedata(0) = 32767
            If writedata(0) < -32768 Then writedata(0) = -32768
            writedata(0) = Int32_To_UnsignedShort(writedata(0))

            writedata(1) = 0
            writedata(2) = 0
            writedata(3) = 0
            If mRtu.Write_Multiple_Register(202, 4, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H28
            RitardoBloccante()

            If mRtu.Write_Single_Register(201, 25668).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H2C
            RitardoBloccante()

            If mRtu.Write_Single_Register(200, 15363).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H30
            RitardoBloccante()
            mRtu.Write_Single_Register(200, 0)
            RitardoBloccante()

            If mRtu.Write_Single_Register(200, 47792).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            RitardoBloccante()

            ReDim writedata(2)
            ' The enable selections are sent as raw combo indices to registers 307–309, which
            ' receiveModbus reads back into the same combos.
            writedata(0) = cmbOut1enable.SelectedIndex
            writedata(1) = cmbOut2en.SelectedIndex
            writedata(2) = cmbOut3en.SelectedIndex

            If mRtu.Write_Multiple_Register(307, 3, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            pBar1.Value = &H38
            RitardoBloccante()

            '''''''' tipo uscita
            ReDim writedata(2)
            ' The output-type indices go to registers 310–312.
            writedata(0) = cmbOut1Tipo.SelectedIndex
            writedata(1) = cmbOut2tipo.SelectedIndex
            writedata(2) = cmbOut3tipo.SelectedIndex


            If mRtu.Write_Multiple_Register(310, 3, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            pBar1.Value = &H3C
            RitardoBloccante()

            '''''''' out1


            ReDim writedata(3)
            ' Fault modes reuse the same 200/201/202 pattern as fault values. Register 201 gets
            ' 25667 here instead of the 25668 used for fault values.
            writedata(0) = cmbOut1fault.SelectedIndex
            writedata(1) = 0
            writedata(2) = 0
            writedata(3) = 0
            If mRtu.Write_Multiple_Register(202, 4, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H40
            RitardoBloccante()

            If mRtu.Write_Single_Register(201, 25667).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H44
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 15361).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H48
            RitardoBloccante()
            mRtu.Write_Single_Register(200, 0)
            RitardoBloccante()

            If mRtu.Write_Single_Register(200, 47792).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            RitardoBloccante()

            ''''''''''''''''' out2

            ReDim writedata(3)
            writedata(0) = cmbOut2fault.SelectedIndex
            writedata(1) = 0
            writedata(2) = 0
            writedata(3) = 0
            If mRtu.Write_Multiple_Register(202, 4, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H4C
            RitardoBloccante()

            If mRtu.Write_Single_Register(201, 25667).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H50
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 15362).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H54
            RitardoBloccante()
            mRtu.Write_Single_Register(200, 0)
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 47792).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            RitardoBloccante()


            ''''''''''''''''''''' out3

            ReDim writedata(3)
            writedata(0) = cmbOut3fault.SelectedIndex
            writedata(1) = 0
            writedata(2) = 0
            writedata(3) = 0
            If mRtu.Write_Multiple_Register(202, 4, writedata).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H58
            RitardoBloccante()
            If mRtu.Write_Single_Register(201, 25667).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 15363).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If
            pBar1.Value = &H5E
            RitardoBloccante()
            mRtu.Write_Single_Register(200, 0)
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 47792).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            RitardoBloccante()
            ' Register 305 gets 0 without a check, then 47792 with a check.
            mRtu.Write_Single_Register(305, 0)
            RitardoBloccante()
            If mRtu.Write_Single_Register(305, 47792).Length = 0 Then
                sendModbusError(Nothing, sh)
                Return False
            End If

            pBar1.Value = 100
            RitardoBloccante()

            ' The port is closed here only on success; every failure path closes it through
            ' sendModbusError.
            mCom.Serial_Close()

            If sh Then visualizzaMsg(My.Resources.SendOk)

            Return True

        Catch ex As Exception

            ' Exceptions land here, such as a bad baud text, an out-of-range SelectedIndex, or a
            ' non-finite fault ratio.
            sendModbusError(ex, sh)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds a Single from two registers with the high word first, laid out little-endian for
    ''' BitConverter. Registers 16256 (&amp;H3F80) and 0 give 1.0. An empty reply returns 0, but a
    ''' non-empty reply that is too short throws.
    ''' </summary>
    Private Function getFloat(ByRef reply() As Integer, ByVal ind As Integer) As Single
        Dim v() As Byte
        ReDim v(3)

        If reply.Length <> 0 Then
            v(1) = reply(ind + 1) \ 256
            v(0) = reply(ind + 1) Mod 256
            v(3) = reply(ind + 0) \ 256
            v(2) = reply(ind + 0) Mod 256
            Return BitConverter.ToSingle(v, 0)
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Inverse of getFloat: 1.0 produces reply(ind) = 16256 and reply(ind+1) = 0.
    ''' </summary>
    Private Sub setFloat(ByRef reply() As Integer, ByVal ind As Integer, ByVal s As Single)
        Dim v() As Byte
        v = BitConverter.GetBytes(s)
        reply(ind + 1) = v(1) * 256 + v(0)
        reply(ind + 0) = v(3) * 256 + v(2)
    End Sub

    ''' <summary>
    ''' Closes the port whether or not a message is shown. ex is Nothing for failures caused by an
    ''' empty reply, so only exceptions carry details.
    ''' </summary>
    Private Sub sendModbusError(ByRef ex As Exception, ByVal sh As Boolean)
        If mCom.Serial_isOpen Then mCom.Serial_Close()
        If sh Then visualizzaMsgErrore(My.Resources.SendErr, ex)
    End Sub

    ''' <summary>
    ''' Both load buttons stay disabled for the whole blocking read, so a second read cannot start
    ''' midway.
    ''' </summary>
    Private Sub btnLoadStrum_Click(sender As System.Object, e As System.EventArgs) Handles btnLoadStrum.Click
        btnLoadFile.Enabled = False
        btnLoadStrum.Enabled = False
        pBar2.Value = 0
        pBar2.Visible = True


        ' After a successful read the wizard goes to state 9; after a failure it goes to state 1
        ' and shows the not-connected status.
        If (receiveModbus()) = True Then
            stato = 9
            nuovaTab()
            cmbMBon.SelectedItem = Nothing
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
        Else
            stato = 1
            txtStato.Text = My.Resources.StNonConnesso
            nuovaTab()
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
        End If
        ' This runs on both paths, because receiveModbus catches its own exceptions.
        btnLoadFile.Enabled = True
        btnLoadStrum.Enabled = True
        pBar2.Value = 0
        pBar2.Visible = False

    End Sub


    ''' <summary>
    ''' Multiplying by 65536L makes the sum Long arithmetic, so a high word above 32767 does not
    ''' overflow Integer: 1 and 4464 give 70000.
    ''' </summary>
    Private Function getUnsignedLong(ByRef reply() As Integer, ByVal ind As Integer) As ULong
        Return reply(ind) * 65536L + reply(ind + 1)
    End Function


    ''' <summary>
    ''' Fills the form from the device, mirroring sendModbus. Scale values are read before fault
    ''' values, because the fault conversion uses them. Unlike sendModbus, it always shows its
    ''' result messages.
    ''' </summary>
    Private Function receiveModbus() As Boolean
        Try

            Dim T As Integer
            Dim P As System.IO.Ports.Parity
            If mCom.Serial_isOpen Then mCom.Serial_Close()
            Dim s As String
            s = cmbModbusBaud.Items(cmbModbusBaud.SelectedIndex)
            s = s.Substring(0, s.IndexOf(" "))
            T = s
            If cmbModbusParity.SelectedIndex = 0 Then
                P = IO.Ports.Parity.None
            ElseIf cmbModbusParity.SelectedIndex = 2 Then
                P = IO.Ports.Parity.Even
            Else
                P = IO.Ports.Parity.Odd
            End If
            mCom.Serial_Open(cmbModbusCom.Items(cmbModbusCom.SelectedIndex), T, P, 8, IO.Ports.StopBits.One, 300, IO.Ports.Handshake.None)
            mRtu.Modbus_setSerial(mCom)
            mRtu.nRetry = 3
            mRtu.Address = numModbusAddr.Value
            mRtu.Timeout = 3000

            Dim reply(-1) As Integer
            pBar2.Value = 4

            ' Registers 17–18 hold the device address and the baud index that sendModbus writes at
            ' &H11.
            reply = mRtu.Read_Holding_Registers(17, 2)

            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If

            ' The values are applied directly, so an index beyond the combo's items throws and
            ' ends in rcvModbusError.
            NumericUpDownModbusNewAddr.Value = reply(0)
            ComboBoxNewBaud.SelectedIndex = reply(1)

            pBar2.Value = 8


            reply = mRtu.Read_Holding_Registers(9, 6)

            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If

            ' Inverse of the sending scale: a register holding 4500 gives 4.5.
            out1VinizioScala = UnsignedShort_To_Int32(reply(0)) / 1000
            out2VinizioScala = UnsignedShort_To_Int32(reply(1)) / 1000
            out3VinizioScala = UnsignedShort_To_Int32(reply(2)) / 1000
            out1VfineScala = UnsignedShort_To_Int32(reply(3)) / 1000
            out2VfineScala = UnsignedShort_To_Int32(reply(4)) / 1000
            out3VfineScala = UnsignedShort_To_Int32(reply(5)) / 1000


            pBar2.Value = &H10

            If mRtu.Write_Single_Register(201, 25668).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H14
            RitardoBloccante()
            ' Each fault value is fetched by writing 25668 to register 201 and a per-output value
            ' to register 200 (7169, 7170 or 7171), then reading register 202.
            If mRtu.Write_Single_Register(200, 7169).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H18
            RitardoBloccante()


            reply = mRtu.Read_Holding_Registers(202, 4)
            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            Dim vI As Integer
            vI = UnsignedShort_To_Int32(reply(0))
            ' Inverse of the sending ratio: with start 4, end 20 and a register of 5000, 4 + 5000
            ' * 16 / 10000 = 12.
            out1Vfault = out1VinizioScala + ((vI * (out1VfineScala - out1VinizioScala)) / 10000)


            pBar1.Value = &H1C
            If mRtu.Write_Single_Register(201, 25668).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H20
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 7170).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H24
            RitardoBloccante()


            reply = mRtu.Read_Holding_Registers(202, 4)
            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            vI = UnsignedShort_To_Int32(reply(0))
            out2Vfault = out2VinizioScala + ((vI * (out2VfineScala - out2VinizioScala)) / 10000)

            pBar1.Value = &H28
            If mRtu.Write_Single_Register(201, 25668).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H2C
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 7171).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H30
            RitardoBloccante()

            reply = mRtu.Read_Holding_Registers(202, 1)
            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            vI = UnsignedShort_To_Int32(reply(0))
            out3Vfault = out3VinizioScala + ((vI * (out3VfineScala - out3VinizioScala)) / 10000)

            pBar2.Value = &H34

            reply = mRtu.Read_Holding_Registers(307, 3)
            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If

            cmbOut1enable.SelectedIndex = reply(0)
            cmbOut2en.SelectedIndex = reply(1)
            cmbOut3en.SelectedIndex = reply(2)
            pBar2.Value = &H38


            reply = mRtu.Read_Holding_Registers(310, 3)
            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If

            ' setOutputRanges receives the raw type codes before the type combos are set from
            ' them.
            setOutputRanges(reply)

            cmbOut1Tipo.SelectedIndex = reply(0)
            cmbOut2tipo.SelectedIndex = reply(1)
            cmbOut3tipo.SelectedIndex = reply(2)

            pBar1.Value = &H3C
            If mRtu.Write_Single_Register(201, 25667).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H40
            RitardoBloccante()
            ' Fault modes use the same request sequence, but with 25667 in register 201.
            If mRtu.Write_Single_Register(200, 7169).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H44
            RitardoBloccante()

            reply = mRtu.Read_Holding_Registers(202, 4)

            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If


            ' The fault mode is the first word read back, used as a combo index.
            cmbOut1fault.SelectedIndex = reply(0)


            pBar1.Value = &H48
            If mRtu.Write_Single_Register(201, 25667).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H4C
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 7170).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H50
            RitardoBloccante()


            reply = mRtu.Read_Holding_Registers(202, 4)

            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If


            cmbOut2fault.SelectedIndex = reply(0)


            pBar1.Value = &H54
            If mRtu.Write_Single_Register(201, 25667).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H58
            RitardoBloccante()
            If mRtu.Write_Single_Register(200, 7171).Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If
            pBar1.Value = &H5C
            RitardoBloccante()


            reply = mRtu.Read_Holding_Registers(202, 4)

            If reply.Length = 0 Then
                rcvModbusError(Nothing)
                Return False
            End If


            cmbOut3fault.SelectedIndex = reply(0)

            pBar2.Value = &H64

            mCom.Serial_Close()

            ' The success message is shown even when the caller is a button handler that shows its
            ' own state.
            visualizzaMsg(My.Resources.ReadOk)

            Return True

        Catch ex As Exception

            rcvModbusError(ex)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Unlike sendModbusError, this always shows the message.
    ''' </summary>
    Private Sub rcvModbusError(ByVal ex As Exception)
        If mCom.Serial_isOpen Then mCom.Serial_Close()
        visualizzaMsgErrore(My.Resources.ReadErr, ex)
    End Sub

    Private Sub btnSendStrum_Click(sender As System.Object, e As System.EventArgs) Handles btnSendStrum.Click
        If offline Then
            ' When offline, the device must first be found by ricercaOffline. If that fails, the
            ' wizard returns to state 1 with parity and baud reset to their first entries, and no
            ' send is attempted.
            If Not ricercaOffline() Then
                stato = 1
                txtStato.Text = My.Resources.StNonConnesso
                nuovaTab()
                btnIndietro.Enabled = False
                btnAvanti.Enabled = True

                cmbModbusParity.SelectedIndex = 0
                cmbModbusBaud.SelectedIndex = 0
                ' Timer2_action runs once directly before Timer2 starts, so the first search does
                ' not wait for a tick.
                Timer2_action()
                Timer2.Start()
                Return
            End If
        End If

        btnChangeCfg.Enabled = False
        btnSendStrum.Enabled = False
        pBar3.Value = 0
        pBar3.Visible = True
        ' The result is ignored. sendModbus reports errors itself, since sh defaults to True, and
        ' the controls are restored and nuovaTab runs either way.
        sendModbus(pBar3)
        btnChangeCfg.Enabled = True
        btnSendStrum.Enabled = True
        pBar3.Value = 0
        pBar3.Visible = False
        nuovaTab()


    End Sub

    Private Sub btnChangeCfg_Click(sender As System.Object, e As System.EventArgs) Handles btnChangeCfg.Click
        stato = 3
        ' setStato3 runs after stato is set and before nuovaTab.
        setStato3()
        nuovaTab()
        btnIndietro.Enabled = True
        btnAvanti.Enabled = True
    End Sub


    ''' <summary>
    ''' Reads a 16-bit register word as signed: 65535 gives −1, 32768 gives −32768, and 32767 is
    ''' returned unchanged.
    ''' </summary>
    Private Function getint(ByVal val As Integer) As Integer
        If (val And 32768) <> 0 Then
            Return val - 65536
        Else
            Return val
        End If
    End Function

#End Region

End Class
