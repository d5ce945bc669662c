''' <summary>
''' The program's message box, centred over the wizard whose location and size it gets. tipo 1
''' shows the text with OK; tipo 2 with OK and Cancel, and only OK closes it with
''' DialogResult.OK. A long text scrolls.
''' </summary>
Public Class frmVisualizzaMessaggio
    Inherits System.Windows.Forms.Form

    Public Sub New(ByVal tipo As Integer, ByVal testo As String, ByVal posizione As Point, ByVal dimensione As Size)
        Dim txtMessaggio As New TextBox()
        txtMessaggio.Multiline = True
        txtMessaggio.ReadOnly = True
        txtMessaggio.TabStop = False
        txtMessaggio.ScrollBars = ScrollBars.Vertical
        txtMessaggio.Text = testo
        txtMessaggio.SetBounds(12, 12, 396, 130)

        Dim btnOk As New Button()
        btnOk.Text = "OK"
        btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        btnOk.SetBounds(333, 152, 75, 26)
        Controls.Add(txtMessaggio)
        Controls.Add(btnOk)
        AcceptButton = btnOk

        If tipo = 2 Then
            Dim btnAnnulla As New Button()
            btnAnnulla.Text = My.Resources.Annulla
            btnAnnulla.DialogResult = System.Windows.Forms.DialogResult.Cancel
            btnAnnulla.SetBounds(252, 152, 75, 26)
            Controls.Add(btnAnnulla)
            CancelButton = btnAnnulla
        End If

        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(420, 190)
        StartPosition = FormStartPosition.Manual
        Location = New Point(posizione.X + (dimensione.Width - Width) \ 2, posizione.Y + (dimensione.Height - Height) \ 2)
    End Sub

End Class
