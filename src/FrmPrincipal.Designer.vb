Partial Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmPrincipal))
        Me.TextBox = New System.Windows.Forms.TextBox()
        Me.btnVerificar = New System.Windows.Forms.Button()
        Me.btnconsulta = New System.Windows.Forms.Button()
        Me.btnValidar = New System.Windows.Forms.Button()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.lblmsg = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.exportarxml = New System.Windows.Forms.Button()
        Me.btnprocurarxml = New System.Windows.Forms.Button()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.GroupResultado = New System.Windows.Forms.GroupBox()
        Me.lstValida = New System.Windows.Forms.TextBox()
        Me.FechaResultado = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TAmbiente = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TUF = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnAdicionarCertificado = New System.Windows.Forms.Button()
        Me.txtcertificado = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.btnGerarCodBarras = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtData = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtprotocolo = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtCstatus = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtChaveNFE = New System.Windows.Forms.TextBox()
        Me.btnCorrigirNotas = New System.Windows.Forms.Button()
        Me.Button13 = New System.Windows.Forms.Button()
        Me.TimerEnvio = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.btnCManual = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.btnAlterarnroNfe = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnPesquisa = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TimeDownload = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupResultado.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBox
        '
        Me.TextBox.Location = New System.Drawing.Point(638, -16)
        Me.TextBox.Multiline = True
        Me.TextBox.Name = "TextBox"
        Me.TextBox.Size = New System.Drawing.Size(251, 95)
        Me.TextBox.TabIndex = 11
        Me.TextBox.Visible = False
        '
        'btnVerificar
        '
        Me.btnVerificar.Location = New System.Drawing.Point(5, 50)
        Me.btnVerificar.Name = "btnVerificar"
        Me.btnVerificar.Size = New System.Drawing.Size(166, 31)
        Me.btnVerificar.TabIndex = 10
        Me.btnVerificar.Text = "Verificar"
        Me.btnVerificar.UseVisualStyleBackColor = True
        '
        'btnconsulta
        '
        Me.btnconsulta.Location = New System.Drawing.Point(94, 60)
        Me.btnconsulta.Name = "btnconsulta"
        Me.btnconsulta.Size = New System.Drawing.Size(238, 47)
        Me.btnconsulta.TabIndex = 15
        Me.btnconsulta.Text = "Consulta"
        Me.btnconsulta.UseVisualStyleBackColor = True
        '
        'btnValidar
        '
        Me.btnValidar.Location = New System.Drawing.Point(6, 45)
        Me.btnValidar.Name = "btnValidar"
        Me.btnValidar.Size = New System.Drawing.Size(230, 36)
        Me.btnValidar.TabIndex = 16
        Me.btnValidar.Text = "Validar"
        Me.btnValidar.UseVisualStyleBackColor = True
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.BalloonTipText = "Nota Fiscal Eletrônica"
        Me.NotifyIcon1.BalloonTipTitle = "Taltatix Sistemas - NFE - Nota Fiscal Eletrônica"
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Taltatix Sistemas - NFE - Nota Fiscal Eletrônica"
        Me.NotifyIcon1.Visible = True
        '
        'lblmsg
        '
        Me.lblmsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblmsg.Location = New System.Drawing.Point(142, 17)
        Me.lblmsg.Name = "lblmsg"
        Me.lblmsg.Size = New System.Drawing.Size(661, 39)
        Me.lblmsg.TabIndex = 18
        Me.lblmsg.Text = "Módulo NFe: Desenvolvido para envio automático de Nota Fiscal Eletrônica, impress" & _
    "ão do documento DANF e envio de e-mails do XML e DANF.PDF"
        Me.lblmsg.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TextBox1)
        Me.GroupBox1.Controls.Add(Me.btnVerificar)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 367)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(194, 99)
        Me.GroupBox1.TabIndex = 19
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Verificação do Status do Servidor"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(6, 81)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(219, 20)
        Me.TextBox1.TabIndex = 11
        Me.TextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.exportarxml)
        Me.GroupBox2.Controls.Add(Me.btnprocurarxml)
        Me.GroupBox2.Controls.Add(Me.TextBox2)
        Me.GroupBox2.Controls.Add(Me.btnValidar)
        Me.GroupBox2.Location = New System.Drawing.Point(563, 369)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(353, 99)
        Me.GroupBox2.TabIndex = 20
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Validar o Schema de um XML"
        '
        'exportarxml
        '
        Me.exportarxml.Location = New System.Drawing.Point(242, 45)
        Me.exportarxml.Name = "exportarxml"
        Me.exportarxml.Size = New System.Drawing.Size(109, 36)
        Me.exportarxml.TabIndex = 34
        Me.exportarxml.Text = "Exportar XML"
        Me.exportarxml.UseVisualStyleBackColor = True
        '
        'btnprocurarxml
        '
        Me.btnprocurarxml.Location = New System.Drawing.Point(242, 22)
        Me.btnprocurarxml.Name = "btnprocurarxml"
        Me.btnprocurarxml.Size = New System.Drawing.Size(109, 21)
        Me.btnprocurarxml.TabIndex = 18
        Me.btnprocurarxml.Text = "Procura"
        Me.btnprocurarxml.UseVisualStyleBackColor = True
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.Color.White
        Me.TextBox2.Location = New System.Drawing.Point(6, 22)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.ReadOnly = True
        Me.TextBox2.Size = New System.Drawing.Size(229, 20)
        Me.TextBox2.TabIndex = 17
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'GroupResultado
        '
        Me.GroupResultado.Controls.Add(Me.lstValida)
        Me.GroupResultado.Controls.Add(Me.FechaResultado)
        Me.GroupResultado.Controls.Add(Me.TextBox)
        Me.GroupResultado.Location = New System.Drawing.Point(880, 474)
        Me.GroupResultado.Name = "GroupResultado"
        Me.GroupResultado.Size = New System.Drawing.Size(928, 462)
        Me.GroupResultado.TabIndex = 21
        Me.GroupResultado.TabStop = False
        Me.GroupResultado.Text = "Resultado da Validação"
        Me.GroupResultado.Visible = False
        '
        'lstValida
        '
        Me.lstValida.Location = New System.Drawing.Point(13, 19)
        Me.lstValida.Multiline = True
        Me.lstValida.Name = "lstValida"
        Me.lstValida.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.lstValida.Size = New System.Drawing.Size(902, 383)
        Me.lstValida.TabIndex = 0
        '
        'FechaResultado
        '
        Me.FechaResultado.Location = New System.Drawing.Point(226, 416)
        Me.FechaResultado.Name = "FechaResultado"
        Me.FechaResultado.Size = New System.Drawing.Size(568, 27)
        Me.FechaResultado.TabIndex = 1
        Me.FechaResultado.Text = "Fechar"
        Me.FechaResultado.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(12, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(127, 133)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 22
        Me.PictureBox1.TabStop = False
        '
        'TAmbiente
        '
        Me.TAmbiente.FormattingEnabled = True
        Me.TAmbiente.Items.AddRange(New Object() {"1 - Produção", "2 - Homologação"})
        Me.TAmbiente.Location = New System.Drawing.Point(153, 23)
        Me.TAmbiente.Name = "TAmbiente"
        Me.TAmbiente.Size = New System.Drawing.Size(123, 21)
        Me.TAmbiente.TabIndex = 23
        Me.TAmbiente.Text = "1 - Produção"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 13)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "UF:"
        '
        'TUF
        '
        Me.TUF.BackColor = System.Drawing.Color.White
        Me.TUF.Location = New System.Drawing.Point(38, 24)
        Me.TUF.Name = "TUF"
        Me.TUF.ReadOnly = True
        Me.TUF.Size = New System.Drawing.Size(40, 20)
        Me.TUF.TabIndex = 25
        Me.TUF.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.GroupBox3.Controls.Add(Me.btnAdicionarCertificado)
        Me.GroupBox3.Controls.Add(Me.txtcertificado)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.TAmbiente)
        Me.GroupBox3.Controls.Add(Me.TUF)
        Me.GroupBox3.Location = New System.Drawing.Point(142, 60)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(774, 63)
        Me.GroupBox3.TabIndex = 26
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Configurações"
        '
        'btnAdicionarCertificado
        '
        Me.btnAdicionarCertificado.Location = New System.Drawing.Point(359, 22)
        Me.btnAdicionarCertificado.Name = "btnAdicionarCertificado"
        Me.btnAdicionarCertificado.Size = New System.Drawing.Size(63, 25)
        Me.btnAdicionarCertificado.TabIndex = 29
        Me.btnAdicionarCertificado.Text = "Adicionar"
        Me.btnAdicionarCertificado.UseVisualStyleBackColor = True
        '
        'txtcertificado
        '
        Me.txtcertificado.BackColor = System.Drawing.Color.White
        Me.txtcertificado.Location = New System.Drawing.Point(422, 24)
        Me.txtcertificado.Name = "txtcertificado"
        Me.txtcertificado.ReadOnly = True
        Me.txtcertificado.Size = New System.Drawing.Size(336, 20)
        Me.txtcertificado.TabIndex = 28
        Me.txtcertificado.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(297, 27)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(60, 13)
        Me.Label4.TabIndex = 27
        Me.Label4.Text = "Certificado:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(96, 27)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(54, 13)
        Me.Label3.TabIndex = 26
        Me.Label3.Text = "Ambiente:"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.btnGerarCodBarras)
        Me.GroupBox4.Controls.Add(Me.Button9)
        Me.GroupBox4.Controls.Add(Me.Label8)
        Me.GroupBox4.Controls.Add(Me.txtData)
        Me.GroupBox4.Controls.Add(Me.Label7)
        Me.GroupBox4.Controls.Add(Me.txtprotocolo)
        Me.GroupBox4.Controls.Add(Me.Label6)
        Me.GroupBox4.Controls.Add(Me.txtCstatus)
        Me.GroupBox4.Controls.Add(Me.Label5)
        Me.GroupBox4.Controls.Add(Me.txtChaveNFE)
        Me.GroupBox4.Controls.Add(Me.btnconsulta)
        Me.GroupBox4.Location = New System.Drawing.Point(20, 151)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(454, 203)
        Me.GroupBox4.TabIndex = 27
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Consultar Situação da Nota"
        '
        'btnGerarCodBarras
        '
        Me.btnGerarCodBarras.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGerarCodBarras.Location = New System.Drawing.Point(338, 60)
        Me.btnGerarCodBarras.Name = "btnGerarCodBarras"
        Me.btnGerarCodBarras.Size = New System.Drawing.Size(99, 47)
        Me.btnGerarCodBarras.TabIndex = 33
        Me.btnGerarCodBarras.Text = "Gerar Cod.Barras"
        Me.btnGerarCodBarras.UseVisualStyleBackColor = True
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(256, 165)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(181, 21)
        Me.Button9.TabIndex = 32
        Me.Button9.Text = "Detalhes"
        Me.Button9.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(14, 168)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(33, 13)
        Me.Label8.TabIndex = 31
        Me.Label8.Text = "Data:"
        '
        'txtData
        '
        Me.txtData.BackColor = System.Drawing.Color.White
        Me.txtData.Location = New System.Drawing.Point(94, 165)
        Me.txtData.MaxLength = 45
        Me.txtData.Name = "txtData"
        Me.txtData.ReadOnly = True
        Me.txtData.Size = New System.Drawing.Size(158, 20)
        Me.txtData.TabIndex = 30
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(14, 142)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(55, 13)
        Me.Label7.TabIndex = 29
        Me.Label7.Text = "Protocolo:"
        '
        'txtprotocolo
        '
        Me.txtprotocolo.BackColor = System.Drawing.Color.White
        Me.txtprotocolo.Location = New System.Drawing.Point(94, 139)
        Me.txtprotocolo.MaxLength = 45
        Me.txtprotocolo.Name = "txtprotocolo"
        Me.txtprotocolo.ReadOnly = True
        Me.txtprotocolo.Size = New System.Drawing.Size(343, 20)
        Me.txtprotocolo.TabIndex = 28
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(14, 116)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(40, 13)
        Me.Label6.TabIndex = 27
        Me.Label6.Text = "Status:"
        '
        'txtCstatus
        '
        Me.txtCstatus.BackColor = System.Drawing.Color.White
        Me.txtCstatus.Location = New System.Drawing.Point(94, 113)
        Me.txtCstatus.MaxLength = 45
        Me.txtCstatus.Name = "txtCstatus"
        Me.txtCstatus.ReadOnly = True
        Me.txtCstatus.Size = New System.Drawing.Size(343, 20)
        Me.txtCstatus.TabIndex = 26
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(14, 37)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(61, 13)
        Me.Label5.TabIndex = 25
        Me.Label5.Text = "Chave: Nfe"
        '
        'txtChaveNFE
        '
        Me.txtChaveNFE.BackColor = System.Drawing.Color.White
        Me.txtChaveNFE.Location = New System.Drawing.Point(94, 34)
        Me.txtChaveNFE.MaxLength = 45
        Me.txtChaveNFE.Name = "txtChaveNFE"
        Me.txtChaveNFE.Size = New System.Drawing.Size(343, 20)
        Me.txtChaveNFE.TabIndex = 18
        '
        'btnCorrigirNotas
        '
        Me.btnCorrigirNotas.Location = New System.Drawing.Point(8, 54)
        Me.btnCorrigirNotas.Name = "btnCorrigirNotas"
        Me.btnCorrigirNotas.Size = New System.Drawing.Size(193, 31)
        Me.btnCorrigirNotas.TabIndex = 11
        Me.btnCorrigirNotas.Text = "Correção automática"
        Me.btnCorrigirNotas.UseVisualStyleBackColor = True
        '
        'Button13
        '
        Me.Button13.Location = New System.Drawing.Point(823, 12)
        Me.Button13.Name = "Button13"
        Me.Button13.Size = New System.Drawing.Size(93, 29)
        Me.Button13.TabIndex = 31
        Me.Button13.Text = "Encerrar"
        Me.Button13.UseVisualStyleBackColor = True
        '
        'TimerEnvio
        '
        Me.TimerEnvio.Interval = 5000
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.Label9)
        Me.GroupBox7.Controls.Add(Me.btnCManual)
        Me.GroupBox7.Controls.Add(Me.Label2)
        Me.GroupBox7.Controls.Add(Me.btnCorrigirNotas)
        Me.GroupBox7.Location = New System.Drawing.Point(480, 168)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(434, 186)
        Me.GroupBox7.TabIndex = 30
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Correção de notas"
        '
        'Label9
        '
        Me.Label9.AllowDrop = True
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(8, 117)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(292, 13)
        Me.Label9.TabIndex = 36
        Me.Label9.Text = "Corrigir notas manualmente, é necessário ter a chave da Nfe"
        '
        'btnCManual
        '
        Me.btnCManual.Location = New System.Drawing.Point(11, 133)
        Me.btnCManual.Name = "btnCManual"
        Me.btnCManual.Size = New System.Drawing.Size(193, 31)
        Me.btnCManual.TabIndex = 35
        Me.btnCManual.Text = "Correção Manual"
        Me.btnCManual.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AllowDrop = True
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(310, 13)
        Me.Label2.TabIndex = 34
        Me.Label2.Text = "Corrigi notas incompletas(sem protoclo, chave) automaticamente"
        '
        'PictureBox2
        '
        Me.PictureBox2.Location = New System.Drawing.Point(585, 110)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(286, 35)
        Me.PictureBox2.TabIndex = 30
        Me.PictureBox2.TabStop = False
        Me.PictureBox2.Visible = False
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(238, 474)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(426, 19)
        Me.Label12.TabIndex = 32
        Me.Label12.Text = "w w w . n f e m o d u l o . e x a m p l e   - Versão :  4.04"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.btnAlterarnroNfe)
        Me.GroupBox5.Location = New System.Drawing.Point(211, 369)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(210, 84)
        Me.GroupBox5.TabIndex = 20
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Alterar Nro. Nfe"
        '
        'btnAlterarnroNfe
        '
        Me.btnAlterarnroNfe.Location = New System.Drawing.Point(6, 48)
        Me.btnAlterarnroNfe.Name = "btnAlterarnroNfe"
        Me.btnAlterarnroNfe.Size = New System.Drawing.Size(198, 31)
        Me.btnAlterarnroNfe.TabIndex = 10
        Me.btnAlterarnroNfe.Text = "Alterar"
        Me.btnAlterarnroNfe.UseVisualStyleBackColor = True
        '
        'btnPesquisa
        '
        Me.btnPesquisa.Location = New System.Drawing.Point(425, 419)
        Me.btnPesquisa.Name = "btnPesquisa"
        Me.btnPesquisa.Size = New System.Drawing.Size(136, 31)
        Me.btnPesquisa.TabIndex = 11
        Me.btnPesquisa.Text = "Pesquisar Emitidas"
        Me.btnPesquisa.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(425, 386)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(136, 31)
        Me.Button1.TabIndex = 33
        Me.Button1.Text = "Consultar Recebidas"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TimeDownload
        '
        Me.TimeDownload.Interval = 900000
        '
        'FrmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(932, 492)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnPesquisa)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.GroupResultado)
        Me.Controls.Add(Me.GroupBox7)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblmsg)
        Me.Controls.Add(Me.Button13)
        Me.Controls.Add(Me.GroupBox4)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FrmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Taltatix Sistemas - Módulo NFE - Nota Fiscal Eletrônica. Versão: 2.00"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupResultado.ResumeLayout(False)
        Me.GroupResultado.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox5.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TextBox As System.Windows.Forms.TextBox
    Friend WithEvents btnVerificar As System.Windows.Forms.Button
    Friend WithEvents btnconsulta As System.Windows.Forms.Button
    Friend WithEvents btnValidar As System.Windows.Forms.Button
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents lblmsg As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnprocurarxml As System.Windows.Forms.Button
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
End Class
