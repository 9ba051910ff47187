<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMatHuella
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
        HomMatricula = New HomRuntHuNeuro.HomMatricula()
        Me.SuspendLayout()
        ' 
        ' HomMatricula
        ' 
        HomMatricula.HabilitarNovedades = False
        HomMatricula.Location = New Point(12, 12)
        HomMatricula.Name = "HomMatricula"
        HomMatricula.Size = New Size(588, 352)
        HomMatricula.TabIndex = 0
        HomMatricula.TextoInicialToma = Nothing
        ' 
        ' frmMatHuella
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(622, 374)
        Controls.Add(HomMatricula)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmMatHuella"
        StartPosition = FormStartPosition.CenterScreen
        Text = "frmMatHuella"
        ResumeLayout(False)
    End Sub

    Friend WithEvents HomMatricula As HomRuntHuNeuro.HomMatricula
End Class
