<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AggiornaProgra
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AggiornaProgra))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.nf1_c = New System.Windows.Forms.Label()
        Me.kb1_c = New System.Windows.Forms.Label()
        Me.Listb1 = New System.Windows.Forms.ListBox()
        Me.dolmen_c = New System.Windows.Forms.RadioButton()
        Me.omniais_c = New System.Windows.Forms.RadioButton()
        Me.betatest = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.diroot_c = New System.Windows.Forms.Label()
        Me.trovatomenu_c = New System.Windows.Forms.Label()
        Me.videocorso_c = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(12, 24)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(174, 37)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Controlla Aggiornamenti"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(192, 24)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(174, 37)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "Scarica Aggiornamenti"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(9, 105)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(128, 13)
        Me.Label10.TabIndex = 45
        Me.Label10.Text = "FILE DA AGGIORNARE :"
        '
        'nf1_c
        '
        Me.nf1_c.AutoSize = True
        Me.nf1_c.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nf1_c.Location = New System.Drawing.Point(9, 301)
        Me.nf1_c.Name = "nf1_c"
        Me.nf1_c.Size = New System.Drawing.Size(98, 14)
        Me.nf1_c.TabIndex = 44
        Me.nf1_c.Text = "Numero file :"
        '
        'kb1_c
        '
        Me.kb1_c.AutoSize = True
        Me.kb1_c.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.kb1_c.Location = New System.Drawing.Point(9, 314)
        Me.kb1_c.Name = "kb1_c"
        Me.kb1_c.Size = New System.Drawing.Size(91, 14)
        Me.kb1_c.TabIndex = 43
        Me.kb1_c.Text = "Dimensioni :"
        '
        'Listb1
        '
        Me.Listb1.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Listb1.FormattingEnabled = True
        Me.Listb1.ItemHeight = 14
        Me.Listb1.Location = New System.Drawing.Point(12, 128)
        Me.Listb1.Name = "Listb1"
        Me.Listb1.Size = New System.Drawing.Size(354, 130)
        Me.Listb1.TabIndex = 42
        '
        'dolmen_c
        '
        Me.dolmen_c.AutoSize = True
        Me.dolmen_c.Location = New System.Drawing.Point(300, 278)
        Me.dolmen_c.Name = "dolmen_c"
        Me.dolmen_c.Size = New System.Drawing.Size(83, 17)
        Me.dolmen_c.TabIndex = 46
        Me.dolmen_c.TabStop = True
        Me.dolmen_c.Text = "Dolmen Win"
        Me.dolmen_c.UseVisualStyleBackColor = True
        Me.dolmen_c.Visible = False
        '
        'omniais_c
        '
        Me.omniais_c.AutoSize = True
        Me.omniais_c.Location = New System.Drawing.Point(300, 301)
        Me.omniais_c.Name = "omniais_c"
        Me.omniais_c.Size = New System.Drawing.Size(66, 17)
        Me.omniais_c.TabIndex = 47
        Me.omniais_c.TabStop = True
        Me.omniais_c.Text = "omnia IS"
        Me.omniais_c.UseVisualStyleBackColor = True
        Me.omniais_c.Visible = False
        '
        'betatest
        '
        Me.betatest.AutoSize = True
        Me.betatest.ForeColor = System.Drawing.Color.Red
        Me.betatest.Location = New System.Drawing.Point(300, 7)
        Me.betatest.Name = "betatest"
        Me.betatest.Size = New System.Drawing.Size(66, 13)
        Me.betatest.TabIndex = 48
        Me.betatest.Text = "BETA TEST"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(192, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(193, 34)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "Prima di scaricare chiudere tutti i programmi"
        '
        'diroot_c
        '
        Me.diroot_c.AutoSize = True
        Me.diroot_c.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.diroot_c.Location = New System.Drawing.Point(12, 7)
        Me.diroot_c.Name = "diroot_c"
        Me.diroot_c.Size = New System.Drawing.Size(91, 14)
        Me.diroot_c.TabIndex = 50
        Me.diroot_c.Text = "c:\dolmen4_3"
        '
        'trovatomenu_c
        '
        Me.trovatomenu_c.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.trovatomenu_c.ForeColor = System.Drawing.Color.Red
        Me.trovatomenu_c.Location = New System.Drawing.Point(192, 100)
        Me.trovatomenu_c.Name = "trovatomenu_c"
        Me.trovatomenu_c.Size = New System.Drawing.Size(177, 24)
        Me.trovatomenu_c.TabIndex = 51
        Me.trovatomenu_c.Text = "(compreso il menu principale)"
        Me.trovatomenu_c.Visible = False
        '
        'videocorso_c
        '
        Me.videocorso_c.AutoSize = True
        Me.videocorso_c.Location = New System.Drawing.Point(15, 273)
        Me.videocorso_c.Name = "videocorso_c"
        Me.videocorso_c.Size = New System.Drawing.Size(281, 17)
        Me.videocorso_c.TabIndex = 52
        Me.videocorso_c.Text = "Includi VideoCorso (consigliato per connessioni veloci)"
        Me.videocorso_c.UseVisualStyleBackColor = True
        '
        'AggiornaProgra
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(385, 346)
        Me.Controls.Add(Me.videocorso_c)
        Me.Controls.Add(Me.trovatomenu_c)
        Me.Controls.Add(Me.diroot_c)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.betatest)
        Me.Controls.Add(Me.omniais_c)
        Me.Controls.Add(Me.dolmen_c)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.nf1_c)
        Me.Controls.Add(Me.kb1_c)
        Me.Controls.Add(Me.Listb1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "AggiornaProgra"
        Me.Text = "Aggiornamenti"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents nf1_c As System.Windows.Forms.Label
    Friend WithEvents kb1_c As System.Windows.Forms.Label
    Friend WithEvents Listb1 As System.Windows.Forms.ListBox
    Friend WithEvents dolmen_c As System.Windows.Forms.RadioButton
    Friend WithEvents omniais_c As System.Windows.Forms.RadioButton
    Friend WithEvents betatest As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents diroot_c As System.Windows.Forms.Label
    Friend WithEvents trovatomenu_c As System.Windows.Forms.Label
    Friend WithEvents videocorso_c As System.Windows.Forms.CheckBox

End Class
