''' <summary>
''' Lets the user pick the program's language, starting on the one given. OK stores the choice in
''' cult and closes with DialogResult.OK; Cancel closes with DialogResult.Cancel.
''' </summary>
Public Class frmSelezioneLinguaggio
    Inherits System.Windows.Forms.Form

    Public cult As String

    ''' <summary>
    ''' Parallel to the combo's items: item i ("English", "Italiano") stands for culture(i), so a
    ''' new language must be added to both lists at the same position.
    ''' </summary>
    Private culture() As String = {"en", "it"}
    Private cmbLingua As New ComboBox()

    Public Sub New(ByVal cult As String)
        Me.cult = cult
        cmbLingua.DropDownStyle = ComboBoxStyle.DropDownList
        cmbLingua.Items.AddRange(New Object() {"English", "Italiano"})
        ' An unknown code such as "fr" gives IndexOf -1, which Math.Max turns into 0, so English
        ' is shown; cult keeps "fr" until OK overwrites it.
        cmbLingua.SelectedIndex = Math.Max(0, Array.IndexOf(culture, cult))
        cmbLingua.SetBounds(12, 12, 216, 24)

        Dim btnOk As New Button()
        btnOk.Text = "OK"
        btnOk.SetBounds(72, 48, 75, 26)
        AddHandler btnOk.Click, AddressOf btnOk_Click
        Dim btnAnnulla As New Button()
        btnAnnulla.Text = My.Resources.Annulla
        btnAnnulla.DialogResult = System.Windows.Forms.DialogResult.Cancel
        btnAnnulla.SetBounds(153, 48, 75, 26)
        Controls.AddRange(New Control() {cmbLingua, btnOk, btnAnnulla})
        ' Enter runs btnOk_Click like a click does, and Esc closes through btnAnnulla with Cancel.
        AcceptButton = btnOk
        CancelButton = btnAnnulla

        Text = My.Resources.Lingua
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(240, 86)
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Only OK writes cult, so after Cancel the caller reads back the code it passed in.
        cult = culture(cmbLingua.SelectedIndex)
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
