<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEscanerBi
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdIniciarPistola = New System.Windows.Forms.Button()
        Me.cmdParar = New System.Windows.Forms.Button()
        Me.cmdConf = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtRaw = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dgvDatos = New System.Windows.Forms.DataGridView()
        Me.ColCampo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colValor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.txtDatosCed = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblEstado = New System.Windows.Forms.Label()
        CType(Me.dgvDatos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdIniciarPistola
        '
        Me.cmdIniciarPistola.Location = New System.Drawing.Point(12, 12)
        Me.cmdIniciarPistola.Name = "cmdIniciarPistola"
        Me.cmdIniciarPistola.Size = New System.Drawing.Size(124, 43)
        Me.cmdIniciarPistola.TabIndex = 0
        Me.cmdIniciarPistola.Text = "Iniciar Recepcion"
        Me.cmdIniciarPistola.UseVisualStyleBackColor = True
        '
        'cmdParar
        '
        Me.cmdParar.Location = New System.Drawing.Point(183, 12)
        Me.cmdParar.Name = "cmdParar"
        Me.cmdParar.Size = New System.Drawing.Size(124, 43)
        Me.cmdParar.TabIndex = 1
        Me.cmdParar.Text = "Parar Recepcion"
        Me.cmdParar.UseVisualStyleBackColor = True
        '
        'cmdConf
        '
        Me.cmdConf.Location = New System.Drawing.Point(354, 12)
        Me.cmdConf.Name = "cmdConf"
        Me.cmdConf.Size = New System.Drawing.Size(124, 43)
        Me.cmdConf.TabIndex = 2
        Me.cmdConf.Text = "Configurar"
        Me.cmdConf.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(20, 84)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(115, 19)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Contenido RAW"
        '
        'txtRaw
        '
        Me.txtRaw.Location = New System.Drawing.Point(20, 106)
        Me.txtRaw.Multiline = True
        Me.txtRaw.Name = "txtRaw"
        Me.txtRaw.Size = New System.Drawing.Size(464, 247)
        Me.txtRaw.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(513, 86)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(170, 19)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Datos Cedula separados"
        '
        'dgvDatos
        '
        Me.dgvDatos.AllowUserToAddRows = False
        Me.dgvDatos.AllowUserToDeleteRows = False
        Me.dgvDatos.AllowUserToOrderColumns = True
        Me.dgvDatos.AllowUserToResizeColumns = False
        Me.dgvDatos.AllowUserToResizeRows = False
        Me.dgvDatos.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.dgvDatos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDatos.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColCampo, Me.colValor})
        Me.dgvDatos.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvDatos.Location = New System.Drawing.Point(513, 108)
        Me.dgvDatos.Name = "dgvDatos"
        Me.dgvDatos.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvDatos.Size = New System.Drawing.Size(458, 529)
        Me.dgvDatos.TabIndex = 6
        '
        'ColCampo
        '
        Me.ColCampo.HeaderText = "Campo"
        Me.ColCampo.Name = "ColCampo"
        Me.ColCampo.Width = 71
        '
        'colValor
        '
        Me.colValor.HeaderText = "Valor"
        Me.colValor.Name = "colValor"
        Me.colValor.Width = 58
        '
        'txtDatosCed
        '
        Me.txtDatosCed.Location = New System.Drawing.Point(20, 390)
        Me.txtDatosCed.Multiline = True
        Me.txtDatosCed.Name = "txtDatosCed"
        Me.txtDatosCed.Size = New System.Drawing.Size(464, 247)
        Me.txtDatosCed.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label3.Location = New System.Drawing.Point(20, 368)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(141, 19)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Datos Cedula String"
        '
        'lblEstado
        '
        Me.lblEstado.BackColor = System.Drawing.Color.White
        Me.lblEstado.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblEstado.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblEstado.Location = New System.Drawing.Point(513, 12)
        Me.lblEstado.Name = "lblEstado"
        Me.lblEstado.Size = New System.Drawing.Size(458, 43)
        Me.lblEstado.TabIndex = 9
        Me.lblEstado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmEscanerBi
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(983, 655)
        Me.Controls.Add(Me.lblEstado)
        Me.Controls.Add(Me.txtDatosCed)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.dgvDatos)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtRaw)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdConf)
        Me.Controls.Add(Me.cmdParar)
        Me.Controls.Add(Me.cmdIniciarPistola)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEscanerBi"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Prueba Pistola Bidimensional"
        CType(Me.dgvDatos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdIniciarPistola As Button
    Friend WithEvents cmdParar As Button
    Friend WithEvents cmdConf As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents txtRaw As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents dgvDatos As DataGridView
    Friend WithEvents ColCampo As DataGridViewTextBoxColumn
    Friend WithEvents colValor As DataGridViewTextBoxColumn
    Friend WithEvents txtDatosCed As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents lblEstado As Label
End Class
