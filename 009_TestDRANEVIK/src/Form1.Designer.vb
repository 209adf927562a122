<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.BtnAgenda = New System.Windows.Forms.Button()
        Me.Button28 = New System.Windows.Forms.Button()
        Me.Button27 = New System.Windows.Forms.Button()
        Me.Button26 = New System.Windows.Forms.Button()
        Me.Button25 = New System.Windows.Forms.Button()
        Me.Button23 = New System.Windows.Forms.Button()
        Me.Button22 = New System.Windows.Forms.Button()
        Me.Button21 = New System.Windows.Forms.Button()
        Me.Button20 = New System.Windows.Forms.Button()
        Me.Button19 = New System.Windows.Forms.Button()
        Me.Button18 = New System.Windows.Forms.Button()
        Me.Button17 = New System.Windows.Forms.Button()
        Me.Button16 = New System.Windows.Forms.Button()
        Me.Button15 = New System.Windows.Forms.Button()
        Me.Button14 = New System.Windows.Forms.Button()
        Me.Button13 = New System.Windows.Forms.Button()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'BtnAgenda
        '
        Me.BtnAgenda.Location = New System.Drawing.Point(618, 554)
        Me.BtnAgenda.Name = "BtnAgenda"
        Me.BtnAgenda.Size = New System.Drawing.Size(182, 44)
        Me.BtnAgenda.TabIndex = 59
        Me.BtnAgenda.Text = "Agenda"
        Me.BtnAgenda.UseVisualStyleBackColor = True
        '
        'Button28
        '
        Me.Button28.Location = New System.Drawing.Point(28, 173)
        Me.Button28.Name = "Button28"
        Me.Button28.Size = New System.Drawing.Size(184, 44)
        Me.Button28.TabIndex = 58
        Me.Button28.Text = "TX1 (Diario Norte)"
        Me.Button28.UseVisualStyleBackColor = True
        '
        'Button27
        '
        Me.Button27.Location = New System.Drawing.Point(618, 491)
        Me.Button27.Name = "Button27"
        Me.Button27.Size = New System.Drawing.Size(182, 44)
        Me.Button27.TabIndex = 57
        Me.Button27.Text = "CCO"
        Me.Button27.UseVisualStyleBackColor = True
        '
        'Button26
        '
        Me.Button26.Location = New System.Drawing.Point(326, 239)
        Me.Button26.Name = "Button26"
        Me.Button26.Size = New System.Drawing.Size(82, 44)
        Me.Button26.TabIndex = 56
        Me.Button26.Text = "PRF"
        Me.Button26.UseVisualStyleBackColor = True
        '
        'Button25
        '
        Me.Button25.Location = New System.Drawing.Point(30, 356)
        Me.Button25.Name = "Button25"
        Me.Button25.Size = New System.Drawing.Size(184, 38)
        Me.Button25.TabIndex = 55
        Me.Button25.Text = " CSF Ciclismo. Todos las Jornadas de una Competición."
        Me.Button25.UseVisualStyleBackColor = True
        '
        'Button23
        '
        Me.Button23.Location = New System.Drawing.Point(30, 554)
        Me.Button23.Name = "Button23"
        Me.Button23.Size = New System.Drawing.Size(184, 44)
        Me.Button23.TabIndex = 53
        Me.Button23.Text = "DCF y OCF ( 1 tabla)"
        Me.Button23.UseVisualStyleBackColor = True
        '
        'Button22
        '
        Me.Button22.Location = New System.Drawing.Point(30, 476)
        Me.Button22.Name = "Button22"
        Me.Button22.Size = New System.Drawing.Size(184, 44)
        Me.Button22.TabIndex = 52
        Me.Button22.Text = "DCF y OCF"
        Me.Button22.UseVisualStyleBackColor = True
        '
        'Button21
        '
        Me.Button21.Location = New System.Drawing.Point(124, 98)
        Me.Button21.Name = "Button21"
        Me.Button21.Size = New System.Drawing.Size(90, 44)
        Me.Button21.TabIndex = 51
        Me.Button21.Text = "CMJ"
        Me.Button21.UseVisualStyleBackColor = True
        '
        'Button20
        '
        Me.Button20.Location = New System.Drawing.Point(423, 100)
        Me.Button20.Name = "Button20"
        Me.Button20.Size = New System.Drawing.Size(76, 44)
        Me.Button20.TabIndex = 50
        Me.Button20.Text = "U01"
        Me.Button20.UseVisualStyleBackColor = True
        '
        'Button19
        '
        Me.Button19.Location = New System.Drawing.Point(618, 430)
        Me.Button19.Name = "Button19"
        Me.Button19.Size = New System.Drawing.Size(182, 44)
        Me.Button19.TabIndex = 49
        Me.Button19.Text = "TC1"
        Me.Button19.UseVisualStyleBackColor = True
        '
        'Button18
        '
        Me.Button18.Location = New System.Drawing.Point(618, 369)
        Me.Button18.Name = "Button18"
        Me.Button18.Size = New System.Drawing.Size(182, 44)
        Me.Button18.TabIndex = 48
        Me.Button18.Text = "TCM"
        Me.Button18.UseVisualStyleBackColor = True
        '
        'Button17
        '
        Me.Button17.Location = New System.Drawing.Point(332, 369)
        Me.Button17.Name = "Button17"
        Me.Button17.Size = New System.Drawing.Size(167, 44)
        Me.Button17.TabIndex = 47
        Me.Button17.Text = "POB (bc, bm, tenis)"
        Me.Button17.UseVisualStyleBackColor = True
        '
        'Button16
        '
        Me.Button16.Location = New System.Drawing.Point(332, 306)
        Me.Button16.Name = "Button16"
        Me.Button16.Size = New System.Drawing.Size(167, 44)
        Me.Button16.TabIndex = 46
        Me.Button16.Text = "POP"
        Me.Button16.UseVisualStyleBackColor = True
        '
        'Button15
        '
        Me.Button15.Location = New System.Drawing.Point(618, 306)
        Me.Button15.Name = "Button15"
        Me.Button15.Size = New System.Drawing.Size(182, 44)
        Me.Button15.TabIndex = 45
        Me.Button15.Text = "CR3 (TENIS)"
        Me.Button15.UseVisualStyleBackColor = True
        '
        'Button14
        '
        Me.Button14.Location = New System.Drawing.Point(417, 241)
        Me.Button14.Name = "Button14"
        Me.Button14.Size = New System.Drawing.Size(82, 44)
        Me.Button14.TabIndex = 44
        Me.Button14.Text = "PRF (MOTOR Y CICLISMO)"
        Me.Button14.UseVisualStyleBackColor = True
        '
        'Button13
        '
        Me.Button13.Location = New System.Drawing.Point(30, 419)
        Me.Button13.Name = "Button13"
        Me.Button13.Size = New System.Drawing.Size(184, 44)
        Me.Button13.TabIndex = 43
        Me.Button13.Text = "DCO - Tenis"
        Me.Button13.UseVisualStyleBackColor = True
        '
        'Button12
        '
        Me.Button12.Location = New System.Drawing.Point(30, 306)
        Me.Button12.Name = "Button12"
        Me.Button12.Size = New System.Drawing.Size(184, 44)
        Me.Button12.TabIndex = 42
        Me.Button12.Text = "CSF"
        Me.Button12.UseVisualStyleBackColor = True
        '
        'Button11
        '
        Me.Button11.Location = New System.Drawing.Point(28, 239)
        Me.Button11.Name = "Button11"
        Me.Button11.Size = New System.Drawing.Size(184, 44)
        Me.Button11.TabIndex = 41
        Me.Button11.Text = "CNC"
        Me.Button11.UseVisualStyleBackColor = True
        '
        'Button10
        '
        Me.Button10.Location = New System.Drawing.Point(332, 173)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(167, 44)
        Me.Button10.TabIndex = 40
        Me.Button10.Text = "DCG"
        Me.Button10.UseVisualStyleBackColor = True
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(618, 222)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(182, 44)
        Me.Button9.TabIndex = 39
        Me.Button9.Text = "QUJ - Quiniela 1 jornada"
        Me.Button9.UseVisualStyleBackColor = True
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(618, 151)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(182, 44)
        Me.Button8.TabIndex = 38
        Me.Button8.Text = "QUC - Quiniela completa"
        Me.Button8.UseVisualStyleBackColor = True
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(618, 87)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(182, 44)
        Me.Button7.TabIndex = 37
        Me.Button7.Text = "Actualizar Quiniela"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(332, 100)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(76, 44)
        Me.Button6.TabIndex = 36
        Me.Button6.Text = "ALI"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(332, 24)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(167, 44)
        Me.Button5.TabIndex = 35
        Me.Button5.Text = "CRR"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(332, 419)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(167, 44)
        Me.Button4.TabIndex = 34
        Me.Button4.Text = "PB3 (Fichas Baloncesto, Balonmano)"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(25, 22)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(187, 49)
        Me.Button3.TabIndex = 33
        Me.Button3.Text = "TPA y TV's"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(618, 22)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(182, 37)
        Me.Button2.TabIndex = 32
        Me.Button2.Text = "Descargar una página"
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(28, 98)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(90, 44)
        Me.Button1.TabIndex = 31
        Me.Button1.Text = "CMP"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(848, 643)
        Me.Controls.Add(Me.BtnAgenda)
        Me.Controls.Add(Me.Button28)
        Me.Controls.Add(Me.Button27)
        Me.Controls.Add(Me.Button26)
        Me.Controls.Add(Me.Button25)
        Me.Controls.Add(Me.Button23)
        Me.Controls.Add(Me.Button22)
        Me.Controls.Add(Me.Button21)
        Me.Controls.Add(Me.Button20)
        Me.Controls.Add(Me.Button19)
        Me.Controls.Add(Me.Button18)
        Me.Controls.Add(Me.Button17)
        Me.Controls.Add(Me.Button16)
        Me.Controls.Add(Me.Button15)
        Me.Controls.Add(Me.Button14)
        Me.Controls.Add(Me.Button13)
        Me.Controls.Add(Me.Button12)
        Me.Controls.Add(Me.Button11)
        Me.Controls.Add(Me.Button10)
        Me.Controls.Add(Me.Button9)
        Me.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnAgenda As System.Windows.Forms.Button
    Friend WithEvents Button28 As System.Windows.Forms.Button
    Friend WithEvents Button27 As System.Windows.Forms.Button
    Friend WithEvents Button26 As System.Windows.Forms.Button
    Friend WithEvents Button25 As System.Windows.Forms.Button
    Friend WithEvents Button23 As System.Windows.Forms.Button
    Friend WithEvents Button22 As System.Windows.Forms.Button
    Friend WithEvents Button21 As System.Windows.Forms.Button
    Friend WithEvents Button20 As System.Windows.Forms.Button
    Friend WithEvents Button19 As System.Windows.Forms.Button
    Friend WithEvents Button18 As System.Windows.Forms.Button
    Friend WithEvents Button17 As System.Windows.Forms.Button
    Friend WithEvents Button16 As System.Windows.Forms.Button
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As Button
End Class
