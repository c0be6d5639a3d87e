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
    Friend WithEvents f_btLoad As System.Windows.Forms.Button
    Friend WithEvents f_lblSerial As System.Windows.Forms.Label
    Friend WithEvents f_lbDeviceSerial As System.Windows.Forms.Label
    Friend WithEvents f_lbFileSerial As System.Windows.Forms.Label
    Friend WithEvents f_lblFileSerial As System.Windows.Forms.Label
    Friend WithEvents f_bnReadKeyLok As System.Windows.Forms.Button
    Friend WithEvents f_btProgram As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.f_btLoad = New System.Windows.Forms.Button()
        Me.f_lblSerial = New System.Windows.Forms.Label()
        Me.f_lbDeviceSerial = New System.Windows.Forms.Label()
        Me.f_lbFileSerial = New System.Windows.Forms.Label()
        Me.f_lblFileSerial = New System.Windows.Forms.Label()
        Me.f_bnReadKeyLok = New System.Windows.Forms.Button()
        Me.f_btProgram = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'f_btLoad
        '
        Me.f_btLoad.Enabled = False
        Me.f_btLoad.Location = New System.Drawing.Point(215, 47)
        Me.f_btLoad.Name = "f_btLoad"
        Me.f_btLoad.Size = New System.Drawing.Size(103, 23)
        Me.f_btLoad.TabIndex = 5
        Me.f_btLoad.Text = "Load File"
        Me.f_btLoad.UseVisualStyleBackColor = True
        '
        'f_lblSerial
        '
        Me.f_lblSerial.AutoSize = True
        Me.f_lblSerial.Location = New System.Drawing.Point(20, 19)
        Me.f_lblSerial.Name = "f_lblSerial"
        Me.f_lblSerial.Size = New System.Drawing.Size(101, 17)
        Me.f_lblSerial.TabIndex = 7
        Me.f_lblSerial.Text = "KeyLokII Serial"
        '
        'f_lbDeviceSerial
        '
        Me.f_lbDeviceSerial.AutoSize = True
        Me.f_lbDeviceSerial.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.f_lbDeviceSerial.Location = New System.Drawing.Point(121, 19)
        Me.f_lbDeviceSerial.Name = "f_lbDeviceSerial"
        Me.f_lbDeviceSerial.Size = New System.Drawing.Size(79, 19)
        Me.f_lbDeviceSerial.TabIndex = 8
        Me.f_lbDeviceSerial.UseCompatibleTextRendering = True
        Me.f_lbDeviceSerial.Text = "Not Found!"
        '
        'f_lbFileSerial
        '
        Me.f_lbFileSerial.AutoSize = True
        Me.f_lbFileSerial.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.f_lbFileSerial.Location = New System.Drawing.Point(121, 51)
        Me.f_lbFileSerial.Name = "f_lbFileSerial"
        Me.f_lbFileSerial.Size = New System.Drawing.Size(79, 19)
        Me.f_lbFileSerial.TabIndex = 10
        Me.f_lbFileSerial.UseCompatibleTextRendering = True
        Me.f_lbFileSerial.Text = "Not Found!"
        '
        'f_lblFileSerial
        '
        Me.f_lblFileSerial.AutoSize = True
        Me.f_lblFileSerial.Location = New System.Drawing.Point(20, 51)
        Me.f_lblFileSerial.Name = "f_lblFileSerial"
        Me.f_lblFileSerial.Size = New System.Drawing.Size(70, 17)
        Me.f_lblFileSerial.TabIndex = 9
        Me.f_lblFileSerial.Text = "File Serial"
        '
        'f_bnReadKeyLok
        '
        Me.f_bnReadKeyLok.Location = New System.Drawing.Point(215, 19)
        Me.f_bnReadKeyLok.Name = "f_bnReadKeyLok"
        Me.f_bnReadKeyLok.Size = New System.Drawing.Size(103, 23)
        Me.f_bnReadKeyLok.TabIndex = 11
        Me.f_bnReadKeyLok.Text = "Find KeyLokII"
        Me.f_bnReadKeyLok.UseVisualStyleBackColor = True
        '
        'f_btProgram
        '
        Me.f_btProgram.Enabled = False
        Me.f_btProgram.Location = New System.Drawing.Point(215, 76)
        Me.f_btProgram.Name = "f_btProgram"
        Me.f_btProgram.Size = New System.Drawing.Size(103, 23)
        Me.f_btProgram.TabIndex = 12
        Me.f_btProgram.Text = "Update KeyLok"
        Me.f_btProgram.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(330, 104)
        Me.Controls.Add(Me.f_btProgram)
        Me.Controls.Add(Me.f_bnReadKeyLok)
        Me.Controls.Add(Me.f_lbFileSerial)
        Me.Controls.Add(Me.f_lblFileSerial)
        Me.Controls.Add(Me.f_lbDeviceSerial)
        Me.Controls.Add(Me.f_lblSerial)
        Me.Controls.Add(Me.f_btLoad)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "KeyLokII Update"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
