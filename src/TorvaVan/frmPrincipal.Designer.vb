<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPrincipal
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.cmdPad = New System.Windows.Forms.Button()
        Me.cmdEscanerBi = New System.Windows.Forms.Button()
        Me.cmdHuellero = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdPad
        '
        Me.cmdPad.Location = New System.Drawing.Point(13, 14)
        Me.cmdPad.Name = "cmdPad"
        Me.cmdPad.Size = New System.Drawing.Size(172, 43)
        Me.cmdPad.TabIndex = 0
        Me.cmdPad.Text = "Probar Pad"
        Me.cmdPad.UseVisualStyleBackColor = True
        '
        'cmdEscanerBi
        '
        Me.cmdEscanerBi.Location = New System.Drawing.Point(13, 85)
        Me.cmdEscanerBi.Name = "cmdEscanerBi"
        Me.cmdEscanerBi.Size = New System.Drawing.Size(172, 43)
        Me.cmdEscanerBi.TabIndex = 1
        Me.cmdEscanerBi.Text = "Probar Escanner Bi"
        Me.cmdEscanerBi.UseVisualStyleBackColor = True
        '
        'cmdHuellero
        '
        Me.cmdHuellero.Location = New System.Drawing.Point(13, 171)
        Me.cmdHuellero.Name = "cmdHuellero"
        Me.cmdHuellero.Size = New System.Drawing.Size(172, 43)
        Me.cmdHuellero.TabIndex = 2
        Me.cmdHuellero.Text = "Probar Huellero"
        Me.cmdHuellero.UseVisualStyleBackColor = True
        '
        'frmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(465, 359)
        Me.Controls.Add(Me.cmdHuellero)
        Me.Controls.Add(Me.cmdEscanerBi)
        Me.Controls.Add(Me.cmdPad)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Prueba de Componente RUNT"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdPruebaError As Button
    Friend WithEvents cmdPad As Button
    Friend WithEvents cmdEscanerBi As Button
    Friend WithEvents cmdHuellero As Button
End Class
