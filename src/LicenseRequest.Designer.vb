<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenseRequest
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenseRequest))
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.txtCompany = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkGarvoTraWork = New System.Windows.Forms.CheckBox()
        Me.chkUCExportWork = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.rb10 = New System.Windows.Forms.RadioButton()
        Me.rb100 = New System.Windows.Forms.RadioButton()
        Me.rbUnlimited = New System.Windows.Forms.RadioButton()
        Me.btnCompose = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblDomain = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkGarvoTraWorkPro = New System.Windows.Forms.CheckBox()
        Me.chkUCExportWorkPro = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(149, 42)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(269, 20)
        Me.txtName.TabIndex = 0
        '
        'txtCompany
        '
        Me.txtCompany.Location = New System.Drawing.Point(149, 68)
        Me.txtCompany.Name = "txtCompany"
        Me.txtCompany.Size = New System.Drawing.Size(269, 20)
        Me.txtCompany.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 45)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Your Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 71)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(82, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Company Name"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 99)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(95, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Products Required"
        '
        'chkGarvoTraWork
        '
        Me.chkGarvoTraWork.AutoSize = True
        Me.chkGarvoTraWork.Location = New System.Drawing.Point(297, 107)
        Me.chkGarvoTraWork.Name = "chkGarvoTraWork"
        Me.chkGarvoTraWork.Size = New System.Drawing.Size(148, 17)
        Me.chkGarvoTraWork.TabIndex = 3
        Me.chkGarvoTraWork.Text = "UC Import Work Standard"
        Me.chkGarvoTraWork.UseVisualStyleBackColor = True
        '
        'chkUCExportWork
        '
        Me.chkUCExportWork.AutoSize = True
        Me.chkUCExportWork.Location = New System.Drawing.Point(297, 130)
        Me.chkUCExportWork.Name = "chkUCExportWork"
        Me.chkUCExportWork.Size = New System.Drawing.Size(149, 17)
        Me.chkUCExportWork.TabIndex = 5
        Me.chkUCExportWork.Text = "UC Export Work Standard"
        Me.chkUCExportWork.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 158)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(95, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Licenses Required"
        '
        'rb10
        '
        Me.rb10.AutoSize = True
        Me.rb10.Location = New System.Drawing.Point(148, 158)
        Me.rb10.Name = "rb10"
        Me.rb10.Size = New System.Drawing.Size(94, 17)
        Me.rb10.TabIndex = 6
        Me.rb10.TabStop = True
        Me.rb10.Text = "Up to 10 users"
        Me.rb10.UseVisualStyleBackColor = True
        '
        'rb100
        '
        Me.rb100.AutoSize = True
        Me.rb100.Location = New System.Drawing.Point(148, 181)
        Me.rb100.Name = "rb100"
        Me.rb100.Size = New System.Drawing.Size(98, 17)
        Me.rb100.TabIndex = 7
        Me.rb100.TabStop = True
        Me.rb100.Text = "10 to 100 users"
        Me.rb100.UseVisualStyleBackColor = True
        '
        'rbUnlimited
        '
        Me.rbUnlimited.AutoSize = True
        Me.rbUnlimited.Location = New System.Drawing.Point(148, 204)
        Me.rbUnlimited.Name = "rbUnlimited"
        Me.rbUnlimited.Size = New System.Drawing.Size(96, 17)
        Me.rbUnlimited.TabIndex = 8
        Me.rbUnlimited.TabStop = True
        Me.rbUnlimited.Text = "Unlimited users"
        Me.rbUnlimited.UseVisualStyleBackColor = True
        '
        'btnCompose
        '
        Me.btnCompose.Location = New System.Drawing.Point(211, 228)
        Me.btnCompose.Name = "btnCompose"
        Me.btnCompose.Size = New System.Drawing.Size(117, 23)
        Me.btnCompose.TabIndex = 9
        Me.btnCompose.Text = "Compose Email"
        Me.btnCompose.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(361, 228)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblDomain
        '
        Me.lblDomain.AutoSize = True
        Me.lblDomain.Location = New System.Drawing.Point(149, 23)
        Me.lblDomain.Name = "lblDomain"
        Me.lblDomain.Size = New System.Drawing.Size(0, 13)
        Me.lblDomain.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(15, 23)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(79, 13)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Internal domain"
        '
        'chkGarvoTraWorkPro
        '
        Me.chkGarvoTraWorkPro.AutoSize = True
        Me.chkGarvoTraWorkPro.Location = New System.Drawing.Point(149, 107)
        Me.chkGarvoTraWorkPro.Name = "chkGarvoTraWorkPro"
        Me.chkGarvoTraWorkPro.Size = New System.Drawing.Size(121, 17)
        Me.chkGarvoTraWorkPro.TabIndex = 2
        Me.chkGarvoTraWorkPro.Text = "UC Import Work Pro"
        Me.chkGarvoTraWorkPro.UseVisualStyleBackColor = True
        '
        'chkUCExportWorkPro
        '
        Me.chkUCExportWorkPro.AutoSize = True
        Me.chkUCExportWorkPro.Location = New System.Drawing.Point(148, 130)
        Me.chkUCExportWorkPro.Name = "chkUCExportWorkPro"
        Me.chkUCExportWorkPro.Size = New System.Drawing.Size(122, 17)
        Me.chkUCExportWorkPro.TabIndex = 4
        Me.chkUCExportWorkPro.Text = "UC Export Work Pro"
        Me.chkUCExportWorkPro.UseVisualStyleBackColor = True
        '
        'LicenseRequest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(448, 253)
        Me.Controls.Add(Me.chkUCExportWorkPro)
        Me.Controls.Add(Me.chkGarvoTraWorkPro)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lblDomain)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnCompose)
        Me.Controls.Add(Me.rbUnlimited)
        Me.Controls.Add(Me.rb100)
        Me.Controls.Add(Me.rb10)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.chkUCExportWork)
        Me.Controls.Add(Me.chkGarvoTraWork)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtCompany)
        Me.Controls.Add(Me.txtName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "LicenseRequest"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "License Request"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtName As TextBox
    Friend WithEvents txtCompany As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents chkGarvoTraWork As CheckBox
    Friend WithEvents chkUCExportWork As CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents rb10 As RadioButton
    Friend WithEvents rb100 As RadioButton
    Friend WithEvents rbUnlimited As RadioButton
    Friend WithEvents btnCompose As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblDomain As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents chkGarvoTraWorkPro As CheckBox
    Friend WithEvents chkUCExportWorkPro As CheckBox
End Class
