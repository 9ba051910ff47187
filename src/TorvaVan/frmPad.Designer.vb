<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPad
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
        cmdCancelar = New Button()
        lblMsg = New Label()
        cmdATDP = New Button()
        cmdPadsCx = New Button()
        picFirma = New PictureBox()
        cmdGetFirma = New Button()
        CType(picFirma, ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        ' 
        ' cmdCancelar
        ' 
        cmdCancelar.Location = New Point(342, 228)
        cmdCancelar.Name = "cmdCancelar"
        cmdCancelar.Size = New Size(106, 23)
        cmdCancelar.TabIndex = 12
        cmdCancelar.Text = "Cancelar"
        cmdCancelar.UseVisualStyleBackColor = True
        ' 
        ' lblMsg
        ' 
        lblMsg.Font = New Drawing.Font("Segoe UI", 12F, FontStyle.Bold)
        lblMsg.Location = New Point(12, 284)
        lblMsg.Name = "lblMsg"
        lblMsg.Size = New Size(320, 21)
        lblMsg.TabIndex = 11
        lblMsg.Text = "Mensajes"
        lblMsg.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' cmdATDP
        ' 
        cmdATDP.Location = New Point(342, 156)
        cmdATDP.Name = "cmdATDP"
        cmdATDP.Size = New Size(106, 23)
        cmdATDP.TabIndex = 10
        cmdATDP.Text = "ATDP"
        cmdATDP.UseVisualStyleBackColor = True
        ' 
        ' cmdPadsCx
        ' 
        cmdPadsCx.Location = New Point(342, 84)
        cmdPadsCx.Name = "cmdPadsCx"
        cmdPadsCx.Size = New Size(106, 23)
        cmdPadsCx.TabIndex = 9
        cmdPadsCx.Text = "Pads Conectados"
        cmdPadsCx.UseVisualStyleBackColor = True
        ' 
        ' picFirma
        ' 
        picFirma.BackColor = Color.White
        picFirma.BorderStyle = BorderStyle.FixedSingle
        picFirma.Location = New Point(12, 12)
        picFirma.Name = "picFirma"
        picFirma.Size = New Size(320, 240)
        picFirma.TabIndex = 8
        picFirma.TabStop = False
        ' 
        ' cmdGetFirma
        ' 
        cmdGetFirma.Location = New Point(342, 12)
        cmdGetFirma.Name = "cmdGetFirma"
        cmdGetFirma.Size = New Size(106, 23)
        cmdGetFirma.TabIndex = 7
        cmdGetFirma.Text = "Prueba Firma"
        cmdGetFirma.UseVisualStyleBackColor = True
        ' 
        ' frmPad
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(460, 325)
        Controls.Add(cmdCancelar)
        Controls.Add(lblMsg)
        Controls.Add(cmdATDP)
        Controls.Add(cmdPadsCx)
        Controls.Add(picFirma)
        Controls.Add(cmdGetFirma)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmPad"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Prueba PAD Runt"
        CType(picFirma, ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents cmdCancelar As Button
    Friend WithEvents lblMsg As Label
    Friend WithEvents cmdATDP As Button
    Friend WithEvents cmdPadsCx As Button
    Friend WithEvents picFirma As PictureBox
    Friend WithEvents cmdGetFirma As Button
End Class
