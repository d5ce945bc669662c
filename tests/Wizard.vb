Imports System.Threading

''' <summary>
''' Opens the program's form as a user would and answers its dialogs: each message box is recorded
''' in Messages and closed with Answer, a file dialog is given FileName, the language dialog picks
''' Language.
''' </summary>
Friend Class Wizard
    Implements IDisposable

    Public ReadOnly Form As New Procedura_guidata()
    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Public FileName As String
    Public Language As Integer
    Private WithEvents answerer As New System.Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        Form.Show()
        answerer.Start()
        Application.DoEvents()
    End Sub

    Private Sub answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles answerer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If TypeOf f Is frmVisualizzaMessaggio Then
                Messages.Add(f.Controls(0).Text)
                f.DialogResult = If(f.CancelButton Is Nothing, DialogResult.OK, Answer)
            ElseIf TypeOf f Is frmSelezioneLinguaggio Then
                CType(f.Controls(0), ComboBox).SelectedIndex = Language
                CType(f.AcceptButton, Button).PerformClick()
            ElseIf f.GetType().Name = "DialogForm" Then
                fileNameBox(f).Text = FileName
                CType(f.AcceptButton, Button).PerformClick()
            End If
        Next
    End Sub

    ''' <summary>The file dialog's only editable combo box is its file name.</summary>
    Private Function fileNameBox(ByVal c As Control) As ComboBox
        For Each child As Control In c.Controls
            If TypeOf child Is ComboBox AndAlso CType(child, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then Return child
            Dim found As ComboBox = fileNameBox(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>Clicks a button or menu item as the user does, then lets the form run.</summary>
    Public Sub Click(ByVal b As Object)
        b.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Lets the form run until cond holds, or fails after seconds.</summary>
    Public Sub WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until cond()
            If DateTime.Now > deadline Then Throw New TimeoutException("the form did not get there in time")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>The page shown now.</summary>
    Public ReadOnly Property Page As TabPage
        Get
            Return Form.TabControl1.TabPages(0)
        End Get
    End Property

    ''' <summary>Next, then Work offline: the menu page without a module.</summary>
    Public Sub GoOffline()
        Click(Form.btnAvanti)
        Click(Form.btnOffline)
    End Sub

    ''' <summary>
    ''' From output 1's page: a configuration unlike the default on every page, then Next up to the
    ''' summary page.
    ''' </summary>
    Public Sub EnterConfiguration()
        Form.cmbOut1Tipo.SelectedIndex = 1
        Form.numOut1fondoScala.Value = 20
        Form.numOut1inizioScala.Value = 4
        Form.numOut1fault.Value = 12
        Form.cmbOut1fault.SelectedIndex = 1
        Click(Form.btnAvanti)
        Form.cmbOut2en.SelectedIndex = 0
        Form.numOut2fault.Value = 5
        Click(Form.btnAvanti)
        Form.numOut3inizioScala.Value = -5
        Click(Form.btnAvanti)
        Form.cmbMBon.SelectedIndex = 1
        Form.NumericUpDownModbusNewAddr.Value = 7
        Form.ComboBoxNewBaud.SelectedIndex = 2
        Click(Form.btnAvanti)
    End Sub

    ''' <summary>
    ''' From the loaded configuration's page: Change, then the values of EnterConfiguration on the
    ''' pages of the outputs and on the Modbus page.
    ''' </summary>
    Public Sub CheckConfiguration()
        Click(Form.btnChangeCfg)
        Assert.Same(Form.TabPage2, Page)
        Assert.Equal(1, Form.cmbOut1Tipo.SelectedIndex)
        Assert.Equal("mA", Form.lblOut1fault.Text)
        Assert.Equal(4D, Form.numOut1inizioScala.Value)
        Assert.Equal(20D, Form.numOut1fondoScala.Value)
        Assert.Equal(12D, Form.numOut1fault.Value)
        Assert.Equal(1, Form.cmbOut1fault.SelectedIndex)
        Click(Form.btnAvanti)
        Assert.Equal(0, Form.cmbOut2en.SelectedIndex)
        Assert.Equal(5D, Form.numOut2fault.Value)
        Click(Form.btnAvanti)
        Assert.Equal(-5D, Form.numOut3inizioScala.Value)
        Click(Form.btnAvanti)
        Assert.Equal(7D, Form.NumericUpDownModbusNewAddr.Value)
        Assert.Equal(2, Form.ComboBoxNewBaud.SelectedIndex)
    End Sub

    Public Const Port As String = "/dev/ttyUSB0"

    ''' <summary>Next, Manual connection, the stand-in module's port, Next: the menu page, connected.</summary>
    Public Sub ConnectByHand()
        Click(Form.btnAvanti)
        Click(Form.btnRicercaMan)
        Form.cmbModbusCom.SelectedItem = Port
        Click(Form.btnAvanti)
    End Sub

    ''' <summary>Runs stubs/zc3ao.sh with args: "start [module args]" or "stop".</summary>
    Public Shared Sub StandIn(ByVal args As String)
        Dim dir As String = IO.Path.GetDirectoryName(GetType(Wizard).Assembly.Location)
        Do Until IO.File.Exists(IO.Path.Combine(dir, "stubs", "zc3ao.sh"))
            dir = IO.Path.GetDirectoryName(dir)
        Loop
        Using p As Process = Process.Start(New ProcessStartInfo("bash", "stubs/zc3ao.sh " & args) With {.WorkingDirectory = dir, .UseShellExecute = False})
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("stubs/zc3ao.sh " & args & " failed")
        End Using
    End Sub

    ''' <summary>Reads the stand-in module's registers over the cable, while the form has the port closed.</summary>
    Public Shared Function ReadModule(ByVal start As Integer, ByVal count As Integer) As Integer()
        Dim com As New clsSeriale()
        com.Serial_Open(Port, 38400, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One, 300, IO.Ports.Handshake.None)
        Try
            Dim rtu As New clsModbus()
            rtu.Modbus_setSerial(com)
            rtu.Address = 1
            rtu.nRetry = 3
            rtu.Timeout = 800
            Return rtu.Read_Holding_Registers(start, count)
        Finally
            com.Serial_Close()
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Answer = DialogResult.OK
        If Not Form.IsDisposed Then Form.Close()
        answerer.Dispose()
        Form.Dispose()
    End Sub

End Class
