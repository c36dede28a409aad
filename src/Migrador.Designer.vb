<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Migrador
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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblServidor = New System.Windows.Forms.Label()
        Me.TxtServidor = New System.Windows.Forms.TextBox()
        Me.LblBaseDatos = New System.Windows.Forms.Label()
        Me.TxtBaseDatos = New System.Windows.Forms.TextBox()
        Me.LblUsuario = New System.Windows.Forms.Label()
        Me.TxtUsuario = New System.Windows.Forms.TextBox()
        Me.LblClave = New System.Windows.Forms.Label()
        Me.TxtClave = New System.Windows.Forms.TextBox()
        Me.LblTabla = New System.Windows.Forms.Label()
        Me.CboTabla = New System.Windows.Forms.ComboBox()
        Me.LblArchivo = New System.Windows.Forms.Label()
        Me.TxtArchivo = New System.Windows.Forms.TextBox()
        Me.BtnArchivo = New System.Windows.Forms.Button()
        Me.BtnMigrar = New System.Windows.Forms.Button()
        Me.PrgMigracion = New System.Windows.Forms.ProgressBar()
        Me.DlgArchivo = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'LblServidor
        '
        Me.LblServidor.AutoSize = True
        Me.LblServidor.Location = New System.Drawing.Point(12, 15)
        Me.LblServidor.Name = "LblServidor"
        Me.LblServidor.Text = "Servidor"
        '
        'TxtServidor
        '
        Me.TxtServidor.Location = New System.Drawing.Point(110, 12)
        Me.TxtServidor.Name = "TxtServidor"
        Me.TxtServidor.Size = New System.Drawing.Size(260, 20)
        Me.TxtServidor.TabIndex = 0
        '
        'LblBaseDatos
        '
        Me.LblBaseDatos.AutoSize = True
        Me.LblBaseDatos.Location = New System.Drawing.Point(12, 41)
        Me.LblBaseDatos.Name = "LblBaseDatos"
        Me.LblBaseDatos.Text = "Base de Datos"
        '
        'TxtBaseDatos
        '
        Me.TxtBaseDatos.Location = New System.Drawing.Point(110, 38)
        Me.TxtBaseDatos.Name = "TxtBaseDatos"
        Me.TxtBaseDatos.Size = New System.Drawing.Size(260, 20)
        Me.TxtBaseDatos.TabIndex = 1
        '
        'LblUsuario
        '
        Me.LblUsuario.AutoSize = True
        Me.LblUsuario.Location = New System.Drawing.Point(12, 67)
        Me.LblUsuario.Name = "LblUsuario"
        Me.LblUsuario.Text = "Usuario"
        '
        'TxtUsuario
        '
        Me.TxtUsuario.Location = New System.Drawing.Point(110, 64)
        Me.TxtUsuario.Name = "TxtUsuario"
        Me.TxtUsuario.Size = New System.Drawing.Size(260, 20)
        Me.TxtUsuario.TabIndex = 2
        '
        'LblClave
        '
        Me.LblClave.AutoSize = True
        Me.LblClave.Location = New System.Drawing.Point(12, 93)
        Me.LblClave.Name = "LblClave"
        Me.LblClave.Text = "Clave"
        '
        'TxtClave
        '
        Me.TxtClave.Location = New System.Drawing.Point(110, 90)
        Me.TxtClave.Name = "TxtClave"
        Me.TxtClave.Size = New System.Drawing.Size(260, 20)
        Me.TxtClave.TabIndex = 3
        Me.TxtClave.UseSystemPasswordChar = True
        '
        'LblTabla
        '
        Me.LblTabla.AutoSize = True
        Me.LblTabla.Location = New System.Drawing.Point(12, 119)
        Me.LblTabla.Name = "LblTabla"
        Me.LblTabla.Text = "Tabla"
        '
        'CboTabla
        '
        Me.CboTabla.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboTabla.Location = New System.Drawing.Point(110, 116)
        Me.CboTabla.Name = "CboTabla"
        Me.CboTabla.Size = New System.Drawing.Size(260, 21)
        Me.CboTabla.TabIndex = 4
        '
        'LblArchivo
        '
        Me.LblArchivo.AutoSize = True
        Me.LblArchivo.Location = New System.Drawing.Point(12, 146)
        Me.LblArchivo.Name = "LblArchivo"
        Me.LblArchivo.Text = "Archivo"
        '
        'TxtArchivo
        '
        Me.TxtArchivo.Location = New System.Drawing.Point(110, 143)
        Me.TxtArchivo.Name = "TxtArchivo"
        Me.TxtArchivo.Size = New System.Drawing.Size(224, 20)
        Me.TxtArchivo.TabIndex = 5
        '
        'BtnArchivo
        '
        Me.BtnArchivo.Location = New System.Drawing.Point(340, 141)
        Me.BtnArchivo.Name = "BtnArchivo"
        Me.BtnArchivo.Size = New System.Drawing.Size(30, 23)
        Me.BtnArchivo.TabIndex = 6
        Me.BtnArchivo.Text = "..."
        '
        'BtnMigrar
        '
        Me.BtnMigrar.Location = New System.Drawing.Point(295, 172)
        Me.BtnMigrar.Name = "BtnMigrar"
        Me.BtnMigrar.Size = New System.Drawing.Size(75, 23)
        Me.BtnMigrar.TabIndex = 7
        Me.BtnMigrar.Text = "Migrar"
        '
        'PrgMigracion
        '
        Me.PrgMigracion.Location = New System.Drawing.Point(12, 204)
        Me.PrgMigracion.Name = "PrgMigracion"
        Me.PrgMigracion.Size = New System.Drawing.Size(358, 20)
        Me.PrgMigracion.Step = 1
        '
        'Migrador
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 236)
        Me.Controls.Add(Me.LblServidor)
        Me.Controls.Add(Me.TxtServidor)
        Me.Controls.Add(Me.LblBaseDatos)
        Me.Controls.Add(Me.TxtBaseDatos)
        Me.Controls.Add(Me.LblUsuario)
        Me.Controls.Add(Me.TxtUsuario)
        Me.Controls.Add(Me.LblClave)
        Me.Controls.Add(Me.TxtClave)
        Me.Controls.Add(Me.LblTabla)
        Me.Controls.Add(Me.CboTabla)
        Me.Controls.Add(Me.LblArchivo)
        Me.Controls.Add(Me.TxtArchivo)
        Me.Controls.Add(Me.BtnArchivo)
        Me.Controls.Add(Me.BtnMigrar)
        Me.Controls.Add(Me.PrgMigracion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "Migrador"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Migrador"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LblServidor As System.Windows.Forms.Label
    Friend WithEvents TxtServidor As System.Windows.Forms.TextBox
    Friend WithEvents LblBaseDatos As System.Windows.Forms.Label
    Friend WithEvents TxtBaseDatos As System.Windows.Forms.TextBox
    Friend WithEvents LblUsuario As System.Windows.Forms.Label
    Friend WithEvents TxtUsuario As System.Windows.Forms.TextBox
    Friend WithEvents LblClave As System.Windows.Forms.Label
    Friend WithEvents TxtClave As System.Windows.Forms.TextBox
    Friend WithEvents LblTabla As System.Windows.Forms.Label
    Friend WithEvents CboTabla As System.Windows.Forms.ComboBox
    Friend WithEvents LblArchivo As System.Windows.Forms.Label
    Friend WithEvents TxtArchivo As System.Windows.Forms.TextBox
    Friend WithEvents BtnArchivo As System.Windows.Forms.Button
    Friend WithEvents BtnMigrar As System.Windows.Forms.Button
    Friend WithEvents PrgMigracion As System.Windows.Forms.ProgressBar
    Friend WithEvents DlgArchivo As System.Windows.Forms.OpenFileDialog
End Class
