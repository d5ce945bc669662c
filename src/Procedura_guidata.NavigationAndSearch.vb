' Runs a step-by-step wizard form whose pages are chosen by the numeric state in stato. The Next
' and Back handlers map each state to another, and nuovaTab shows the page tabs(stato) as the only
' page of TabControl1. The same form finds a Modbus RTU device on the serial ports in three ways:
' a manual probe, a fixed-setting offline search, and an automatic scan that Timer3 moves forward
' one probe per tick. checkConnected and check_fw_rel share mCom and mRtu, and each closes any
' open port before it opens its own. Configurations are written to and read from INI-style files,
' with each combo box stored as its text and index.
Imports System.Runtime.InteropServices ' contiene dllimport
Partial Public Class Procedura_guidata
    Inherits System.Windows.Forms.Form

    Public Shared sezGenerale As String = "GENERAL" ' questa è una sezione gestita dall'utente
    Public Shared sezHelp As String = "HELP-"

    Public Shared keyWkDir As String = "WORKING DIR"
    Public Shared keyLang As String = "LANGUAGE" ' key che mantiene la sezione per il linguaggio
    Public Shared keyStart As String = "FIRSTSTART" ' key che mantiene la sezione per la prima accensione
    Public Shared keyUpdate As String = "UPDATE"
    Public Shared keyUpdateName As String = "UPDATE-NAME"
    ''' <summary>
    ''' Path of the default configuration file, kept in the executable's folder; loadCfgDefFromFile
    ''' reads it when a new configuration is started.
    ''' </summary>
    Public Shared default_ini As String = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "default.zc3ao")

    'metodi di utility  
    Public Function visualizzaConfermaMsg(s As String) As Boolean
        ' Mode 2 of the message form is used for confirmation, placed using this form's location
        ' and size. Only an OK result counts as confirmed, and the dialog is disposed before the
        ' result is returned.
        Dim form As New frmVisualizzaMessaggio(2, s, Me.Location, Me.Size)
        Dim confermato As Boolean
        If (form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            confermato = True
        Else
            confermato = False
        End If
        form.Dispose()
        Return confermato

    End Function
    Public Sub visualizzaMsg(s As String)
        ' Mode 1 shows a plain message and blocks until the user closes it.
        Dim form As New frmVisualizzaMessaggio(1, s, Me.Location, Me.Size)
        form.ShowDialog()
        form.Dispose()
    End Sub
    Public Sub visualizzaMsgErrore(s As String, ex As Exception)
        ' The caller's text is always shown first. When an exception is given, a second dialog
        ' shows ex.ToString(), which includes the message and the stack trace.
        Dim form As New frmVisualizzaMessaggio(1, s, Me.Location, Me.Size)
        form.ShowDialog()
        form.Dispose()
        If ex IsNot Nothing Then
            Dim form2 As New frmVisualizzaMessaggio(1, ex.ToString(), Me.Location, Me.Size)
            form2.ShowDialog()
            form2.Dispose()
        End If

    End Sub

    
    ''' <summary>
    ''' Moves every designed tab page into the tabs array so that tabs(i) holds the page that was at
    ''' position i. Afterwards the control holds exactly one page, which nuovaTab depends on.
    ''' </summary>
    Private Sub Procedura_guidata_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ReDim tabs(TabControl1.TabCount - 1)

        For index As Integer = 0 To TabControl1.TabCount - 1
            ' Each pass removes the current first page, so reading Item(0) every time walks
            ' through the pages in their original order.
            tabs(index) = TabControl1.TabPages.Item(0)
            TabControl1.TabPages.RemoveAt(0)
        Next
        stato = 0
        TabControl1.TabPages.Add(tabs(stato))
        TabControl1.TabPages.Item(0).Text = ""
        btnIndietro.Enabled = False
        btnAvanti.Enabled = True
        ButtonHome.Enabled = True
        ' Selects the first baud and parity entries. Later code parses a baud item as the number
        ' that comes before its first space.
        cmbModbusParity.SelectedIndex = 0
        cmbModbusBaud.SelectedIndex = 0
        txtStato.Text = My.Resources.StNonConnesso

        Dim v As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        ' Minor and Build are joined with no separator, so version 1.2.5 is shown as "VER 1.25".
        Label_versione.Text = String.Format("VER {0}.{1}{2}", v.Major, v.Minor, v.Build)

        ' The working folder falls back to empty when it is not set, and it is used as the
        ' starting folder of the load and save dialogs.
        wkdir = clsINI.INI_LEGGI(inifile, sezGenerale, keyWkDir, "")
    End Sub

    ''' <summary>
    ''' The chosen culture is saved only when the dialog returns OK. Passing b = True also warns the
    ''' user that a restart is needed.
    ''' </summary>
    Private Sub cambiaLingua(b As Boolean)

        Dim f As New frmSelezioneLinguaggio(cult)
        If f.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            clsINI.INI_SCRIVI(inifile, sezGenerale, keyLang, f.cult)
            If b Then
                visualizzaMsg(My.Resources.avvertimentoRestart)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Packs a string into 16-bit register values, two characters per word, with the second
    ''' character in the high byte. An odd length is padded with Chr(0). For example, "ABC" becomes
    ''' "ABC"+Chr(0), giving reply(pos) = 66*256+65 = 16961 and reply(pos+1) = 0*256+67 = 67. reply
    ''' must have room up to pos + length/2 - 1.
    ''' </summary>
    Private Sub buildWord(ByRef reply() As Integer, pos As Integer, s As String)

        If s.Length Mod 2 <> 0 Then s = s & Chr(0)
        For i As Integer = 0 To s.Length / 2 - 1
            reply(pos + i) = Asc(s(2 * i + 1)) * 256 + Asc(s(2 * i))
        Next

    End Sub

    ''' <summary>
    ''' Shifts by integer division by 2^nr_bit, so Right_Shift(40, 3) = 40 \ 8 = 5.
    ''' </summary>
    Private Function Right_Shift(valore As UInt32, nr_bit As Integer) As UInt32
        Return valore \ Math.Pow(2, nr_bit)
    End Function

    ''' <summary>
    ''' Shifts by multiplying by 2^nr_bit, so Left_Shift(5, 3) = 40.
    ''' </summary>
    Private Function Left_Shift(valore As UInt32, nr_bit As Integer) As UInt32
        Return valore * Math.Pow(2, nr_bit)
    End Function


    ''' <summary>
    ''' Releases the serial port if a probe or session left it open.
    ''' </summary>
    Private Sub Procedura_guidata_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If mCom.Serial_isOpen() Then
            mCom.Serial_Close()
        End If
    End Sub


    ''' <summary>
    ''' Moves forward through the states: 0→1, 3→4, 4→5, 5→12, 12→6, 13→12, 14→12. State 11 runs a
    ''' manual probe. Any other state keeps its value, and nuovaTab at the end shows the same page
    ''' again.
    ''' </summary>
    Private Sub btnAvanti_Click(sender As System.Object, e As System.EventArgs) Handles btnAvanti.Click
        If stato = 0 Then
            stato = 1
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
            txtStato.Text = My.Resources.StNonConnesso
        ElseIf stato = 3 Then
            'NuovaCfg senamente generale
            stato = 4
            setStato4()
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
        ElseIf stato = 4 Then
            'configurazion delle uscite, uscita1
            stato = 5
            setStato5()

            btnAvanti.Enabled = True
            btnIndietro.Enabled = True
        ElseIf stato = 5 Then
            stato = 12
            btnAvanti.Enabled = True
            btnIndietro.Enabled = True

        ElseIf stato = 12 Then

            stato = 6
            stato6()
            btnAvanti.Enabled = False
            btnIndietro.Enabled = True
        ElseIf stato = 13 Then
            stato = 12
            btnAvanti.Enabled = True
            btnIndietro.Enabled = True
        ElseIf stato = 14 Then
            stato = 12
            btnAvanti.Enabled = True
            btnIndietro.Enabled = True
        ElseIf stato = 11 Then
            'ricerca offline master
            setOffline(False)
            Try

                ' The manual probe always uses the first baud and parity entries and address 1,
                ' replacing whatever was selected before.
                cmbModbusBaud.SelectedIndex = 0
                cmbModbusParity.SelectedIndex = 0
                numModbusAddr.Value = 1
                Dim baud As String = cmbModbusBaud.Items.Item(cmbModbusBaud.SelectedIndex)
                ' Keeps only the text before the first space, so an item such as "9600 xyz" gives
                ' "9600". That string is then converted to the Integer baud parameter.
                baud = baud.Substring(0, baud.IndexOf(" "))
                ' Both checks must pass: the identification read and then the firmware read, each
                ' of which reopens the port.
                If checkConnected(cmbModbusCom.Items.Item(cmbModbusCom.SelectedIndex), baud, cmbModbusParity.SelectedIndex, numModbusAddr.Value) Then
                    If check_fw_rel(cmbModbusCom.Items.Item(cmbModbusCom.SelectedIndex), baud, cmbModbusParity.SelectedIndex, numModbusAddr.Value) Then
                        Timer2.Stop()
                        ' State 7 is the page reached after a successful connection. Every failure
                        ' path keeps the wizard in state 11 so the user can retry.
                        stato = 7
                        btnAvanti.Enabled = False
                        btnIndietro.Enabled = True
                        visualizzaMsg(My.Resources.ConnessoaZ + " : " + cmbModbusCom.SelectedItem + " Addr : " + String.Format("{0}", numModbusAddr.Value) + " Baud : " + baud + " Parity : " + cmbModbusParity.SelectedItem)
                        showStatoConnesso()
                    Else
                        visualizzaMsg(My.Resources.FwError)
                        txtStato.Text = My.Resources.StNonConnesso
                        stato = 11
                        btnAvanti.Enabled = True
                        btnIndietro.Enabled = True
                    End If
                Else
                    visualizzaMsg(My.Resources.NonConnessoaZ)
                    txtStato.Text = My.Resources.StNonConnesso
                    stato = 11
                    btnAvanti.Enabled = True
                    btnIndietro.Enabled = True
                End If


            Catch ex As Exception
                visualizzaMsg(My.Resources.NonConnessoaZ)
                txtStato.Text = My.Resources.StNonConnesso
            End Try
        End If

        ' Runs for every branch, so the page always matches stato after a click.
        nuovaTab()
    End Sub

    ''' <summary>
    ''' The protocol group can be edited only when cmbMBon is on an entry other than its first.
    ''' </summary>
    Private Sub stato12()
        If cmbMBon.SelectedIndex = 0 Then
            DratefenGroupBoxProtocol.Enabled = False
        Else
            DratefenGroupBoxProtocol.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Adds the raw fw number stored by the last successful check_fw_rel; for example, fw = 257
    ''' appends "257".
    ''' </summary>
    Private Sub showStatoConnesso()
        txtStato.Text = My.Resources.StConnesso
        txtStato.Text += String.Format("{0}", fw)
    End Sub


    Private Sub showStatoDisconnesso()
        txtStato.Text = My.Resources.StNonConnesso
    End Sub

    ''' <summary>
    ''' Expects exactly one page in the control. stato must be a valid index into tabs, because the
    ''' page at that index replaces the current one.
    ''' </summary>
    Private Sub nuovaTab()
        TabControl1.TabPages.RemoveAt(0)
        TabControl1.TabPages.Add(tabs(stato))
        TabControl1.TabPages.Item(0).Text = ""
    End Sub

    ''' <summary>
    ''' Sort followed by Reverse gives descending order, so {"COM1","COM3"} is tried as COM3 first.
    ''' Each port is probed at 2400 baud, no parity, address 1, and the first port that passes both
    ''' checks is selected.
    ''' </summary>
    Private Function ricercaOffline() As Boolean
        Dim com As String() = mCom.Get_Serial()

        Array.Sort(com)
        Array.Reverse(com)

        If com.Length > 0 Then
            cmbModbusCom.Items.Clear()
            cmbModbusCom.Items.AddRange(com)
            cmbModbusCom.SelectedIndex = 0
            For k As Integer = 0 To com.Length - 1
                If checkConnected(com(k), 2400, 0, 1) AndAlso check_fw_rel(com(k), 2400, 0, 1) Then
                    cmbModbusCom.SelectedIndex = k
                    showStatoConnesso()
                    Return True
                End If
            Next
        End If
        txtStato.Text = My.Resources.StNonConnesso
        Return False
    End Function

    ''' <summary>
    ''' Starts the automatic scan on the state 2 page with navigation turned off. The timer does the
    ''' probing, so the form keeps responding between attempts.
    ''' </summary>
    Private Sub btnRicercaAut_Click(sender As System.Object, e As System.EventArgs) Handles btnRicercaAut.Click

        stato = 2
        nuovaTab()

        setOffline(False)
        btnIndietro.Enabled = False
        btnAvanti.Enabled = False

        pBarRicercaAut.Value = 0

        ricautAddr = 1
        ricautBaud = 0
        ricautParity = 0

        ricautComs = mCom.Get_Serial()
        Array.Sort(ricautComs)
        Array.Reverse(ricautComs)

        If ricautComs.Length > 0 Then

            ricautIndCom = 0
            ra_index = 0
            ra_newAddr = False

            ' Each ra_values entry has the form "baudIndex,parity,first-last". Its address count
            ' is last-first+1. For example, "0,0,1-10" and "1,2,1-5" over 2 ports give (10+5)*2 =
            ' 30 attempts, which is the denominator of the progress bar.
            Dim c As Integer = 0
            For i As Integer = 0 To ra_values.Length - 1
                Dim s As String = ra_values(i)
                s = s.Substring(s.IndexOf(",") + 1)
                s = s.Substring(s.IndexOf(",") + 1)

                Dim sa As String = s.Substring(0, s.IndexOf("-"))
                Dim sb As String = s.Substring(s.IndexOf("-") + 1)
                c = c + CInt(sb) - CInt(sa) + 1
            Next

            ra_total = ricautComs.Length * c
            ra_tent = 1
            Timer3.Start()

        Else
            ' With no serial ports there is nothing to scan, so the wizard goes back to state 1.
            stato = 1
            txtStato.Text = My.Resources.StNonConnesso
            nuovaTab()
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
        End If
    End Sub


    Private Sub Timer2_Tick(sender As System.Object, e As System.EventArgs)


        ' All of the timer's work is done in Timer2_action.
        Timer2_action()

    End Sub


    ''' <summary>
    ''' Mutually exclusive probe that shares mCom, so any open port is closed first. Parity index 0
    ''' maps to None, 2 to Even, and any other value to Odd. It uses one retry with a 300 ms timeout
    ''' and reads holding register 0. On success the port stays open; on a rejected reply or an
    ''' exception it is closed.
    ''' </summary>
    Private Function checkConnected(com As String, baud As Integer, p As Integer, addr As Integer) As Boolean
        Try

            If mCom.Serial_isOpen Then
                mCom.Serial_Close()
            End If
            Dim par As IO.Ports.Parity
            If p = 0 Then
                par = IO.Ports.Parity.None
            ElseIf (p = 2) Then
                par = IO.Ports.Parity.Even
            Else
                par = IO.Ports.Parity.Odd
            End If
            mCom.Serial_Open(com, baud, par, 8, IO.Ports.StopBits.One, 100, IO.Ports.Handshake.None)

            mRtu.Modbus_setSerial(mCom)
            mRtu.nRetry = 1
            mRtu.Timeout = 300
            mRtu.Address = addr
            Dim reply1() As Integer = mRtu.Read_Holding_Registers(0, 1)
            If (reply1.Length = 1) Then
                ' Accepts a value of 30 or a high byte of 30; for example, 7685 passes because
                ' 7685 \ 256 = 30.
                If (((reply1(0) \ 256) = 30) Or (reply1(0) = 30)) Then
                    'accetta messaggio di connessione     
                    Return True
                End If
            End If
            mCom.Serial_Close()
            Return False

        Catch ex As Exception
            If mCom.Serial_isOpen Then
                mCom.Serial_Close()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reopens the port with the same settings and reads holding register 1 into fw, using 3
    ''' retries and 800 ms. It returns True whenever the read does not throw, even if the reply has
    ''' a different length, in which case fw keeps its earlier value. The port is closed in every
    ''' case.
    ''' </summary>
    Private Function check_fw_rel(com As String, baud As Integer, p As Integer, addr As Integer) As Boolean
        Try
            If mCom.Serial_isOpen Then
                mCom.Serial_Close()
            End If

            Dim par As IO.Ports.Parity
            If p = 0 Then
                par = IO.Ports.Parity.None
            ElseIf (p = 2) Then
                par = IO.Ports.Parity.Even
            Else
                par = IO.Ports.Parity.Odd
            End If

            mCom.Serial_Open(com, baud, par, 8, IO.Ports.StopBits.One, 100, IO.Ports.Handshake.None)

            mRtu.Modbus_setSerial(mCom)
            mRtu.nRetry = 3 'gestione dello scambio dati
            mRtu.Timeout = 800
            mRtu.Address = addr
            Dim reply1() As Integer = mRtu.Read_Holding_Registers(1, 1)
            If (reply1.Length = 1) Then
                fw = reply1(0)
            End If
            mCom.Serial_Close()
            Return True


        Catch ex As Exception
            If mCom.Serial_isOpen Then
                mCom.Serial_Close()
            End If
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Moves backward through the states: 1→0, 3→1, 4→3, 5→4, 6→12, 7→1, 8→1, 9→8, 10→7, 11→1,
    ''' 12→5, 13→5, 14→13, 17→9. Any other state keeps its value.
    ''' </summary>
    Private Sub btnIndietro_Click(sender As System.Object, e As System.EventArgs) Handles btnIndietro.Click
        If stato = 0 Then
            'NiSlaveNV
            stato = 0
            btnIndietro.Enabled = False
            btnAvanti.Enabled = True
        ElseIf stato = 1 Then
            'NiSlaveNV
            stato = 0
            btnIndietro.Enabled = False
            btnAvanti.Enabled = True
            txtStato.Text = My.Resources.StNonConnesso
        ElseIf stato = 3 Then
            'Gestcfg
            stato = 1
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
            txtStato.Text = My.Resources.StNonConnesso
        ElseIf stato = 4 Then
            'NiSlaveNV
            stato = 3
            setStato3()
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
        ElseIf stato = 5 Then
            stato = 4
            setStato4()
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
        ElseIf stato = 6 Then
            stato = 12
            stato12()
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
        ElseIf stato = 7 Then
            stato = 1
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
            txtStato.Text = My.Resources.StNonConnesso
        ElseIf stato = 8 Then
            'loadcfg,tab Di dialogo
            stato = 1
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
            txtStato.Text = My.Resources.StNonConnesso
        ElseIf stato = 9 Then
            'tabDati
            stato = 8
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
        ElseIf stato = 10 Then
            stato = 7
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
            ' Leaving state 10 stops all three timers so no background polling keeps running on
            ' the previous page.
            Timer2.Stop()
            Timer3.Stop()
            Timer4.Stop()
        ElseIf stato = 11 Then
            stato = 1
            btnIndietro.Enabled = True
            btnAvanti.Enabled = False
            Timer2.Stop()
        ElseIf stato = 12 Then
            stato = 5
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
        ElseIf stato = 13 Then
            stato = 5
            setStato5()
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
        ElseIf stato = 14 Then
            stato = 13
            btnIndietro.Enabled = True
            btnAvanti.Enabled = True
        ElseIf stato = 17 Then
            stato = 9
            btnAvanti.Enabled = False
            btnIndietro.Enabled = True
        End If

        nuovaTab()
    End Sub


    ''' <summary>
    ''' Goes straight to the connected-state page without probing, with the device actions limited
    ''' by setOffline.
    ''' </summary>
    Private Sub btnOffline_Click(sender As System.Object, e As System.EventArgs) Handles btnOffline.Click

        stato = 7
        nuovaTab()
        btnIndietro.Enabled = True
        btnAvanti.Enabled = False
        setOffline(True)

    End Sub

    ''' <summary>
    ''' Stores the mode in offline. btnSendStrum stays enabled in both modes, while the test, load
    ''' and send-configuration buttons need a device.
    ''' </summary>
    Private Sub setOffline(b As Boolean)
        offline = b
        If b Then
            btnTestCfg.Enabled = False
            btnLoadStrum.Enabled = False
            btnSendStrum.Enabled = True
            Btn_InviaCfg.Enabled = False
        Else
            Btn_InviaCfg.Enabled = True
            btnTestCfg.Enabled = True
            btnLoadStrum.Enabled = True
            btnSendStrum.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' Stops the timer first because a probe blocks on the serial port. The timer is started again
    ''' only when the scan goes on, which stops ticks from overlapping.
    ''' </summary>
    Private Sub Timer3_Tick(sender As System.Object, e As System.EventArgs) Handles Timer3.Tick
        Timer3.Stop()
        ' For example, attempt 15 of 30 sets the progress bar to 50.
        pBarRicercaAut.Value = CInt((ra_tent * 100) / ra_total)
        ra_tent += 1


        ' For example, "1,2,1-5" means baud combo item 1, parity 2 (Even), and addresses 1 to 5.
        Dim s As String = ra_values(ra_index) 'num,parita,addr
        Dim ssa As String = s.Substring(0, s.IndexOf(","))
        Dim bauds As Integer = Integer.Parse(ssa)

        s = s.Substring(s.IndexOf(",") + 1)
        ' The baud rate itself is the text before the first space of that combo item. bauds keeps
        ' the index so the combo can be set on success.
        ssa = cmbModbusBaud.Items(Integer.Parse(ssa))
        ssa = ssa.Substring(0, ssa.IndexOf(" "))


        Dim pars As String = s.Substring(0, s.IndexOf(","))

        s = s.Substring(s.IndexOf(",") + 1)


        Dim sa As String = s.Substring(0, s.IndexOf("-"))
        Dim sb As String = s.Substring(s.IndexOf("-") + 1)

        ' A False flag means this entry has just started, so its address range is loaded before
        ' the first probe.
        If ra_newAddr = False Then
            ra_addr = sa
            ra_addr_max = sb
            ra_newAddr = True
        End If

        ' pars and ra_addr are strings that are converted to the Integer parameters of the probe.
        If checkConnected(ricautComs(ricautIndCom), ssa, pars, ra_addr) Then
            If check_fw_rel(ricautComs(ricautIndCom), ssa, pars, ra_addr) Then
                ' A found device fills the connection controls with the settings that worked and
                ' moves to state 7.
                Timer2.Stop()
                cmbModbusCom.Items.Clear()
                cmbModbusCom.Items.AddRange(ricautComs)
                cmbModbusCom.SelectedIndex = ricautIndCom
                cmbModbusBaud.SelectedIndex = bauds
                cmbModbusParity.SelectedIndex = pars
                numModbusAddr.Value = ra_addr
                stato = 7
                btnIndietro.Enabled = True
                btnAvanti.Enabled = True
                nuovaTab()
                visualizzaMsg(My.Resources.ConnessoaZ + " : " + cmbModbusCom.SelectedItem + " Addr : " + String.Format("{0}", numModbusAddr.Value) + " Baud : " + ssa + " Parity : " + cmbModbusParity.SelectedItem)
                showStatoConnesso()

            Else
                visualizzaMsg(My.Resources.FwError)
                txtStato.Text = My.Resources.StNonConnesso
                stato = 1
                nuovaTab()
                btnIndietro.Enabled = True
                btnAvanti.Enabled = False
            End If
        Else
            ' Moves forward through addresses, then entries, then ports. After the last address of
            ' the last entry on the last port, it reports that nothing was found and returns to
            ' state 1 without restarting the timer.
            ra_addr = ra_addr + 1
            If (ra_addr > ra_addr_max) Then
                ra_index = ra_index + 1
                If (ra_index = ra_values.Length) Then
                    'reset lancia su prossima com
                    ricautIndCom = ricautIndCom + 1
                    If (ricautIndCom = ricautComs.Length) Then
                        visualizzaMsg(My.Resources.NonTrovatoZ)
                        txtStato.Text = My.Resources.StNonConnesso
                        stato = 1
                        nuovaTab()
                        btnIndietro.Enabled = True
                        btnAvanti.Enabled = False
                        Return
                    End If
                    ra_index = 0

                End If
                ' Clearing the flag makes the next tick load the address range of the new entry.
                ra_newAddr = False
            End If
            Timer3.Start()
        End If

    End Sub


    ''' <summary>
    ''' Starts a configuration from the default file, then opens state 3. If loading fails, the
    ''' wizard still goes on with the values the controls already hold.
    ''' </summary>
    Private Sub btnNuovaCfg_Click(sender As System.Object, e As System.EventArgs) Handles btnNuovaCfg.Click
        loadCfgDefFromFile()
        stato = 3
        setStato3()
        btnIndietro.Enabled = True
        btnAvanti.Enabled = True
        nuovaTab()
    End Sub

    Private Sub btnSaveCfgFile_Click(sender As System.Object, e As System.EventArgs) Handles btnSaveCfgFile.Click
        Try
            Dim f As New SaveFileDialog()
            f.Title = My.Resources.SelSaveFile
            f.InitialDirectory = wkdir
            f.Filter = "(*.zc3ao) | *.zc3ao"
            If (f.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                Dim filename As String = f.FileName
                ' The file is deleted and recreated empty so that no keys from an earlier file
                ' remain next to the new ones.
                If IO.File.Exists(filename) Then
                    IO.File.Delete(filename)
                End If
                IO.File.Create(filename).Close()

                ' Combo boxes are stored as "text,index" through encodeCmb, and numeric values are
                ' written directly.
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut1mode, encodeCmb(cmbOut1Tipo))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut1enable, encodeCmb(cmbOut1enable))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut1faultMode, encodeCmb(cmbOut1fault))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut1inizioScala, out1VinizioScala)
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut1fineScala, out1VfineScala)
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut1faultValue, out1Vfault)

                clsINI.INI_SCRIVI(filename, sezMain, KeyOut2mode, encodeCmb(cmbOut2tipo))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut2enable, encodeCmb(cmbOut2en))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut2faultMode, encodeCmb(cmbOut2fault))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut2inizioScala, out2VinizioScala)
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut2fineScala, out2VfineScala)
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut2faultValue, out2Vfault)

                clsINI.INI_SCRIVI(filename, sezMain, KeyOut3mode, encodeCmb(cmbOut3tipo))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut3enable, encodeCmb(cmbOut3en))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut3faultMode, encodeCmb(cmbOut3fault))
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut3inizioScala, out3VinizioScala)
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut3fineScala, out3VfineScala)
                clsINI.INI_SCRIVI(filename, sezMain, KeyOut3faultValue, out3Vfault)

                clsINI.INI_SCRIVI(filename, sezMain, keyModConfiguration, encodeCmb(cmbMBon))
                clsINI.INI_SCRIVI(filename, sezMain, keyModAddr, NumericUpDownModbusNewAddr.Value)
                clsINI.INI_SCRIVI(filename, sezMain, keyModBaud, encodeCmb(ComboBoxNewBaud))
            End If
        Catch ex As Exception
            visualizzaMsgErrore(My.Resources.ErrSaveFile, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Produces "text,index"; for example, item "ABC" at index 2 gives "ABC,2". If nothing is
    ''' selected, SelectedIndex is -1 and reading Items(-1) throws.
    ''' </summary>
    Private Function encodeCmb(ByRef c As ComboBox) As String
        Return CStr(c.Items(c.SelectedIndex)) & "," & String.Format("{0}", c.SelectedIndex)
    End Function

    ''' <summary>
    ''' Uses only the part after the first comma, so "ABC,2" selects index 2. Item text that
    ''' contains a comma would make the index part impossible to convert.
    ''' </summary>
    Private Sub decodeCmb(ByRef c As ComboBox, s As String)
        Dim st As String = s.Substring(s.IndexOf(",") + 1)
        c.SelectedIndex = CInt(st)
    End Sub

    ''' <summary>
    ''' After a successful load the wizard moves to state 9. Load errors are shown together with the
    ''' exception details.
    ''' </summary>
    Private Sub btnLoadFile_Click(sender As System.Object, e As System.EventArgs) Handles btnLoadFile.Click
        Try
            Dim f As New OpenFileDialog
            f.CheckFileExists = True
            f.Multiselect = False
            f.Title = My.Resources.SelLoadFile
            f.InitialDirectory = wkdir
            f.Filter = "(*.zc3ao) | *.zc3ao"
            If (f.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                Dim filename As String = f.FileName
                loadCfgFromFile(filename)
                stato = 9
                nuovaTab()
                btnIndietro.Enabled = True
                btnAvanti.Enabled = False
            End If
        Catch ex As Exception
            visualizzaMsgErrore(My.Resources.ErrLoadFile, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Errors are shown here and not passed on, so the caller always goes on to the next state.
    ''' </summary>
    Private Sub loadCfgDefFromFile()
        Try
            loadCfgFromFile(default_ini)
        Catch ex As Exception
            visualizzaMsgErrore(My.Resources.ErrLoadFileDef, ex)
            handlersEnabled = True
        End Try
    End Sub
End Class
