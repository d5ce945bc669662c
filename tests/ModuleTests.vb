''' <summary>
''' The jobs that talk to the stand-in module on the cable. Each test starts the module afresh
''' with the registers it needs.
''' </summary>
Public Class ModuleTests

    ''' <summary>
    ''' The status text after a good connection; 123 is the value the module program puts in
    ''' register 1, its firmware release.
    ''' </summary>
    Private Const Connected As String = "Connected - firmware release 123"

    ''' <summary>
    ''' Compares only the top-left pixel of the LED image with that of the lit image, so it holds
    ''' only while lit and unlit images differ at that pixel.
    ''' </summary>
    Private Shared Function Lit(ByVal led As PictureBox) As Boolean
        Return CType(led.BackgroundImage, Bitmap).GetPixel(0, 0) = Global.EasyZC3AO.My.Resources.Resources.led_acceso.GetPixel(0, 0)
    End Function

    <Fact>
    Public Sub ManualConnection_SaysConnectedWithTheFirmwareRelease()
        Wizard.StandIn("start")
        Using w As New Wizard()
            w.ConnectByHand()
            Assert.Same(w.Form.TabPage27, w.Page)
            Assert.Equal({"Connected to the module : /dev/ttyUSB0 Addr : 1 Baud : 2400 Parity : None"}, w.Messages)
            Assert.Equal(Connected, w.Form.txtStato.Text)
            Assert.True(w.Form.btnTestCfg.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ManualConnection_WithNoModuleAnswering_SaysNotConnected()
        ' At addr=2 the module's Answer returns Nothing for frames sent to address 1, so the
        ' wizard's request runs out of time and retries.
        Wizard.StandIn("start addr=2")
        Using w As New Wizard()
            w.ConnectByHand()
            Assert.Same(w.Form.TabPage1, w.Page)
            Assert.Equal({"Not connected: the module does not answer with these settings."}, w.Messages)
            Assert.Equal("Not connected", w.Form.txtStato.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AutomaticSearch_FindsTheModuleAndStops()
        Wizard.StandIn("start")
        Using w As New Wizard()
            w.Click(w.Form.btnAvanti)
            ' Starting the search and stopping it at once must leave the wizard on TabPage30; only
            ' the second start is left to run until it finds the module.
            w.Form.btnRicercaAut.PerformClick()
            w.Form.btnStopRicAut.PerformClick()
            Assert.Same(w.Form.TabPage30, w.Page)
            w.Click(w.Form.btnRicercaAut)
            ' The search ends later than the click, so the test waits for the page instead of
            ' asserting at once.
            w.WaitFor(Function() w.Page Is w.Form.TabPage27)
            Assert.Equal(Wizard.Port, w.Form.cmbModbusCom.SelectedItem)
            Assert.Equal(Connected, w.Form.txtStato.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SendThenRead_GivesBackTheSameConfiguration()
        Wizard.StandIn("start")
        Using w As New Wizard()
            w.ConnectByHand()
            w.Click(w.Form.btnNuovaCfg)
            w.EnterConfiguration()
            w.Click(w.Form.Btn_InviaCfg)
            Assert.Equal("The configuration was sent to the module.", w.Messages.Last())
        End Using
        ' Registers hold 16-bit words, so -5000 reads back as 65536 - 5000 = 60536.
        Assert.Equal({4000, 0, -5000 + 65536, 20000, 10000, 10000}, Wizard.ReadModule(9, 6))

        Using w As New Wizard()
            w.ConnectByHand()
            w.Click(w.Form.btnModCfg)
            w.Click(w.Form.btnLoadStrum)
            Assert.Equal("The configuration was read from the module.", w.Messages.Last())
            Assert.Same(w.Form.TabPage29, w.Page)
            w.CheckConfiguration()
        End Using
    End Sub

    <Fact>
    Public Sub ReadFromTheModule_WithParityOdd_OpensThePortWithOdd()
        Wizard.StandIn("start")
        Using w As New Wizard()
            w.ConnectByHand()
            w.Form.cmbModbusParity.SelectedIndex = 1
            w.Click(w.Form.btnModCfg)
            w.Click(w.Form.btnLoadStrum)
            Dim hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' Parity is visible only on the SerialPort itself, so reflection reaches the form's
            ' private mCom and then clsSeriale's Friend port field.
            Dim com As Object = GetType(Procedura_guidata).GetField("mCom", hidden).GetValue(w.Form)
            Dim port As IO.Ports.SerialPort = GetType(clsSeriale).GetField("port", hidden).GetValue(com)
            Assert.Equal(IO.Ports.Parity.Odd, port.Parity)
        End Using
    End Sub

    <Fact>
    Public Sub SendToSeveralModules_SendsTheLoadedFileWithTheAddressChosen()
        Wizard.StandIn("start")
        Using w As New Wizard()
            w.ConnectByHand()
            w.Click(w.Form.btnModCfg)
            w.FileName = Procedura_guidata.default_ini
            w.Click(w.Form.btnLoadFile)
            w.WaitFor(Function() w.Page Is w.Form.TabPage29)
            w.Click(w.Form.btnSendMultipleStrum)
            Assert.Same(w.Form.TabPage10, w.Page)
            w.Form.numAddrSendMult.Value = 5
            w.Click(w.Form.btn_sendClone)
            Assert.Equal("The configuration was sent to the module.", w.Messages.Last())
        End Using
        ' Register 17 ends as the address chosen above; 4 is the index of 38400 in the module
        ' program's baud table {2400, 4800, 9600, 19200, 38400, 57600, 115200}.
        Assert.Equal({5, 4}, Wizard.ReadModule(17, 2))
    End Sub

    <Fact>
    Public Sub SendModbus_WithoutMessages_SendsSilently()
        Wizard.StandIn("start")
        Using w As New Wizard()
            w.ConnectByHand()
            w.Click(w.Form.btnNuovaCfg)
            w.Messages.Clear()
            ' False keeps sendModbus from showing any message, and True is its report of a good
            ' send; a fresh configuration sends registers 9-14 as 0, 0, 0, 10000, 10000, 10000.
            Assert.True(w.Form.sendModbus(w.Form.pBar1, False))
            Assert.Empty(w.Messages)
        End Using
        Assert.Equal({0, 0, 0, 10000, 10000, 10000}, Wizard.ReadModule(9, 6))
    End Sub

    <Fact>
    Public Sub Send_WithBeginEqualToFullScale_ReportsTheError()
        Wizard.StandIn("start")
        Using w As New Wizard()
            w.ConnectByHand()
            w.Click(w.Form.btnNuovaCfg)
            ' Full scale set to 0 equals the begin scale; four clicks on Avanti reach the send
            ' page, and the failure has to name OverflowException in the second message.
            w.Form.numOut1fondoScala.Value = 0
            For i As Integer = 1 To 4
                w.Click(w.Form.btnAvanti)
            Next
            w.Messages.Clear()
            w.Click(w.Form.Btn_InviaCfg)
            Assert.Equal(2, w.Messages.Count)
            Assert.Equal("The configuration could not be sent to the module.", w.Messages(0))
            Assert.Contains("OverflowException", w.Messages(1))
        End Using
    End Sub

    <Fact>
    Public Sub TestPage_ShowsTheModuleStateAndSendsTheTestValues()
        ' 9=4000 and 12=20000 come back as 4.000 and 20.000 on the test page, so those registers
        ' hold thousandths of the unit.
        Wizard.StandIn("start 2=2048 310=1 9=4000 12=20000")
        Using w As New Wizard()
            w.ConnectByHand()
            w.Click(w.Form.btnTestCfg)
            Assert.Same(w.Form.TabPage33, w.Page)
            w.Form.numTestOut1norm.Value = 5000
            ' 5000 lands halfway on a 4-20 mA output if the normalised range is 0-10000: 4 + 0.5 ×
            ' 16 = 12.
            w.WaitFor(Function() w.Form.numTestOut1.Value = 12D)
            Assert.True(Lit(w.Form.pbErrSat1))
            Assert.False(Lit(w.Form.pbErrSat2))
            Assert.False(Lit(w.Form.pbErrSat3))
            Assert.False(Lit(w.Form.pbErrInt))
            Assert.Equal({"mA", "V", "V"}, {w.Form.lblTestOut1.Text, w.Form.lblTestOut2.Text, w.Form.lblTestOut3.Text})
            ' Formatting with f3 makes the expected text use the current culture's decimal
            ' separator, as the form's text does.
            Assert.Equal(String.Format("{0:f3}", 4.0), w.Form.txtTestOut1inizioScala.Text)
            Assert.Equal(String.Format("{0:f3}", 20.0), w.Form.txtTestOut1fondoScala.Text)
            w.Click(w.Form.btnIndietro)
        End Using
        ' After leaving the page, registers 302-304 hold the test values: 5000 for output 1, and 0
        ' for the two left untouched.
        Assert.Equal({5000, 0, 0}, Wizard.ReadModule(302, 3))
    End Sub

    <Fact>
    Public Sub TestPage_WhenTheModuleNoLongerAnswers_GoesBackToStart()
        Wizard.StandIn("start")
        Using w As New Wizard()
            w.ConnectByHand()
            w.Click(w.Form.btnTestCfg)
            ' Restarting the module at address 2 while the test page polls it makes the module go
            ' silent, and the wizard has to notice and return to TabPage30.
            Wizard.StandIn("start addr=2")
            w.WaitFor(Function() w.Page Is w.Form.TabPage30)
            Assert.Equal("The module no longer answers with these settings: its Modbus address, baud rate or parity may have changed. Connect to it again.", w.Messages.Last())
            Assert.Equal("Not connected", w.Form.txtStato.Text)
        End Using
    End Sub

End Class
