<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSchoolMessenger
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSchoolMessenger))
        Me.BtnGetChildFile = New System.Windows.Forms.Button()
        Me.TBoxChildPath = New System.Windows.Forms.TextBox()
        Me.BtnGetEmployeeFile = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TBoxEmployeePath = New System.Windows.Forms.TextBox()
        Me.BtnExport = New System.Windows.Forms.Button()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.LblProgressText = New System.Windows.Forms.Label()
        Me.CkbChildren = New System.Windows.Forms.CheckBox()
        Me.CkbEmployee = New System.Windows.Forms.CheckBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnGetChildFile
        '
        Me.BtnGetChildFile.Location = New System.Drawing.Point(433, 144)
        Me.BtnGetChildFile.Name = "BtnGetChildFile"
        Me.BtnGetChildFile.Size = New System.Drawing.Size(69, 23)
        Me.BtnGetChildFile.TabIndex = 2
        Me.BtnGetChildFile.Text = "Browse"
        Me.BtnGetChildFile.UseVisualStyleBackColor = True
        '
        'TBoxChildPath
        '
        Me.TBoxChildPath.Location = New System.Drawing.Point(12, 146)
        Me.TBoxChildPath.Name = "TBoxChildPath"
        Me.TBoxChildPath.Size = New System.Drawing.Size(415, 20)
        Me.TBoxChildPath.TabIndex = 0
        '
        'BtnGetEmployeeFile
        '
        Me.BtnGetEmployeeFile.Location = New System.Drawing.Point(433, 197)
        Me.BtnGetEmployeeFile.Name = "BtnGetEmployeeFile"
        Me.BtnGetEmployeeFile.Size = New System.Drawing.Size(69, 23)
        Me.BtnGetEmployeeFile.TabIndex = 5
        Me.BtnGetEmployeeFile.Text = "Browse"
        Me.BtnGetEmployeeFile.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 130)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(133, 15)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Child Export File Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 184)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 15)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Employee Export File Name"
        '
        'TBoxEmployeePath
        '
        Me.TBoxEmployeePath.Location = New System.Drawing.Point(12, 200)
        Me.TBoxEmployeePath.Name = "TBoxEmployeePath"
        Me.TBoxEmployeePath.Size = New System.Drawing.Size(415, 20)
        Me.TBoxEmployeePath.TabIndex = 3
        '
        'BtnExport
        '
        Me.BtnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnExport.Enabled = False
        Me.BtnExport.Location = New System.Drawing.Point(346, 246)
        Me.BtnExport.Name = "BtnExport"
        Me.BtnExport.Size = New System.Drawing.Size(75, 23)
        Me.BtnExport.TabIndex = 6
        Me.BtnExport.Text = "Export"
        Me.BtnExport.UseVisualStyleBackColor = True
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.Location = New System.Drawing.Point(427, 246)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(75, 23)
        Me.BtnClose.TabIndex = 7
        Me.BtnClose.Text = "Close"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 246)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(301, 23)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 6
        Me.ProgressBar1.Visible = False
        '
        'LblProgressText
        '
        Me.LblProgressText.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblProgressText.AutoSize = True
        Me.LblProgressText.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblProgressText.Location = New System.Drawing.Point(12, 228)
        Me.LblProgressText.Name = "LblProgressText"
        Me.LblProgressText.Size = New System.Drawing.Size(93, 15)
        Me.LblProgressText.TabIndex = 7
        Me.LblProgressText.Text = "Progress Status"
        Me.LblProgressText.Visible = False
        '
        'CkbChildren
        '
        Me.CkbChildren.AutoSize = True
        Me.CkbChildren.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CkbChildren.Location = New System.Drawing.Point(232, 129)
        Me.CkbChildren.Name = "CkbChildren"
        Me.CkbChildren.Size = New System.Drawing.Size(174, 17)
        Me.CkbChildren.TabIndex = 1
        Me.CkbChildren.Text = "Create child file for each school"
        Me.CkbChildren.UseVisualStyleBackColor = True
        '
        'CkbEmployee
        '
        Me.CkbEmployee.AutoSize = True
        Me.CkbEmployee.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CkbEmployee.Location = New System.Drawing.Point(232, 183)
        Me.CkbEmployee.Name = "CkbEmployee"
        Me.CkbEmployee.Size = New System.Drawing.Size(197, 17)
        Me.CkbEmployee.TabIndex = 4
        Me.CkbEmployee.Text = "Create employee file for each school"
        Me.CkbEmployee.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = My.Resources.Resources.SchoolMessenger_105
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(425, 105)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'FrmSchoolMessenger
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(514, 280)
        Me.Controls.Add(Me.CkbEmployee)
        Me.Controls.Add(Me.CkbChildren)
        Me.Controls.Add(Me.LblProgressText)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.BtnExport)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TBoxEmployeePath)
        Me.Controls.Add(Me.TBoxChildPath)
        Me.Controls.Add(Me.BtnGetEmployeeFile)
        Me.Controls.Add(Me.BtnGetChildFile)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSchoolMessenger"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Zalnevel School Messenger Exporter"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents BtnGetChildFile As Button
    Friend WithEvents TBoxChildPath As TextBox
    Friend WithEvents BtnGetEmployeeFile As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents TBoxEmployeePath As TextBox
    Friend WithEvents BtnExport As Button
    Friend WithEvents BtnClose As Button
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents LblProgressText As Label

    Friend WithEvents CkbChildren As CheckBox
    Friend WithEvents CkbEmployee As CheckBox

End Class
