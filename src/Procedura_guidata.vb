Imports System.Threading
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Procedura_guidata
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Private String field; as a class-level reference it starts as Nothing, so any code that
    ''' reads it before assigning it has to allow for that.
    ''' </summary>
    Private cult As String
    ''' <summary>
    ''' Dim at class level declares a Private field; as an Integer it starts at 0 until some code
    ''' sets it.
    ''' </summary>
    Dim mode As Integer
    ''' <summary>
    ''' Starts as False when the form is created and keeps its value between event handlers for the
    ''' life of this form instance.
    ''' </summary>
    Dim flag_test_configurazione As Boolean

    ''' <summary>
    ''' Public, so code outside the form can set this path on the instance; it stays Nothing until
    ''' something assigns it.
    ''' </summary>
    Public inifile As String

    ''' <summary>
    ''' Dynamic String array field that is Nothing until it is assigned or ReDim'd, so reading its
    ''' Length or an element before that raises NullReferenceException.
    ''' </summary>
    Dim ricautComs() As String
    ''' <summary>
    ''' This and the next three Integer fields start at 0; as fields rather than locals they keep
    ''' their values between calls and events on this form.
    ''' </summary>
    Dim ricautIndCom As Integer
    Dim ricautBaud As Integer
    Dim ricautParity As Integer
    Dim ricautAddr As Integer 'valore senza switch che scorre da rsSiMin a rsSiMax

    'variabili per la gestione del file configurazione ini


    '   Variabili per alias compatibilita' dispositivi

    'variabili per la sezione ricerca device sul bus

    Dim fw As Integer

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods of this class attach to each control's events through Handles
    ''' clauses, and Friend makes the control reachable from other code in the same assembly;
    ''' assigning a new control to one of these fields moves those handlers to the new instance.
    ''' </summary>
    Friend WithEvents picSwitchAddr4 As System.Windows.Forms.PictureBox
    Friend WithEvents labelSwitchAddr6 As System.Windows.Forms.Label
    Friend WithEvents picSwitchAddr5 As System.Windows.Forms.PictureBox
    Friend WithEvents labelSwitchAddr9 As System.Windows.Forms.Label
    Friend WithEvents picSwitchAddr6 As System.Windows.Forms.PictureBox
    Friend WithEvents labelSwitchAddr5 As System.Windows.Forms.Label
    Friend WithEvents picSwitchAddr7 As System.Windows.Forms.PictureBox
    Friend WithEvents labelSwitchAddr10 As System.Windows.Forms.Label
    Friend WithEvents picSwitchAddr8 As System.Windows.Forms.PictureBox
    Friend WithEvents labelSwitchAddr4 As System.Windows.Forms.Label
    Friend WithEvents labelSwitchAddr1 As System.Windows.Forms.Label
    Friend WithEvents labelSwitchAddr3 As System.Windows.Forms.Label
    Friend WithEvents labelSwitchAddr2 As System.Windows.Forms.Label
    Friend WithEvents DratefenGroupBox4 As DratefenGroupBox
    Friend WithEvents PictureBox15 As System.Windows.Forms.PictureBox
    Friend WithEvents Label132 As System.Windows.Forms.Label
    Friend WithEvents PictureBox16 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox17 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox18 As System.Windows.Forms.PictureBox
    Friend WithEvents Label134 As System.Windows.Forms.Label
    Friend WithEvents PictureBox19 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox20 As System.Windows.Forms.PictureBox
    Friend WithEvents Label135 As System.Windows.Forms.Label
    Friend WithEvents PictureBox21 As System.Windows.Forms.PictureBox
    Friend WithEvents Label140 As System.Windows.Forms.Label
    Friend WithEvents PictureBox22 As System.Windows.Forms.PictureBox
    Friend WithEvents Label141 As System.Windows.Forms.Label
    Friend WithEvents PictureBox23 As System.Windows.Forms.PictureBox
    Friend WithEvents Label142 As System.Windows.Forms.Label
    Friend WithEvents PictureBox24 As System.Windows.Forms.PictureBox
    Friend WithEvents Label143 As System.Windows.Forms.Label
    Friend WithEvents Label144 As System.Windows.Forms.Label
    Friend WithEvents Label145 As System.Windows.Forms.Label
    Friend WithEvents Label146 As System.Windows.Forms.Label
    ''' <summary>
    ''' A ProgressBar throws ArgumentOutOfRangeException if Value is set outside Minimum..Maximum,
    ''' so change the range before writing a value beyond the current limits.
    ''' </summary>
    Friend WithEvents pBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label130 As System.Windows.Forms.Label
    ''' <summary>
    ''' SelectedIndex is -1 when nothing is selected, and setting it above Items.Count - 1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Friend WithEvents cmbOut1enable As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label147 As System.Windows.Forms.Label
    Friend WithEvents Label54 As System.Windows.Forms.Label
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents cmbOut1fault As System.Windows.Forms.ComboBox
    Friend WithEvents Label76 As System.Windows.Forms.Label
    Friend WithEvents LabelValoreRestituito1 As System.Windows.Forms.Label
    ''' <summary>
    ''' NumericUpDown rejects a Value outside Minimum..Maximum with ArgumentOutOfRangeException, so
    ''' widen the range before loading a value from a device or file.
    ''' </summary>
    Friend WithEvents numOut1fault As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label87 As System.Windows.Forms.Label
    Friend WithEvents pBarReading As System.Windows.Forms.ProgressBar
    ''' <summary>
    ''' Value is a Decimal; CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4 when it
    ''' is turned into an Integer.
    ''' </summary>
    Friend WithEvents NumericUpDownModbusDelayResponse As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents lblOut1fault As System.Windows.Forms.Label
    Friend WithEvents lblOut1fondoScala As System.Windows.Forms.Label
    Friend WithEvents numOut1fondoScala As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblOut1inizioScala As System.Windows.Forms.Label
    Friend WithEvents numOut1inizioScala As System.Windows.Forms.NumericUpDown
    Friend WithEvents DratefenGroupBox2 As DratefenGroupBox
    Friend WithEvents lblOut2fault As System.Windows.Forms.Label
    Friend WithEvents lblOut2fondoScala As System.Windows.Forms.Label
    Friend WithEvents numOut2fondoScala As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblOut2inizioScala As System.Windows.Forms.Label
    Friend WithEvents numOut2inizioScala As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents numOut2fault As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbOut2fault As System.Windows.Forms.ComboBox
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents cmbOut2en As System.Windows.Forms.ComboBox
    Friend WithEvents Label48 As System.Windows.Forms.Label
    ''' <summary>
    ''' Changing SelectedIndex from code raises SelectedIndexChanged just as a user choice does, so
    ''' any Handles method on it also runs while the form fills its fields.
    ''' </summary>
    Friend WithEvents cmbOut2tipo As System.Windows.Forms.ComboBox

End Class
