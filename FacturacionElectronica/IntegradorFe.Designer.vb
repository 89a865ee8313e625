<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IntegradorFe
    Inherits MetroFramework.Forms.MetroForm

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
        Me.components = New System.ComponentModel.Container()
        Me.btniniciarprocesos = New MetroFramework.Controls.MetroButton()
        Me.btndetenerprocesos = New MetroFramework.Controls.MetroButton()
        Me.MetroLabel1 = New MetroFramework.Controls.MetroLabel()
        Me.LOGENVIO = New System.Windows.Forms.TextBox()
        Me.LOGCONSULTA = New System.Windows.Forms.TextBox()
        Me.MetroLabel2 = New MetroFramework.Controls.MetroLabel()
        Me.btnlimpiarenvio = New System.Windows.Forms.Button()
        Me.btnlimpiarconsulta = New System.Windows.Forms.Button()
        Me.TimerProceso = New System.Windows.Forms.Timer(Me.components)
        Me.lblintervalo = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblcontador = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btniniciarprocesos
        '
        Me.btniniciarprocesos.Location = New System.Drawing.Point(539, 74)
        Me.btniniciarprocesos.Name = "btniniciarprocesos"
        Me.btniniciarprocesos.Size = New System.Drawing.Size(106, 31)
        Me.btniniciarprocesos.Style = MetroFramework.MetroColorStyle.Blue
        Me.btniniciarprocesos.TabIndex = 0
        Me.btniniciarprocesos.Text = "Iniciar Proceso"
        '
        'btndetenerprocesos
        '
        Me.btndetenerprocesos.Location = New System.Drawing.Point(665, 74)
        Me.btndetenerprocesos.Name = "btndetenerprocesos"
        Me.btndetenerprocesos.Size = New System.Drawing.Size(105, 31)
        Me.btndetenerprocesos.Style = MetroFramework.MetroColorStyle.Blue
        Me.btndetenerprocesos.TabIndex = 1
        Me.btndetenerprocesos.Text = "Detener Proceso"
        '
        'MetroLabel1
        '
        Me.MetroLabel1.AutoSize = True
        Me.MetroLabel1.FontSize = MetroFramework.MetroLabelSize.Tall
        Me.MetroLabel1.Location = New System.Drawing.Point(23, 126)
        Me.MetroLabel1.Name = "MetroLabel1"
        Me.MetroLabel1.Size = New System.Drawing.Size(251, 25)
        Me.MetroLabel1.TabIndex = 2
        Me.MetroLabel1.Text = "Log de Envío de Comprobantes"
        Me.MetroLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LOGENVIO
        '
        Me.LOGENVIO.Location = New System.Drawing.Point(23, 164)
        Me.LOGENVIO.Multiline = True
        Me.LOGENVIO.Name = "LOGENVIO"
        Me.LOGENVIO.ReadOnly = True
        Me.LOGENVIO.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.LOGENVIO.Size = New System.Drawing.Size(362, 300)
        Me.LOGENVIO.TabIndex = 3
        '
        'LOGCONSULTA
        '
        Me.LOGCONSULTA.Location = New System.Drawing.Point(409, 164)
        Me.LOGCONSULTA.Multiline = True
        Me.LOGCONSULTA.Name = "LOGCONSULTA"
        Me.LOGCONSULTA.ReadOnly = True
        Me.LOGCONSULTA.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.LOGCONSULTA.Size = New System.Drawing.Size(362, 300)
        Me.LOGCONSULTA.TabIndex = 5
        '
        'MetroLabel2
        '
        Me.MetroLabel2.AutoSize = True
        Me.MetroLabel2.FontSize = MetroFramework.MetroLabelSize.Tall
        Me.MetroLabel2.Location = New System.Drawing.Point(409, 124)
        Me.MetroLabel2.Name = "MetroLabel2"
        Me.MetroLabel2.Size = New System.Drawing.Size(276, 25)
        Me.MetroLabel2.TabIndex = 4
        Me.MetroLabel2.Text = "Log de Consulta de Comprobantes"
        Me.MetroLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnlimpiarenvio
        '
        Me.btnlimpiarenvio.Font = New System.Drawing.Font("Trebuchet MS", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnlimpiarenvio.Location = New System.Drawing.Point(321, 126)
        Me.btnlimpiarenvio.Name = "btnlimpiarenvio"
        Me.btnlimpiarenvio.Size = New System.Drawing.Size(64, 25)
        Me.btnlimpiarenvio.TabIndex = 6
        Me.btnlimpiarenvio.Text = "Limpiar"
        Me.btnlimpiarenvio.UseVisualStyleBackColor = True
        '
        'btnlimpiarconsulta
        '
        Me.btnlimpiarconsulta.Font = New System.Drawing.Font("Trebuchet MS", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnlimpiarconsulta.Location = New System.Drawing.Point(707, 126)
        Me.btnlimpiarconsulta.Name = "btnlimpiarconsulta"
        Me.btnlimpiarconsulta.Size = New System.Drawing.Size(64, 25)
        Me.btnlimpiarconsulta.TabIndex = 7
        Me.btnlimpiarconsulta.Text = "Limpiar"
        Me.btnlimpiarconsulta.UseVisualStyleBackColor = True
        '
        'TimerProceso
        '
        Me.TimerProceso.Interval = 1000
        '
        'lblintervalo
        '
        Me.lblintervalo.AutoSize = True
        Me.lblintervalo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblintervalo.Location = New System.Drawing.Point(23, 60)
        Me.lblintervalo.Name = "lblintervalo"
        Me.lblintervalo.Size = New System.Drawing.Size(215, 20)
        Me.lblintervalo.TabIndex = 8
        Me.lblintervalo.Text = "Intérvalo entre Procesos: "
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Blue
        Me.Label1.Location = New System.Drawing.Point(23, 85)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(301, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Para modificar el intérvalo se debe abrir el archivo appsettings "
        '
        'lblcontador
        '
        Me.lblcontador.AutoSize = True
        Me.lblcontador.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblcontador.ForeColor = System.Drawing.Color.Red
        Me.lblcontador.Location = New System.Drawing.Point(609, 34)
        Me.lblcontador.Name = "lblcontador"
        Me.lblcontador.Size = New System.Drawing.Size(104, 20)
        Me.lblcontador.TabIndex = 10
        Me.lblcontador.Text = "10 Segundos"
        '
        'IntegradorFe
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(793, 487)
        Me.Controls.Add(Me.lblcontador)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblintervalo)
        Me.Controls.Add(Me.btnlimpiarconsulta)
        Me.Controls.Add(Me.btnlimpiarenvio)
        Me.Controls.Add(Me.LOGCONSULTA)
        Me.Controls.Add(Me.MetroLabel2)
        Me.Controls.Add(Me.LOGENVIO)
        Me.Controls.Add(Me.MetroLabel1)
        Me.Controls.Add(Me.btndetenerprocesos)
        Me.Controls.Add(Me.btniniciarprocesos)
        Me.MaximizeBox = False
        Me.Name = "IntegradorFe"
        Me.Style = MetroFramework.MetroColorStyle.Blue
        Me.Text = "Envío Automático de Comprobantes Electrónicos"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btniniciarprocesos As MetroFramework.Controls.MetroButton
    Friend WithEvents btndetenerprocesos As MetroFramework.Controls.MetroButton
    Friend WithEvents MetroLabel1 As MetroFramework.Controls.MetroLabel
    Friend WithEvents LOGENVIO As System.Windows.Forms.TextBox
    Friend WithEvents LOGCONSULTA As System.Windows.Forms.TextBox
    Friend WithEvents MetroLabel2 As MetroFramework.Controls.MetroLabel
    Friend WithEvents btnlimpiarenvio As Button
    Friend WithEvents btnlimpiarconsulta As Button
    Friend WithEvents TimerProceso As Timer
    Friend WithEvents lblintervalo As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents lblcontador As Label
End Class
