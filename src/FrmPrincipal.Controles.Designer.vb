Partial Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents GroupResultado As GroupBox
    Friend WithEvents FechaResultado As Button
    Friend WithEvents lstValida As TextBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents TAmbiente As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents TUF As TextBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents btnAdicionarCertificado As Button
    Friend WithEvents txtcertificado As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtChaveNFE As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents txtData As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents txtprotocolo As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtCstatus As TextBox
    Friend WithEvents Button9 As Button
    Friend WithEvents TimerEnvio As Timer
    Friend WithEvents GroupBox7 As GroupBox
    Friend WithEvents btnCorrigirNotas As Button
    Friend WithEvents Button13 As Button
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents Label12 As Label
    Friend WithEvents btnGerarCodBarras As Button
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents btnAlterarnroNfe As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents btnCManual As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents btnPesquisa As Button
    Friend WithEvents Button1 As Button
    Friend WithEvents TimeDownload As Timer
    Friend WithEvents exportarxml As Button
End Class
