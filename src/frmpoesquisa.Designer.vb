<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmpoesquisa
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtano = New System.Windows.Forms.TextBox()
        Me.txtmes = New System.Windows.Forms.TextBox()
        Me.txtnrofinal = New System.Windows.Forms.TextBox()
        Me.txtnroinicial = New System.Windows.Forms.TextBox()
        Me.btnpesquisa = New System.Windows.Forms.Button()
        Me.dgvNfe = New System.Windows.Forms.DataGridView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtserie = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.numnfe = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.chave = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.protocolo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgvNfe, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtano
        '
        Me.txtano.Location = New System.Drawing.Point(30, 29)
        Me.txtano.Name = "txtano"
        Me.txtano.Size = New System.Drawing.Size(100, 20)
        Me.txtano.TabIndex = 0
        '
        'txtmes
        '
        Me.txtmes.Location = New System.Drawing.Point(141, 29)
        Me.txtmes.Name = "txtmes"
        Me.txtmes.Size = New System.Drawing.Size(100, 20)
        Me.txtmes.TabIndex = 1
        '
        'txtnrofinal
        '
        Me.txtnrofinal.Location = New System.Drawing.Point(141, 82)
        Me.txtnrofinal.Name = "txtnrofinal"
        Me.txtnrofinal.Size = New System.Drawing.Size(100, 20)
        Me.txtnrofinal.TabIndex = 4
        '
        'txtnroinicial
        '
        Me.txtnroinicial.Location = New System.Drawing.Point(30, 82)
        Me.txtnroinicial.Name = "txtnroinicial"
        Me.txtnroinicial.Size = New System.Drawing.Size(100, 20)
        Me.txtnroinicial.TabIndex = 3
        '
        'btnpesquisa
        '
        Me.btnpesquisa.Location = New System.Drawing.Point(264, 77)
        Me.btnpesquisa.Name = "btnpesquisa"
        Me.btnpesquisa.Size = New System.Drawing.Size(132, 25)
        Me.btnpesquisa.TabIndex = 5
        Me.btnpesquisa.Text = "Pesquisar"
        Me.btnpesquisa.UseVisualStyleBackColor = True
        '
        'dgvNfe
        '
        Me.dgvNfe.AllowUserToAddRows = False
        Me.dgvNfe.AllowUserToDeleteRows = False
        Me.dgvNfe.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvNfe.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.numnfe, Me.chave, Me.protocolo})
        Me.dgvNfe.Location = New System.Drawing.Point(30, 128)
        Me.dgvNfe.Name = "dgvNfe"
        Me.dgvNfe.ReadOnly = True
        Me.dgvNfe.Size = New System.Drawing.Size(643, 262)
        Me.dgvNfe.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(30, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Ano:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(139, 13)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(27, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Mês"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(27, 66)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(81, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Nro. NFE Inicial"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(136, 66)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(76, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Nro. NFE Final"
        '
        'txtserie
        '
        Me.txtserie.Location = New System.Drawing.Point(251, 29)
        Me.txtserie.Name = "txtserie"
        Me.txtserie.Size = New System.Drawing.Size(100, 20)
        Me.txtserie.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(253, 13)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(29, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "serie"
        '
        'numnfe
        '
        Me.numnfe.HeaderText = "Nro NFe"
        Me.numnfe.Name = "numnfe"
        Me.numnfe.ReadOnly = True
        '
        'chave
        '
        Me.chave.HeaderText = "Chave"
        Me.chave.Name = "chave"
        Me.chave.ReadOnly = True
        Me.chave.Width = 350
        '
        'protocolo
        '
        Me.protocolo.HeaderText = "protocolo"
        Me.protocolo.Name = "protocolo"
        Me.protocolo.ReadOnly = True
        Me.protocolo.Width = 150
        '
        'frmpoesquisa
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(710, 463)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtserie)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.dgvNfe)
        Me.Controls.Add(Me.btnpesquisa)
        Me.Controls.Add(Me.txtnrofinal)
        Me.Controls.Add(Me.txtnroinicial)
        Me.Controls.Add(Me.txtmes)
        Me.Controls.Add(Me.txtano)
        Me.Name = "frmpoesquisa"
        Me.Text = "frmPesquisa"
        CType(Me.dgvNfe, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtano As System.Windows.Forms.TextBox
    Friend WithEvents txtmes As System.Windows.Forms.TextBox
    Friend WithEvents txtnrofinal As System.Windows.Forms.TextBox
    Friend WithEvents txtnroinicial As System.Windows.Forms.TextBox
    Friend WithEvents btnpesquisa As System.Windows.Forms.Button
    Friend WithEvents dgvNfe As System.Windows.Forms.DataGridView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtserie As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents numnfe As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chave As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents protocolo As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
