<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConsultar
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dgvConsulta = New System.Windows.Forms.DataGridView()
        Me.idDownloadNfe = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.selecionado = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.download = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.nomeFornecedor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ValorNFe = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Importado = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.op = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Data = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cnpjForn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.chave = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.numNsu = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnDownload = New System.Windows.Forms.Button()
        Me.btnConsultar = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtdataInicio = New System.Windows.Forms.MaskedTextBox()
        Me.txtDataFinal = New System.Windows.Forms.MaskedTextBox()
        Me.btnOpDesconhecimento = New System.Windows.Forms.Button()
        Me.btnOpNãoRealizada = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        CType(Me.dgvConsulta, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvConsulta
        '
        Me.dgvConsulta.AllowUserToAddRows = False
        Me.dgvConsulta.AllowUserToDeleteRows = False
        Me.dgvConsulta.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvConsulta.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.idDownloadNfe, Me.selecionado, Me.download, Me.nomeFornecedor, Me.ValorNFe, Me.Importado, Me.op, Me.Data, Me.cnpjForn, Me.chave, Me.numNsu})
        Me.dgvConsulta.Location = New System.Drawing.Point(12, 116)
        Me.dgvConsulta.Name = "dgvConsulta"
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvConsulta.RowHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvConsulta.RowHeadersVisible = False
        Me.dgvConsulta.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvConsulta.Size = New System.Drawing.Size(776, 262)
        Me.dgvConsulta.TabIndex = 6
        '
        'idDownloadNfe
        '
        Me.idDownloadNfe.HeaderText = "id"
        Me.idDownloadNfe.Name = "idDownloadNfe"
        Me.idDownloadNfe.Visible = False
        '
        'selecionado
        '
        Me.selecionado.FalseValue = "0"
        Me.selecionado.HeaderText = ""
        Me.selecionado.Name = "selecionado"
        Me.selecionado.TrueValue = "1"
        Me.selecionado.Visible = False
        Me.selecionado.Width = 50
        '
        'download
        '
        Me.download.HeaderText = "Download"
        Me.download.Name = "download"
        Me.download.Width = 80
        '
        'nomeFornecedor
        '
        Me.nomeFornecedor.HeaderText = "Fornecedor"
        Me.nomeFornecedor.Name = "nomeFornecedor"
        Me.nomeFornecedor.Width = 230
        '
        'ValorNFe
        '
        Me.ValorNFe.HeaderText = "ValorNFe"
        Me.ValorNFe.Name = "ValorNFe"
        Me.ValorNFe.Width = 150
        '
        'Importado
        '
        Me.Importado.HeaderText = "Importado"
        Me.Importado.Name = "Importado"
        '
        'op
        '
        Me.op.HeaderText = "Operação"
        Me.op.Name = "op"
        '
        'Data
        '
        Me.Data.HeaderText = "Data"
        Me.Data.Name = "Data"
        Me.Data.Width = 150
        '
        'cnpjForn
        '
        Me.cnpjForn.HeaderText = "Cnpj"
        Me.cnpjForn.Name = "cnpjForn"
        '
        'chave
        '
        Me.chave.HeaderText = "chave"
        Me.chave.Name = "chave"
        Me.chave.Width = 300
        '
        'numNsu
        '
        Me.numNsu.HeaderText = "NSU"
        Me.numNsu.Name = "numNsu"
        '
        'btnDownload
        '
        Me.btnDownload.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDownload.Location = New System.Drawing.Point(651, 384)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(137, 28)
        Me.btnDownload.TabIndex = 12
        Me.btnDownload.Text = "Download NFE"
        Me.btnDownload.UseVisualStyleBackColor = True
        '
        'btnConsultar
        '
        Me.btnConsultar.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConsultar.Location = New System.Drawing.Point(24, 75)
        Me.btnConsultar.Name = "btnConsultar"
        Me.btnConsultar.Size = New System.Drawing.Size(107, 26)
        Me.btnConsultar.TabIndex = 17
        Me.btnConsultar.Text = "Consultar"
        Me.btnConsultar.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(144, 23)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 13)
        Me.Label2.TabIndex = 23
        Me.Label2.Text = "Data final"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(23, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 13)
        Me.Label1.TabIndex = 22
        Me.Label1.Text = "Data inicial"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(23, 101)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(362, 13)
        Me.Label3.TabIndex = 24
        Me.Label3.Text = "Consulta para download será realiza até 3 meses ou baixada anteriormente."
        '
        'txtdataInicio
        '
        Me.txtdataInicio.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtdataInicio.Location = New System.Drawing.Point(24, 39)
        Me.txtdataInicio.Mask = "00/00/0000"
        Me.txtdataInicio.Name = "txtdataInicio"
        Me.txtdataInicio.Size = New System.Drawing.Size(100, 24)
        Me.txtdataInicio.TabIndex = 25
        Me.txtdataInicio.ValidatingType = GetType(Date)
        '
        'txtDataFinal
        '
        Me.txtDataFinal.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDataFinal.Location = New System.Drawing.Point(147, 39)
        Me.txtDataFinal.Mask = "00/00/0000"
        Me.txtDataFinal.Name = "txtDataFinal"
        Me.txtDataFinal.Size = New System.Drawing.Size(100, 24)
        Me.txtDataFinal.TabIndex = 26
        Me.txtDataFinal.ValidatingType = GetType(Date)
        '
        'btnOpDesconhecimento
        '
        Me.btnOpDesconhecimento.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpDesconhecimento.Location = New System.Drawing.Point(491, 384)
        Me.btnOpDesconhecimento.Name = "btnOpDesconhecimento"
        Me.btnOpDesconhecimento.Size = New System.Drawing.Size(154, 28)
        Me.btnOpDesconhecimento.TabIndex = 27
        Me.btnOpDesconhecimento.Text = "Desconhecimento "
        Me.btnOpDesconhecimento.UseVisualStyleBackColor = True
        '
        'btnOpNãoRealizada
        '
        Me.btnOpNãoRealizada.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpNãoRealizada.Location = New System.Drawing.Point(334, 384)
        Me.btnOpNãoRealizada.Name = "btnOpNãoRealizada"
        Me.btnOpNãoRealizada.Size = New System.Drawing.Size(151, 28)
        Me.btnOpNãoRealizada.TabIndex = 28
        Me.btnOpNãoRealizada.Text = "Não Realizada"
        Me.btnOpNãoRealizada.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Red
        Me.Label4.Location = New System.Drawing.Point(107, 4)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(601, 13)
        Me.Label4.TabIndex = 29
        Me.Label4.Text = "* Muitas consultas consecultivas podem ocasionar consumo indevido e bloquear a co" & _
    "nsulta por 1 hora! *"
        '
        'frmConsultar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.btnOpNãoRealizada)
        Me.Controls.Add(Me.btnOpDesconhecimento)
        Me.Controls.Add(Me.txtDataFinal)
        Me.Controls.Add(Me.txtdataInicio)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnConsultar)
        Me.Controls.Add(Me.btnDownload)
        Me.Controls.Add(Me.dgvConsulta)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConsultar"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Consultar notas recebidas"
        CType(Me.dgvConsulta, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dgvConsulta As System.Windows.Forms.DataGridView
    Friend WithEvents btnDownload As System.Windows.Forms.Button
    Friend WithEvents btnConsultar As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtdataInicio As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtDataFinal As System.Windows.Forms.MaskedTextBox
    Friend WithEvents btnOpDesconhecimento As System.Windows.Forms.Button
    Friend WithEvents btnOpNãoRealizada As System.Windows.Forms.Button
    Friend WithEvents idDownloadNfe As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents selecionado As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents download As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents nomeFornecedor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ValorNFe As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Importado As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents op As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Data As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cnpjForn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chave As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents numNsu As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label4 As System.Windows.Forms.Label
End Class
