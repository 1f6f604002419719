<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.BtnAutomatico = New System.Windows.Forms.Button()
        Me.BtnDetener = New System.Windows.Forms.Button()
        Me.BtnCargarDeXml = New System.Windows.Forms.Button()
        Me.CBIniciarAutomaticamete = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(13, 13)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Cargar"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox1.Location = New System.Drawing.Point(13, 43)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox1.Size = New System.Drawing.Size(501, 200)
        Me.TextBox1.TabIndex = 1
        '
        'Timer1
        '
        Me.Timer1.Interval = 30000
        '
        'BtnAutomatico
        '
        Me.BtnAutomatico.Location = New System.Drawing.Point(94, 14)
        Me.BtnAutomatico.Name = "BtnAutomatico"
        Me.BtnAutomatico.Size = New System.Drawing.Size(111, 23)
        Me.BtnAutomatico.TabIndex = 2
        Me.BtnAutomatico.Text = "Iniciar Automatico"
        Me.BtnAutomatico.UseVisualStyleBackColor = True
        '
        'BtnDetener
        '
        Me.BtnDetener.Location = New System.Drawing.Point(94, 14)
        Me.BtnDetener.Name = "BtnDetener"
        Me.BtnDetener.Size = New System.Drawing.Size(111, 23)
        Me.BtnDetener.TabIndex = 3
        Me.BtnDetener.Text = "Parar Automatico"
        Me.BtnDetener.UseVisualStyleBackColor = True
        Me.BtnDetener.Visible = False
        '
        'BtnCargarDeXml
        '
        Me.BtnCargarDeXml.Location = New System.Drawing.Point(211, 14)
        Me.BtnCargarDeXml.Name = "BtnCargarDeXml"
        Me.BtnCargarDeXml.Size = New System.Drawing.Size(162, 23)
        Me.BtnCargarDeXml.TabIndex = 4
        Me.BtnCargarDeXml.Text = "Cargar desde Archivo XML"
        Me.BtnCargarDeXml.UseVisualStyleBackColor = True
        '
        'CBIniciarAutomaticamete
        '
        Me.CBIniciarAutomaticamete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CBIniciarAutomaticamete.AutoSize = True
        Me.CBIniciarAutomaticamete.Location = New System.Drawing.Point(13, 250)
        Me.CBIniciarAutomaticamete.Name = "CBIniciarAutomaticamete"
        Me.CBIniciarAutomaticamete.Size = New System.Drawing.Size(139, 17)
        Me.CBIniciarAutomaticamete.TabIndex = 5
        Me.CBIniciarAutomaticamete.Text = "Iniciar Automaticamente"
        Me.CBIniciarAutomaticamete.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(526, 275)
        Me.Controls.Add(Me.CBIniciarAutomaticamete)
        Me.Controls.Add(Me.BtnCargarDeXml)
        Me.Controls.Add(Me.BtnDetener)
        Me.Controls.Add(Me.BtnAutomatico)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Button1)
        Me.Name = "Form1"
        Me.Text = "Descarga Automatica de OCC Ixlero"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents BtnAutomatico As System.Windows.Forms.Button
    Friend WithEvents BtnDetener As System.Windows.Forms.Button
    Friend WithEvents BtnCargarDeXml As System.Windows.Forms.Button
    Friend WithEvents CBIniciarAutomaticamete As System.Windows.Forms.CheckBox

End Class
