<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMyMatters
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMyMatters))
        Me.chkSelectCategory = New System.Windows.Forms.CheckBox()
        Me.tvAddToMyMatters = New System.Windows.Forms.TreeView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnNewCategory = New System.Windows.Forms.Button()
        Me.txtCategoryName = New System.Windows.Forms.TextBox()
        Me.btnCancelCategory = New System.Windows.Forms.Button()
        Me.btnSaveCategory = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'chkSelectCategory
        '
        Me.chkSelectCategory.AutoSize = True
        Me.chkSelectCategory.Location = New System.Drawing.Point(13, 13)
        Me.chkSelectCategory.Name = "chkSelectCategory"
        Me.chkSelectCategory.Size = New System.Drawing.Size(110, 17)
        Me.chkSelectCategory.TabIndex = 0
        Me.chkSelectCategory.Text = "Select a Category"
        Me.chkSelectCategory.UseVisualStyleBackColor = True
        '
        'tvAddToMyMatters
        '
        Me.tvAddToMyMatters.FullRowSelect = True
        Me.tvAddToMyMatters.ImageIndex = 0
        Me.tvAddToMyMatters.ImageList = Me.ImageList1
        Me.tvAddToMyMatters.Location = New System.Drawing.Point(13, 70)
        Me.tvAddToMyMatters.Name = "tvAddToMyMatters"
        Me.tvAddToMyMatters.SelectedImageIndex = 0
        Me.tvAddToMyMatters.Size = New System.Drawing.Size(310, 296)
        Me.tvAddToMyMatters.TabIndex = 1
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "category")
        Me.ImageList1.Images.SetKeyName(1, "folder")
        Me.ImageList1.Images.SetKeyName(2, "tab")
        Me.ImageList1.Images.SetKeyName(3, "workspace")
        Me.ImageList1.Images.SetKeyName(4, "recentmatters")
        Me.ImageList1.Images.SetKeyName(5, "myfavorites")
        Me.ImageList1.Images.SetKeyName(6, "mymatters")
        Me.ImageList1.Images.SetKeyName(7, "search")
        Me.ImageList1.Images.SetKeyName(8, "searchfolder")
        Me.ImageList1.Images.SetKeyName(9, "subscriptions")
        Me.ImageList1.Images.SetKeyName(10, "subscription")
        Me.ImageList1.Images.SetKeyName(11, "selectedcategory")
        '
        'btnAdd
        '
        Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAdd.Location = New System.Drawing.Point(166, 369)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 23)
        Me.btnAdd.TabIndex = 2
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(248, 369)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnNewCategory
        '
        Me.btnNewCategory.Location = New System.Drawing.Point(222, 9)
        Me.btnNewCategory.Name = "btnNewCategory"
        Me.btnNewCategory.Size = New System.Drawing.Size(101, 23)
        Me.btnNewCategory.TabIndex = 4
        Me.btnNewCategory.Text = "New Category"
        Me.btnNewCategory.UseVisualStyleBackColor = True
        Me.btnNewCategory.Visible = False
        '
        'txtCategoryName
        '
        Me.txtCategoryName.Location = New System.Drawing.Point(13, 43)
        Me.txtCategoryName.Name = "txtCategoryName"
        Me.txtCategoryName.Size = New System.Drawing.Size(259, 20)
        Me.txtCategoryName.TabIndex = 5
        Me.txtCategoryName.Visible = False
        '
        'btnCancelCategory
        '
        Me.btnCancelCategory.BackColor = System.Drawing.Color.Transparent
        Me.btnCancelCategory.BackgroundImage = My.Resources.Resources.chevron_up
        Me.btnCancelCategory.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnCancelCategory.FlatAppearance.BorderSize = 0
        Me.btnCancelCategory.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancelCategory.Location = New System.Drawing.Point(304, 43)
        Me.btnCancelCategory.Name = "btnCancelCategory"
        Me.btnCancelCategory.Size = New System.Drawing.Size(19, 21)
        Me.btnCancelCategory.TabIndex = 9
        Me.btnCancelCategory.UseVisualStyleBackColor = False
        Me.btnCancelCategory.Visible = False
        '
        'btnSaveCategory
        '
        Me.btnSaveCategory.BackColor = System.Drawing.Color.Transparent
        Me.btnSaveCategory.BackgroundImage = My.Resources.Resources.plus
        Me.btnSaveCategory.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnSaveCategory.FlatAppearance.BorderSize = 0
        Me.btnSaveCategory.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSaveCategory.Location = New System.Drawing.Point(279, 43)
        Me.btnSaveCategory.Name = "btnSaveCategory"
        Me.btnSaveCategory.Size = New System.Drawing.Size(19, 21)
        Me.btnSaveCategory.TabIndex = 8
        Me.btnSaveCategory.UseVisualStyleBackColor = False
        Me.btnSaveCategory.Visible = False
        '
        'frmMyMatters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(330, 396)
        Me.Controls.Add(Me.btnCancelCategory)
        Me.Controls.Add(Me.btnSaveCategory)
        Me.Controls.Add(Me.txtCategoryName)
        Me.Controls.Add(Me.btnNewCategory)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.tvAddToMyMatters)
        Me.Controls.Add(Me.chkSelectCategory)
        Me.MaximumSize = New System.Drawing.Size(346, 446)
        Me.MinimumSize = New System.Drawing.Size(346, 102)
        Me.Name = "frmMyMatters"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Add to My Matters"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkSelectCategory As System.Windows.Forms.CheckBox
    Friend WithEvents tvAddToMyMatters As System.Windows.Forms.TreeView
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents btnNewCategory As System.Windows.Forms.Button
    Friend WithEvents txtCategoryName As System.Windows.Forms.TextBox
    Friend WithEvents btnSaveCategory As System.Windows.Forms.Button
    Friend WithEvents btnCancelCategory As System.Windows.Forms.Button

End Class
