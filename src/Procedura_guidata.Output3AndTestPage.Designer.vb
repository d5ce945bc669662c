Partial Class Procedura_guidata
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label55 As System.Windows.Forms.Label
    Friend WithEvents Label61 As System.Windows.Forms.Label
    Friend WithEvents DratefenGroupBox3 As EasyZC3AO.DratefenGroupBox
    Friend WithEvents lblOut3fault As System.Windows.Forms.Label
    Friend WithEvents lblOut3fondoScala As System.Windows.Forms.Label
    Friend WithEvents numOut3fondoScala As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblOut3inizioScala As System.Windows.Forms.Label
    Friend WithEvents numOut3inizioScala As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents numOut3fault As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbOut3fault As System.Windows.Forms.ComboBox
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents Label57 As System.Windows.Forms.Label
    Friend WithEvents cmbOut3en As System.Windows.Forms.ComboBox
    Friend WithEvents Label58 As System.Windows.Forms.Label
    Friend WithEvents cmbOut3tipo As System.Windows.Forms.ComboBox
    Friend WithEvents Label59 As System.Windows.Forms.Label
    Friend WithEvents Label63 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblTestOut1 As System.Windows.Forms.Label
    Friend WithEvents numTestOut1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents pbErrInt As System.Windows.Forms.PictureBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents pbErrSat3 As System.Windows.Forms.PictureBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents pbErrSat2 As System.Windows.Forms.PictureBox
    Friend WithEvents txtTestOut1inizioScala As System.Windows.Forms.TextBox
    Friend WithEvents txtTestOut1fondoScala As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label60 As System.Windows.Forms.Label
    Friend WithEvents numTestOut1norm As System.Windows.Forms.NumericUpDown
    Friend WithEvents numTestOut3norm As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtTestOut3fondoScala As System.Windows.Forms.TextBox
    Friend WithEvents txtTestOut3inizioScala As System.Windows.Forms.TextBox
    Friend WithEvents lblTestOut3 As System.Windows.Forms.Label
    Friend WithEvents numTestOut3 As System.Windows.Forms.NumericUpDown
    Friend WithEvents numTestOut2norm As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtTestOut2fondoScala As System.Windows.Forms.TextBox
    Friend WithEvents txtTestOut2inizioScala As System.Windows.Forms.TextBox
    Friend WithEvents lblTestOut2 As System.Windows.Forms.Label
    Friend WithEvents numTestOut2 As System.Windows.Forms.NumericUpDown

End Class
