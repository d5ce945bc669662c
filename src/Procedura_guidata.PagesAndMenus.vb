' Handles the configuration wizard's page changes, menu commands and serial polling for a device
' with three outputs. Navigation handlers set the shared stato number, adjust the Back and Next
' buttons and call nuovaTab, and showHelp uses the same number to choose a help keyword. Timer2
' keeps the serial port list current. Each Timer4 tick opens the selected port, reads status,
' output type and scale registers over Modbus through mCom and mRtu, writes the three test values
' and closes the port again. The out1 to out3 fields keep editor values so setStato3 to setStato5
' can reapply them when an output switches between volt and milliamp ranges.
Imports System.Threading
Imports System.Xml

Partial Public Class Procedura_guidata
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Serial port wrapper that Timer4_Tick opens and hands to mRtu with Modbus_setSerial, so every
    ''' register call goes through this one port.
    ''' </summary>
    Dim mCom As New clsSeriale
    Dim mRtu As New clsModbus
    Friend WithEvents TabPage10 As New DratefenTabPage
    Dim tabs() As TabPage = {}

    ''' <summary>
    ''' Wizard state number: each navigation handler sets it before calling nuovaTab, and showHelp
    ''' uses it as the key for the help keyword.
    ''' </summary>
    Dim stato As Integer = 0
    Private sezMain As String = "CONFIGURATION"

    ''' <summary>
    ''' Text labels for output settings, six per output and identical apart from the OUT number,
    ''' followed by three for the CAN settings.
    ''' </summary>
    Dim KeyOut1mode As String = "OUT1 MODE"
    Dim KeyOut1enable As String = "OUT1 ENABLE"
    Dim KeyOut1inizioScala As String = "OUT1 BEGIN SCALE"
    Dim KeyOut1fineScala As String = "OUT1 FULL SCALE"
    Dim KeyOut1faultMode As String = "OUT1 FAULT MODE"
    Dim KeyOut1faultValue As String = "OUT1 FAULT VALUE"

    Dim KeyOut2mode As String = "OUT2 MODE"
    Dim KeyOut2enable As String = "OUT2 ENABLE"
    Dim KeyOut2inizioScala As String = "OUT2 BEGIN SCALE"
    Dim KeyOut2fineScala As String = "OUT2 FULL SCALE"
    Dim KeyOut2faultMode As String = "OUT2 FAULT MODE"
    Dim KeyOut2faultValue As String = "OUT2 FAULT VALUE"

    Dim KeyOut3mode As String = "OUT3 MODE"
    Dim KeyOut3enable As String = "OUT3 ENABLE"
    Dim KeyOut3inizioScala As String = "OUT3 BEGIN SCALE"
    Dim KeyOut3fineScala As String = "OUT3 FULL SCALE"
    Dim KeyOut3faultMode As String = "OUT3 FAULT MODE"
    Dim KeyOut3faultValue As String = "OUT3 FAULT VALUE"

    Dim keyModConfiguration As String = "CAN CONFIGURATION"
    Dim keyModAddr As String = "CAN ADDRESS"
    Dim keyModBaud As String = "CAN BAUD"

    Dim VALIs() As Integer = {}
    Dim dimVALIS As Integer = 0


    Dim wkdir As String = ""

    Dim LedFail1 As Integer = 0
    Dim LedFail2 As Integer = 0
    Dim LedFail3 As Integer = 0
    Dim LedFail4 As Integer = 0

    Dim ra_values() As String = {"0,0,1-2"}
    Dim ra_index As Integer = 0
    Dim ra_addr As Integer = 0
    Dim ra_addr_max As Integer = 0
    Dim ra_total As Integer = 0
    Dim ra_tent As Integer = 0
    Dim ra_newAddr As Boolean = True
    ''' <summary>
    ''' When True, the send handlers call ricercaOffline first and stop or change page if it fails;
    ''' btnRicercaMan_Click clears it through setOffline(False).
    ''' </summary>
    Dim offline As Boolean = False

    ''' <summary>
    ''' Each tick is a complete session: open the port, read status and scale registers, write the
    ''' test values, then close the port. The progress bar moves through 10, 25, 50, 75 and 100 as
    ''' the steps finish.
    ''' </summary>
    Private Sub Timer4_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer4.Tick
        Try
            Dim s As String
            ' The baud rate is the item text up to its first space, so an item "19200 ..." gives
            ' 19200. Text with no space makes Substring throw, and the Catch then closes the port.
            s = CStr(cmbModbusBaud.Items(cmbModbusBaud.SelectedIndex))
            s = s.Substring(0, s.IndexOf(" "))
            Dim p As IO.Ports.Parity
            ' Parity index 0 maps to None and 2 to Even; any other index, including 1, maps to
            ' Odd.
            If (cmbModbusParity.SelectedIndex = 0) Then
                p = IO.Ports.Parity.None
            ElseIf (cmbModbusParity.SelectedIndex = 2) Then
                p = IO.Ports.Parity.Even
            Else
                p = IO.Ports.Parity.Odd
            End If
            mCom.Serial_Open(CStr(cmbModbusCom.Items(cmbModbusCom.SelectedIndex)), CInt(s), p, 8, IO.Ports.StopBits.One, 300, IO.Ports.Handshake.None)
            mRtu.Modbus_setSerial(mCom)

            mRtu.nRetry = 3
            mRtu.Address = CInt(Me.numModbusAddr.Value)
            mRtu.Timeout = 3000

            ' On a failed connection check the polling timer stops, the user is told to change the
            ' parameters, and the wizard goes back to state 1 with both navigation buttons
            ' disabled.
            If Not checkConnected(CStr(cmbModbusCom.Items(cmbModbusCom.SelectedIndex)), CInt(s), p, CInt(Me.numModbusAddr.Value)) Then
                Timer4.Stop()
                visualizzaMsg(My.Resources.CambioParModbus)
                txtStato.Text = My.Resources.StNonConnesso
                stato = 1
                txtStato.Text = My.Resources.StNonConnesso
                btnAvanti.Enabled = False
                btnIndietro.Enabled = False
                nuovaTab()
            End If
            Dim VALI1() As Integer
            Me.pBarReading.Value = 10
            ' One status register; its high bits (32768 for output 1, 16384 for output 2, 8192 for
            ' output 3) disable the test controls for that output.
            VALI1 = mRtu.Read_Holding_Registers(2, 1)
            If ((VALI1(0) And 32768) <> 0) Then
                Me.numTestOut1.Enabled = False
                numTestOut1norm.Enabled = False
            Else
                Me.numTestOut1.Enabled = True
                numTestOut1norm.Enabled = True
            End If
            If ((VALI1(0) And 16384) <> 0) Then
                Me.numTestOut2.Enabled = False
                numTestOut2norm.Enabled = False
            Else
                Me.numTestOut2.Enabled = True
                numTestOut2norm.Enabled = True
            End If
            If ((VALI1(0) And 8192) <> 0) Then
                Me.numTestOut3.Enabled = False
                numTestOut3norm.Enabled = False
            Else
                Me.numTestOut3.Enabled = True
                numTestOut3norm.Enabled = True
            End If
            ' Bits 2048, 1024 and 512 drive the three saturation LEDs, and mask 192 lights
            ' pbErrInt when either bit 7 or bit 6 is set.
            If ((VALI1(0) And 2048) <> 0) Then
                pbErrSat1.BackgroundImage = My.Resources.led_acceso
            Else
                pbErrSat1.BackgroundImage = My.Resources.led_spento
            End If
            If ((VALI1(0) And 1024) <> 0) Then
                pbErrSat2.BackgroundImage = My.Resources.led_acceso
            Else
                pbErrSat2.BackgroundImage = My.Resources.led_spento
            End If
            If ((VALI1(0) And 512) <> 0) Then
                pbErrSat3.BackgroundImage = My.Resources.led_acceso
            Else
                pbErrSat3.BackgroundImage = My.Resources.led_spento
            End If
            If ((VALI1(0) And 192) <> 0) Then
                pbErrInt.BackgroundImage = My.Resources.led_acceso
            Else
                pbErrInt.BackgroundImage = My.Resources.led_spento
            End If
            Me.pBarReading.Value = 25
            ' Three registers, one per output: any nonzero value labels that output's test unit as
            ' mA, and zero labels it V.
            Dim retCorr() As Integer = mRtu.Read_Holding_Registers(310, 3)
            If retCorr(0) <> 0 Then
                lblTestOut1.Text = "mA"
            Else
                lblTestOut1.Text = "V"
            End If
            If retCorr(1) <> 0 Then
                lblTestOut2.Text = "mA"
            Else
                lblTestOut2.Text = "V"
            End If
            If retCorr(2) <> 0 Then
                lblTestOut3.Text = "mA"
            Else
                lblTestOut3.Text = "V"
            End If
            Me.pBarReading.Value = 50
            Dim out As Double
            ' Six registers, the three begin-scale values followed by the three full-scale values,
            ' each in thousandths, so 4000 is shown as "4.000" with the current culture's decimal
            ' separator.
            VALI1 = mRtu.Read_Holding_Registers(9, 6)
            out = VALI1(0) / 1000.0
            txtTestOut1inizioScala.Text = String.Format("{0:f3}", out)
            out = VALI1(1) / 1000.0
            txtTestOut2inizioScala.Text = String.Format("{0:f3}", out)
            out = VALI1(2) / 1000.0
            txtTestOut3inizioScala.Text = String.Format("{0:f3}", out)
            out = VALI1(3) / 1000.0
            txtTestOut1fondoScala.Text = String.Format("{0:f3}", out)
            out = VALI1(4) / 1000.0
            txtTestOut2fondoScala.Text = String.Format("{0:f3}", out)
            out = VALI1(5) / 1000.0
            txtTestOut3fondoScala.Text = String.Format("{0:f3}", out)

            Me.pBarReading.Value = 75
            ' The three normalised test values are converted to 16-bit unsigned form before the
            ' multi-register write, so -1 is sent as 65535.
            VALI1 = New Integer(2) {}
            VALI1(0) = Int32_To_UnsignedShort(CInt(numTestOut1norm.Value))
            VALI1(1) = Int32_To_UnsignedShort(CInt(numTestOut2norm.Value))
            VALI1(2) = Int32_To_UnsignedShort(CInt(numTestOut3norm.Value))
            mRtu.Write_Multiple_Register(302, 3, VALI1)
            updateOut123V()
            Me.pBarReading.Value = 100
            mCom.Serial_Close()
        Catch ex As Exception
            ' Any failure in the sequence ends the tick with the port closed, so the next tick can
            ' open it again.
            If mCom.Serial_isOpen Then
                mCom.Serial_Close()
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Every close path, including the Exit menu item, passes through this confirmation, and
    ''' answering no keeps the form open.
    ''' </summary>
    Private Sub Procedura_guidata_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        'chiedi se vukole uscire

        If Not visualizzaConfermaMsg(My.Resources.FinePrg) Then
            e.Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' Inizializza i componenti in modo da poter essere chiamati anche dalla classe EasySetup
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EasySetupInit()
        ' Leaves only the File menu in the strip and removes all other top-level items.
        MenuStrip1.Items.Clear()
        MenuStrip1.Items.AddRange(New ToolStripItem() {Me.FileToolStripMenuItem1})
    End Sub

    Public Sub New()

        ' The INI path is Documents\Dratefen\EAsy_ZC_3AO\EAsy_ZC_3AO.ini under the current user.
        inifile = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        inifile = IO.Path.Combine(inifile, "Dratefen")
        inifile = IO.Path.Combine(inifile, "EAsy_ZC_3AO")
        inifile = IO.Path.Combine(inifile, "EAsy_ZC_3AO.ini")
        Try
            ' The culture must be set before InitializeComponent so that resources loaded by the
            ' designer code use the chosen UI language. An unknown culture name makes
            ' CreateSpecificCulture throw, and the Catch then falls back to "en".
            cult = clsINI.INI_LEGGI(inifile, sezGenerale, keyLang, "en")

            System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(cult)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.CreateSpecificCulture(cult)
        Catch ex As Exception
            cult = "en"
            System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(cult)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.CreateSpecificCulture(cult)
        End Try
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.UserPaint Or _
        ControlStyles.AllPaintingInWmPaint Or _
        ControlStyles.EnableNotifyMessage Or _
        ControlStyles.OptimizedDoubleBuffer, True)
        UpdateStyles()
    End Sub

    ''' <summary>
    ''' Starts the folder picker at the stored work directory and writes the INI only when the
    ''' dialog returns OK, so cancelling keeps the previous directory.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        wkdir = clsINI.INI_LEGGI(inifile, sezGenerale, keyWkDir, "")


        Dim dir As New FolderBrowserDialog()
        dir.Description = My.Resources.WorkDir
        dir.SelectedPath = wkdir
        If dir.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            wkdir = dir.SelectedPath
            clsINI.INI_SCRIVI(inifile, sezGenerale, keyWkDir, wkdir)
        End If
    End Sub

    ''' <summary>
    ''' Stops the automatic search timer and returns the wizard to state 1 with both navigation
    ''' buttons disabled.
    ''' </summary>
    Private Sub btnStopRicAut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopRicAut.Click
        Timer3.Stop()

        stato = 1
        txtStato.Text = My.Resources.StNonConnesso
        nuovaTab()
        btnIndietro.Enabled = False
        btnAvanti.Enabled = False
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        showHelp()
    End Sub


    ''' <summary>
    ''' All three timers are stopped before the state changes, so no polling or port refresh keeps
    ''' running once the wizard is back at state 1.
    ''' </summary>
    Private Sub ButtonHome_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonHome.Click
        Timer4.Stop()
        Timer3.Stop()
        Timer2.Stop()
        stato = 1
        txtStato.Text = My.Resources.StNonConnesso
        btnAvanti.Enabled = True
        btnIndietro.Enabled = True
        nuovaTab()

    End Sub

    ''' <summary>
    ''' Reads the characters at positions 1, 2 and 3 as single digits and ignores the first, so
    ''' "x456" becomes 4.5.6.0. A string shorter than four characters or a non-digit makes it throw.
    ''' </summary>
    Private Function convertVersionDratefen(ByVal s As String) As Version
        Return New Version(CInt(s.Substring(1, 1)), CInt(s.Substring(2, 1)), CInt(s.Substring(3, 1)), 0)
    End Function

    ''' <summary>
    ''' Reads the update URL and root element name from the INI, then scans the XML for text under
    ''' "version" and "url" elements. It offers to open the url only when the running assembly's
    ''' version is lower.
    ''' </summary>
    Private Sub checkVersione()
        Dim vers As Version = Nothing
        Dim url As String = ""
        Dim reader As XmlTextReader = Nothing

        Try
            Dim updateUrl As String = clsINI.INI_LEGGI(inifile, sezGenerale, keyUpdate, "")
            reader = New XmlTextReader(updateUrl)
            ' With no resolver, the reader does not fetch external resources such as DTDs that the
            ' document references.
            reader.XmlResolver = Nothing
            reader.MoveToContent()
            Dim s As String = ""
            ' The body is read only when the root element matches the configured name; otherwise
            ' vers stays Nothing.
            If reader.NodeType = XmlNodeType.Element And reader.Name = clsINI.INI_LEGGI(inifile, sezGenerale, keyUpdateName, "") Then
                Do While (reader.Read())

                    If (reader.NodeType = XmlNodeType.Element) Then
                        s = reader.Name
                    Else
                        If (reader.NodeType = XmlNodeType.Text And reader.HasValue) Then

                            If s = "version" Then
                                vers = convertVersionDratefen(reader.Value)
                            ElseIf s = "url" Then
                                url = reader.Value
                            End If
                        End If

                    End If

                Loop
            End If
            reader.Close()
            ' Version.CompareTo(Nothing) returns a positive value, so a feed with no version
            ' element shows the up-to-date message and gives no update offer.
            If Reflection.Assembly.GetExecutingAssembly.GetName.Version.CompareTo(vers) < 0 Then
                If visualizzaConfermaMsg(My.Resources.nuovaVersione) Then
                    Process.Start(url)
                End If
            Else
                visualizzaMsg(My.Resources.versioneAggiornata)
            End If
        Catch ex As Exception
            visualizzaMsgErrore(My.Resources.Aggiornamento, ex)
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Sub


    ''' <summary>
    ''' cmbMBon index 0 hides the ten switch labels and pictures and shows the baud and address
    ''' labels; any other index does the reverse, so only one of the two sets is visible at a time.
    ''' </summary>
    Private Sub stato6()
        If cmbMBon.SelectedIndex = 0 Then
            labelSwitchAddr1.Visible = False
            labelSwitchAddr2.Visible = False
            labelSwitchAddr3.Visible = False
            labelSwitchAddr4.Visible = False
            labelSwitchAddr5.Visible = False
            labelSwitchAddr6.Visible = False
            labelSwitchAddr7.Visible = False
            labelSwitchAddr8.Visible = False
            labelSwitchAddr9.Visible = False
            labelSwitchAddr10.Visible = False

            picSwitchAddr1.Visible = False
            picSwitchAddr2.Visible = False
            picSwitchAddr3.Visible = False
            picSwitchAddr4.Visible = False
            picSwitchAddr5.Visible = False
            picSwitchAddr6.Visible = False
            picSwitchAddr7.Visible = False
            picSwitchAddr8.Visible = False
            picSwitchAddr9.Visible = False
            picSwitchAddr10.Visible = False
            LabelBaud.Visible = True
            LabelAddr.Visible = True

        Else
            labelSwitchAddr1.Visible = True
            labelSwitchAddr2.Visible = True
            labelSwitchAddr3.Visible = True
            labelSwitchAddr4.Visible = True
            labelSwitchAddr5.Visible = True
            labelSwitchAddr6.Visible = True
            labelSwitchAddr7.Visible = True
            labelSwitchAddr8.Visible = True
            labelSwitchAddr9.Visible = True
            labelSwitchAddr10.Visible = True
            picSwitchAddr1.Visible = True
            picSwitchAddr2.Visible = True
            picSwitchAddr3.Visible = True
            picSwitchAddr4.Visible = True
            picSwitchAddr5.Visible = True
            picSwitchAddr6.Visible = True
            picSwitchAddr7.Visible = True
            picSwitchAddr8.Visible = True
            picSwitchAddr9.Visible = True
            picSwitchAddr10.Visible = True
            LabelBaud.Visible = False
            LabelAddr.Visible = False

        End If
    End Sub

    Private Sub showHelp()

        Dim HelpFile As String = IO.Path.Combine(IO.Path.GetDirectoryName( _
          Application.ExecutablePath), My.Resources.HelpFile)

        Try
            ' The help keyword comes from the INI section named sezHelp plus the culture, keyed by
            ' the state number, so state 11 reads key "11". Any exception opens the help file
            ' without a keyword.
            Dim key As String = clsINI.INI_LEGGI(inifile, sezHelp + cult, String.Format("{0}", stato), "")
            Help.ShowHelp(Me, HelpFile, HelpNavigator.KeywordIndex, key)
        Catch ex As Exception
            Help.ShowHelp(Me, HelpFile)
        End Try

    End Sub

    ''' <summary>
    ''' Refills the port list in descending name order and tries to reselect the previous index. If
    ''' the list has shrunk below that index the assignment throws, and the empty Catch leaves the
    ''' list as rebuilt.
    ''' </summary>
    Private Sub Timer2_action()
        Try
            Dim i As Integer
            i = cmbModbusCom.SelectedIndex
            Dim s() As String = mCom.Get_Serial()
            System.Array.Sort(s)
            System.Array.Reverse(s)
            cmbModbusCom.Items.Clear()
            For j As Integer = 0 To s.Length - 1
                cmbModbusCom.Items.Add(s(j))
            Next
            If (s.Length > 0) Then
                cmbModbusCom.SelectedIndex = i
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub Timer2_Tick_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Timer2_action()
    End Sub

    Private Sub btnModCfg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnModCfg.Click
        stato = 8
        btnAvanti.Enabled = False
        btnIndietro.Enabled = True
        nuovaTab()

    End Sub

    Private Sub ButtonTornaMenuCfg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTornaMenuCfg.Click
        stato = 7
        btnAvanti.Enabled = False
        btnIndietro.Enabled = True
        nuovaTab()
    End Sub


    Private Sub LinguaToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinguaToolStripMenuItem1.Click
        cambiaLingua(True)


    End Sub

    Private Sub ControllaAggiornamentoToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControllaAggiornamentoToolStripMenuItem1.Click
        checkVersione()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Manual search: opens state 11 with parity index 0 and baud index 4. The port list is filled
    ''' at once instead of waiting for the first Timer2 tick.
    ''' </summary>
    Private Sub btnRicercaMan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRicercaMan.Click
        stato = 11
        nuovaTab()
        btnIndietro.Enabled = True
        btnAvanti.Enabled = True
        cmbModbusParity.SelectedIndex = 0
        cmbModbusBaud.SelectedIndex = 4
        Timer2_action()
        Timer2.Start()
        setOffline(False)
    End Sub

    ''' <summary>
    ''' In offline mode a successful ricercaOffline is needed before cloning. Setting cmbMBon to 1
    ''' fires its handler, which enables the protocol group when handlers are active.
    ''' </summary>
    Private Sub btn_sendClone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_sendClone.Click
        If offline Then
            If Not ricercaOffline() Then
                visualizzaMsg(My.Resources.impostaAddrModbus1)
                Return
            End If
        End If
        cmbMBon.SelectedIndex = 1
        ' The clone's target address is copied into the new-address field that sendModbus uses.
        Me.NumericUpDownModbusNewAddr.Value = Me.numAddrSendMult.Value
        pBarMult.Value = 0
        pBarMult.Visible = True
        Dim inviato As Boolean = sendModbus(pBarMult, True)
        pBarMult.Value = 0
        pBarMult.Visible = False
        ' A failed send returns to the connection page (state 2) with parity index 0, baud index 6
        ' and port polling restarted.
        If Not inviato Then
            stato = 2
            txtStato.Text = My.Resources.StNonConnesso
            nuovaTab()
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
            cmbModbusParity.SelectedIndex = 0
            cmbModbusBaud.SelectedIndex = 6
            Timer2_action()
            Timer2.Start()
        End If
    End Sub


    Private Sub btnSendMultipleStrum_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendMultipleStrum.Click
        stato = 17
        nuovaTab()
        btnIndietro.Enabled = True
        btnAvanti.Enabled = False

    End Sub

    ''' <summary>
    ''' Guard flag for the combo handlers: setStato3, setStato4 and setStato5 clear it while they
    ''' rewrite ranges and set it again when they finish.
    ''' </summary>
    Dim handlersEnabled As Boolean = True
    ''' <summary>
    ''' Changing cmbMBon while handlersEnabled is False (inside setStato3 to setStato5) leaves the
    ''' protocol group unchanged.
    ''' </summary>
    Private Sub cmbMBon_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMBon.SelectedIndexChanged
        If handlersEnabled Then
            ' Saves the current fault value before anything else changes, so a later setStato3
            ' restores this value.
            out1Vfault = CDbl(numOut1fault.Value)

            If cmbMBon.SelectedIndex = 0 Then
                Me.DratefenGroupBoxProtocol.Enabled = False
            Else
                DratefenGroupBoxProtocol.Enabled = True
            End If
        End If
    End Sub

    Private Sub Btn_InviaCfg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_InviaCfg.Click


        If offline Then

            ' If the offline search fails, the wizard goes to state 6 for manual port setup.
            ' Parity and baud get defaults only when nothing is selected yet, so an existing
            ' choice is kept.
            If Not ricercaOffline() Then
                stato = 6
                nuovaTab()
                btnIndietro.Enabled = True
                btnAvanti.Enabled = False
                If (cmbModbusParity.SelectedIndex = -1) Then
                    Me.cmbModbusParity.SelectedIndex = 0
                End If
                If (cmbModbusBaud.SelectedIndex = -1) Then
                    Me.cmbModbusBaud.SelectedIndex = 0
                End If
                Timer2_action()
                Timer2.Start()
                Return
            End If

        End If
        Me.pBar1.Value = 0
        pBar1.Visible = True
        sendModbus(pBar1, True)
        pBar1.Value = 0
        pBar1.Visible = False
    End Sub

    ''' <summary>
    ''' Maps a signed value to its 16-bit unsigned form by adding 65536 to negatives, so -500
    ''' becomes 65036. Non-negative values pass through unchanged.
    ''' </summary>
    Private Function Int32_To_UnsignedShort(ByVal val As Integer) As Integer
        Dim retVal As Integer
        If val < 0 Then
            retVal = 65536 + val
        Else
            retVal = val
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Reverse mapping for register values: 65535 becomes -1, and 100 stays 100.
    ''' </summary>
    Private Function UnsignedShort_To_Int32(ByVal val As Integer) As Integer
        Dim retVal As Integer
        If val > 32768 Then
            retVal = val - 65536
        Else
            retVal = val
        End If
        Return retVal
    End Function

    Private Sub cmbOut1Tipo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbOut1Tipo.SelectedIndexChanged
        If handlersEnabled Then
            ' The order matters: the current editor values are saved first, then setStato3 changes
            ' the ranges and puts the saved values back into the editors.
            out1Vfault = CDbl(numOut1fault.Value)
            changeOut1Tipo()
            setStato3()
        End If

    End Sub

    Private Sub ComboBoxTipo2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub

    Private Sub ComboBoxTipo3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub

    Private Sub ComboBoxTipo4_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub

    Private Sub cmbOut1fault_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbOut1fault.SelectedIndexChanged

    End Sub

    Private Sub ComboBoxComportamentoGuasto2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ComboBoxComportamentoGuasto3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ComboBoxComportamentoGuasto4_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    ''' <summary>
    ''' Sleeps on the calling thread, so when called from an event handler the form does not repaint
    ''' or respond for 500 ms.
    ''' </summary>
    Private Sub RitardoBloccante()
        Threading.Thread.Sleep(500)
    End Sub

    Private Sub TabPage35_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabPage35.Click

    End Sub


    Private Sub setStato3()
        ' handlersEnabled stays False while ranges and values are rewritten. Changing Minimum and
        ' Maximum can clamp and change a NumericUpDown value, and without this flag the guarded
        ' handlers would overwrite the saved out1 values with those intermediate numbers.
        handlersEnabled = False

        ' Index 0 selects volts with a range of -10.5 to 10.5. Any other index selects milliamps
        ' with a range of 0 to 21, and each editor then gets its saved value back through
        ' adattaValore.
        If cmbOut1Tipo.SelectedIndex = 0 Then
            lblOut1inizioScala.Text = "V"
            lblOut1fondoScala.Text = "V"
            lblOut1fault.Text = "V"


            numOut1inizioScala.Minimum = -10.5D
            numOut1inizioScala.Maximum = 10.5D
            adattaValore(numOut1inizioScala, out1VinizioScala)
            numOut1fondoScala.Minimum = -10.5D
            numOut1fondoScala.Maximum = 10.5D
            adattaValore(numOut1fondoScala, out1VfineScala)
            numOut1fault.Minimum = -10.5D
            numOut1fault.Maximum = 10.5D
            adattaValore(numOut1fault, out1Vfault)

        Else
            lblOut1inizioScala.Text = "mA"
            lblOut1fondoScala.Text = "mA"
            lblOut1fault.Text = "mA"

            numOut1inizioScala.Minimum = 0
            numOut1inizioScala.Maximum = 21
            adattaValore(numOut1inizioScala, out1VinizioScala)
            numOut1fondoScala.Minimum = 0
            numOut1fondoScala.Maximum = 21
            adattaValore(numOut1fondoScala, out1VfineScala)
            numOut1fault.Minimum = 0
            numOut1fault.Maximum = 21
            adattaValore(numOut1fault, out1Vfault)
        End If

        handlersEnabled = True

    End Sub

    ''' <summary>
    ''' Same pattern as setStato3 for output 2, using the out2 saved values and the same volt and
    ''' milliamp ranges.
    ''' </summary>
    Private Sub setStato4()
        handlersEnabled = False

        If Me.cmbOut2tipo.SelectedIndex = 0 Then
            lblOut2inizioScala.Text = "V"
            lblOut2fondoScala.Text = "V"
            lblOut2fault.Text = "V"


            Me.numOut2inizioScala.Minimum = -10.5D
            Me.numOut2inizioScala.Maximum = 10.5D
            adattaValore(Me.numOut2inizioScala, out2VinizioScala)
            Me.numOut2fondoScala.Minimum = -10.5D
            Me.numOut2fondoScala.Maximum = 10.5D
            adattaValore(Me.numOut2fondoScala, out2VfineScala)
            Me.numOut2fault.Minimum = -10.5D
            Me.numOut2fault.Maximum = 10.5D
            adattaValore(Me.numOut2fault, out2Vfault)
        Else
            lblOut2inizioScala.Text = "mA"
            lblOut2fondoScala.Text = "mA"
            lblOut2fault.Text = "mA"

            Me.numOut2inizioScala.Minimum = 0
            Me.numOut2inizioScala.Maximum = 21
            adattaValore(Me.numOut2inizioScala, out2VinizioScala)
            Me.numOut2fondoScala.Minimum = 0
            Me.numOut2fondoScala.Maximum = 21
            adattaValore(Me.numOut2fondoScala, out2VfineScala)
            Me.numOut2fault.Minimum = 0
            Me.numOut2fault.Maximum = 21
            adattaValore(Me.numOut2fault, out2Vfault)

        End If

        handlersEnabled = True
    End Sub

    ''' <summary>
    ''' Same pattern as setStato3 for output 3, using the out3 saved values.
    ''' </summary>
    Private Sub setStato5()
        handlersEnabled = False

        If Me.cmbOut3tipo.SelectedIndex = 0 Then
            lblOut3inizioScala.Text = "V"
            lblOut3fondoScala.Text = "V"
            lblOut3fault.Text = "V"


            Me.numOut3inizioScala.Minimum = -10.5D
            Me.numOut3inizioScala.Maximum = 10.5D
            adattaValore(Me.numOut3inizioScala, out3VinizioScala)
            Me.numOut3fondoScala.Minimum = -10.5D
            Me.numOut3fondoScala.Maximum = 10.5D
            adattaValore(Me.numOut3fondoScala, out3VfineScala)
            Me.numOut3fault.Minimum = -10.5D
            Me.numOut3fault.Maximum = 10.5D
            adattaValore(Me.numOut3fault, out3Vfault)
        Else
            Me.lblOut3inizioScala.Text = "mA"
            Me.lblOut3fondoScala.Text = "mA"
            Me.lblOut3fault.Text = "mA"

            Me.numOut3inizioScala.Minimum = 0
            Me.numOut3inizioScala.Maximum = 21
            adattaValore(Me.numOut3inizioScala, out3VinizioScala)
            Me.numOut3fondoScala.Minimum = 0
            Me.numOut3fondoScala.Maximum = 21
            adattaValore(Me.numOut3fondoScala, out3VfineScala)
            Me.numOut3fault.Minimum = 0
            Me.numOut3fault.Maximum = 21
            adattaValore(Me.numOut3fault, out3Vfault)

        End If

        handlersEnabled = True
    End Sub

    ''' <summary>
    ''' Last saved begin-scale, full-scale and fault values for each output, filled by the changeOut
    ''' methods and reapplied by setStato3 to setStato5 after a range change.
    ''' </summary>
    Private out1VinizioScala As Double = 0
    Private out1VfineScala As Double = 0
    Private out1Vfault As Double = 0
    Private out2VinizioScala As Double = 0
    Private out2VfineScala As Double = 0
    Private out2Vfault As Double = 0
    Private out3VinizioScala As Double = 0
    Private out3VfineScala As Double = 0
    Private out3Vfault As Double = 0
    ''' <summary>
    ''' Copies the three output 1 editor values into the out1 fields whatever type is selected. It
    ''' must run before setStato3, because the new range may clamp the editors.
    ''' </summary>
    Private Sub changeOut1Tipo()
        If Me.cmbOut1Tipo.SelectedIndex = 0 Then
            out1VinizioScala = CDbl(numOut1inizioScala.Value)
            out1VfineScala = CDbl(numOut1fondoScala.Value)
            out1Vfault = CDbl(numOut1fault.Value)

        Else
            out1VinizioScala = CDbl(numOut1inizioScala.Value)
            out1VfineScala = CDbl(numOut1fondoScala.Value)
            out1Vfault = CDbl(numOut1fault.Value)
        End If

    End Sub

    ''' <summary>
    ''' Saves the output 2 editor values into the out2 fields for setStato4 to reapply.
    ''' </summary>
    Private Sub changeOut2Tipo()
        If Me.cmbOut2tipo.SelectedIndex = 0 Then
            out2VinizioScala = CDbl(numOut2inizioScala.Value)
            out2VfineScala = CDbl(numOut2fondoScala.Value)
            out2Vfault = CDbl(numOut2fault.Value)
        Else
            out2VinizioScala = CDbl(numOut2inizioScala.Value)
            out2VfineScala = CDbl(numOut2fondoScala.Value)
            out2Vfault = CDbl(numOut2fault.Value)
        End If

    End Sub

    ''' <summary>
    ''' Saves the output 3 editor values into the out3 fields for setStato5 to reapply.
    ''' </summary>
    Private Sub changeOut3Tipo()
        If Me.cmbOut3tipo.SelectedIndex = 0 Then
            out3VinizioScala = CDbl(numOut3inizioScala.Value)
            out3VfineScala = CDbl(numOut3fondoScala.Value)
            out3Vfault = CDbl(numOut3fault.Value)
        Else
            out3VinizioScala = CDbl(numOut3inizioScala.Value)
            out3VfineScala = CDbl(numOut3fondoScala.Value)
            out3Vfault = CDbl(numOut3fault.Value)
        End If

    End Sub

End Class
