<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCorrecaoNotas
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
        Me.dgvnfe = New System.Windows.Forms.DataGridView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btncorrigir = New System.Windows.Forms.Button()
        Me.ck = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.idnota = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.codcliente = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.nome = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.documento = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgvnfe, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvnfe
        '
        Me.dgvnfe.AllowUserToAddRows = false
        Me.dgvnfe.AllowUserToDeleteRows = false
        Me.dgvnfe.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvnfe.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ck, Me.idnota, Me.codcliente, Me.nome, Me.documento})
        Me.dgvnfe.Location = New System.Drawing.Point(28, 67)
        Me.dgvnfe.Name = "dgvnfe"
        Me.dgvnfe.ReadOnly = true
        Me.dgvnfe.RowHeadersVisible = false
        Me.dgvnfe.Size = New System.Drawing.Size(633, 327)
        Me.dgvnfe.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(27, 45)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(175, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Selecione a NFe que deseja corrigir"
        '
        'btncorrigir
        '
        Me.btncorrigir.Location = New System.Drawing.Point(558, 406)
        Me.btncorrigir.Name = "btncorrigir"
        Me.btncorrigir.Size = New System.Drawing.Size(103, 34)
        Me.btncorrigir.TabIndex = 2
        Me.btncorrigir.Text = "Corrigir"
        Me.btncorrigir.UseVisualStyleBackColor = true
        '
        'ck
        '
        Me.ck.FalseValue = "0"
        Me.ck.HeaderText = ""
        Me.ck.Name = "ck"
        Me.ck.ReadOnly = true
        Me.ck.TrueValue = "1"
        Me.ck.Width = 60
        '
        'idnota
        '
        Me.idnota.HeaderText = "idnota"
        Me.idnota.Name = "idnota"
        Me.idnota.ReadOnly = true
        Me.idnota.Visible = false
        '
        'codcliente
        '
        Me.codcliente.HeaderText = "cliente"
        Me.codcliente.Name = "codcliente"
        Me.codcliente.ReadOnly = true
        '
        'nome
        '
        Me.nome.HeaderText = "nome"
        Me.nome.Name = "nome"
        Me.nome.ReadOnly = true
        Me.nome.Width = 350
        '
        'documento
        '
        Me.documento.HeaderText = "Documento"
        Me.documento.Name = "documento"
        Me.documento.ReadOnly = true
        Me.documento.Width = 120
        '
        'frmCorrecaoNotas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(689, 465)
        Me.Controls.Add(Me.btncorrigir)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.dgvnfe)
        Me.Name = "frmCorrecaoNotas"
        Me.Text = "Correção de NFe"
        CType(Me.dgvnfe, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents dgvnfe As System.Windows.Forms.DataGridView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btncorrigir As System.Windows.Forms.Button
    Friend WithEvents ck As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents idnota As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents codcliente As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents nome As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents documento As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
