<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.lblSource = New System.Windows.Forms.Label()
        Me.txtSource = New System.Windows.Forms.TextBox()
        Me.lblDestServer = New System.Windows.Forms.Label()
        Me.txtDestServer = New System.Windows.Forms.TextBox()
        Me.lblDestDatabase = New System.Windows.Forms.Label()
        Me.txtDestDatabase = New System.Windows.Forms.TextBox()
        Me.lblDestUser = New System.Windows.Forms.Label()
        Me.txtDestUser = New System.Windows.Forms.TextBox()
        Me.lblDestPassword = New System.Windows.Forms.Label()
        Me.txtDestPassword = New System.Windows.Forms.TextBox()
        Me.lblDepartment = New System.Windows.Forms.Label()
        Me.cboDepartments = New System.Windows.Forms.ComboBox()
        Me.lblStartDoc = New System.Windows.Forms.Label()
        Me.txtStartDoc = New System.Windows.Forms.TextBox()
        Me.lblSrcImages = New System.Windows.Forms.Label()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.btnImageBrowse = New System.Windows.Forms.Button()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.chkSearch = New System.Windows.Forms.CheckBox()
        Me.lblConversion = New System.Windows.Forms.Label()
        Me.lstConversions = New System.Windows.Forms.ListBox()
        Me.btnConvert = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.SuspendLayout()
        '
        'lblSource
        '
        Me.lblSource.AutoSize = True
        Me.lblSource.Location = New System.Drawing.Point(12, 15)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.Text = "Source connection:"
        '
        'txtSource
        '
        Me.txtSource.Location = New System.Drawing.Point(140, 12)
        Me.txtSource.Name = "txtSource"
        Me.txtSource.Size = New System.Drawing.Size(400, 20)
        Me.txtSource.TabIndex = 0
        '
        'lblDestServer
        '
        Me.lblDestServer.AutoSize = True
        Me.lblDestServer.Location = New System.Drawing.Point(12, 43)
        Me.lblDestServer.Name = "lblDestServer"
        Me.lblDestServer.Text = "Destination server:"
        '
        'txtDestServer
        '
        Me.txtDestServer.Location = New System.Drawing.Point(140, 40)
        Me.txtDestServer.Name = "txtDestServer"
        Me.txtDestServer.Size = New System.Drawing.Size(200, 20)
        Me.txtDestServer.TabIndex = 1
        '
        'lblDestUser
        '
        Me.lblDestUser.AutoSize = True
        Me.lblDestUser.Location = New System.Drawing.Point(12, 71)
        Me.lblDestUser.Name = "lblDestUser"
        Me.lblDestUser.Text = "User name:"
        '
        'txtDestUser
        '
        Me.txtDestUser.Location = New System.Drawing.Point(140, 68)
        Me.txtDestUser.Name = "txtDestUser"
        Me.txtDestUser.Size = New System.Drawing.Size(130, 20)
        Me.txtDestUser.TabIndex = 2
        '
        'lblDestPassword
        '
        Me.lblDestPassword.AutoSize = True
        Me.lblDestPassword.Location = New System.Drawing.Point(280, 71)
        Me.lblDestPassword.Name = "lblDestPassword"
        Me.lblDestPassword.Text = "Password:"
        '
        'txtDestPassword
        '
        Me.txtDestPassword.Location = New System.Drawing.Point(350, 68)
        Me.txtDestPassword.Name = "txtDestPassword"
        Me.txtDestPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtDestPassword.Size = New System.Drawing.Size(190, 20)
        Me.txtDestPassword.TabIndex = 3
        '
        'lblDestDatabase
        '
        Me.lblDestDatabase.AutoSize = True
        Me.lblDestDatabase.Location = New System.Drawing.Point(12, 99)
        Me.lblDestDatabase.Name = "lblDestDatabase"
        Me.lblDestDatabase.Text = "Destination database:"
        '
        'txtDestDatabase
        '
        Me.txtDestDatabase.Location = New System.Drawing.Point(140, 96)
        Me.txtDestDatabase.Name = "txtDestDatabase"
        Me.txtDestDatabase.Size = New System.Drawing.Size(200, 20)
        Me.txtDestDatabase.TabIndex = 4
        '
        'lblDepartment
        '
        Me.lblDepartment.AutoSize = True
        Me.lblDepartment.Location = New System.Drawing.Point(12, 127)
        Me.lblDepartment.Name = "lblDepartment"
        Me.lblDepartment.Text = "Department:"
        '
        'cboDepartments
        '
        Me.cboDepartments.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDepartments.Location = New System.Drawing.Point(140, 124)
        Me.cboDepartments.Name = "cboDepartments"
        Me.cboDepartments.Size = New System.Drawing.Size(200, 21)
        Me.cboDepartments.TabIndex = 5
        '
        'lblStartDoc
        '
        Me.lblStartDoc.AutoSize = True
        Me.lblStartDoc.Location = New System.Drawing.Point(12, 155)
        Me.lblStartDoc.Name = "lblStartDoc"
        Me.lblStartDoc.Text = "Start after document:"
        '
        'txtStartDoc
        '
        Me.txtStartDoc.Location = New System.Drawing.Point(140, 152)
        Me.txtStartDoc.Name = "txtStartDoc"
        Me.txtStartDoc.Size = New System.Drawing.Size(130, 20)
        Me.txtStartDoc.TabIndex = 6
        '
        'lblSrcImages
        '
        Me.lblSrcImages.AutoSize = True
        Me.lblSrcImages.Location = New System.Drawing.Point(12, 183)
        Me.lblSrcImages.Name = "lblSrcImages"
        Me.lblSrcImages.Text = "Source images:"
        '
        'txtSrcImages
        '
        Me.txtSrcImages.Location = New System.Drawing.Point(140, 180)
        Me.txtSrcImages.Name = "txtSrcImages"
        Me.txtSrcImages.Size = New System.Drawing.Size(360, 20)
        Me.txtSrcImages.TabIndex = 7
        '
        'btnImageBrowse
        '
        Me.btnImageBrowse.Location = New System.Drawing.Point(506, 178)
        Me.btnImageBrowse.Name = "btnImageBrowse"
        Me.btnImageBrowse.Size = New System.Drawing.Size(34, 23)
        Me.btnImageBrowse.TabIndex = 8
        Me.btnImageBrowse.Text = "..."
        '
        'radCopy
        '
        Me.radCopy.Location = New System.Drawing.Point(140, 208)
        Me.radCopy.Size = New System.Drawing.Size(60, 17)
        Me.radCopy.Name = "radCopy"
        Me.radCopy.TabIndex = 9
        Me.radCopy.Text = "Copy"
        '
        'radCopySkip
        '
        Me.radCopySkip.Location = New System.Drawing.Point(205, 208)
        Me.radCopySkip.Size = New System.Drawing.Size(125, 17)
        Me.radCopySkip.Name = "radCopySkip"
        Me.radCopySkip.TabIndex = 10
        Me.radCopySkip.Text = "Copy, skip existing"
        '
        'radMove
        '
        Me.radMove.Checked = True
        Me.radMove.Location = New System.Drawing.Point(335, 208)
        Me.radMove.Size = New System.Drawing.Size(60, 17)
        Me.radMove.Name = "radMove"
        Me.radMove.TabIndex = 11
        Me.radMove.TabStop = True
        Me.radMove.Text = "Move"
        '
        'chkSearch
        '
        Me.chkSearch.Location = New System.Drawing.Point(420, 208)
        Me.chkSearch.Size = New System.Drawing.Size(120, 17)
        Me.chkSearch.Name = "chkSearch"
        Me.chkSearch.TabIndex = 12
        Me.chkSearch.Text = "Search subfolders"
        '
        'lblConversion
        '
        Me.lblConversion.AutoSize = True
        Me.lblConversion.Location = New System.Drawing.Point(12, 236)
        Me.lblConversion.Name = "lblConversion"
        Me.lblConversion.Text = "Conversion:"
        '
        'lstConversions
        '
        Me.lstConversions.Items.AddRange(New Object() {"Documents", "Oracle Documents", "Legals", "Parties", "Marriage Licenses", _
            "Customers", "Party Addresses", "Related Documents", "Assessor Numbers", "Images (Cyririo WY)", "Images (Ralvonix)", _
            "Images (Syvarel)", "Images"})
        Me.lstConversions.Location = New System.Drawing.Point(140, 236)
        Me.lstConversions.Name = "lstConversions"
        Me.lstConversions.Size = New System.Drawing.Size(200, 186)
        Me.lstConversions.TabIndex = 13
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(465, 399)
        Me.btnConvert.Name = "btnConvert"
        Me.btnConvert.Size = New System.Drawing.Size(75, 23)
        Me.btnConvert.TabIndex = 14
        Me.btnConvert.Text = "Convert"
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Location = New System.Drawing.Point(12, 432)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(528, 20)
        Me.lblStatus.Text = "Ready"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(552, 464)
        Me.Controls.Add(Me.lblSource)
        Me.Controls.Add(Me.txtSource)
        Me.Controls.Add(Me.lblDestServer)
        Me.Controls.Add(Me.txtDestServer)
        Me.Controls.Add(Me.lblDestUser)
        Me.Controls.Add(Me.txtDestUser)
        Me.Controls.Add(Me.lblDestPassword)
        Me.Controls.Add(Me.txtDestPassword)
        Me.Controls.Add(Me.lblDestDatabase)
        Me.Controls.Add(Me.txtDestDatabase)
        Me.Controls.Add(Me.lblDepartment)
        Me.Controls.Add(Me.cboDepartments)
        Me.Controls.Add(Me.lblStartDoc)
        Me.Controls.Add(Me.txtStartDoc)
        Me.Controls.Add(Me.lblSrcImages)
        Me.Controls.Add(Me.txtSrcImages)
        Me.Controls.Add(Me.btnImageBrowse)
        Me.Controls.Add(Me.radCopy)
        Me.Controls.Add(Me.radCopySkip)
        Me.Controls.Add(Me.radMove)
        Me.Controls.Add(Me.chkSearch)
        Me.Controls.Add(Me.lblConversion)
        Me.Controls.Add(Me.lstConversions)
        Me.Controls.Add(Me.btnConvert)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "MelbeLix"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSource As System.Windows.Forms.Label
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents lblDestServer As System.Windows.Forms.Label
    Friend WithEvents txtDestServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDestUser As System.Windows.Forms.Label
    Friend WithEvents txtDestUser As System.Windows.Forms.TextBox
    Friend WithEvents lblDestPassword As System.Windows.Forms.Label
    Friend WithEvents txtDestPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblDestDatabase As System.Windows.Forms.Label
    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    Friend WithEvents lblDepartment As System.Windows.Forms.Label
    Friend WithEvents lblStartDoc As System.Windows.Forms.Label
    Friend WithEvents lblSrcImages As System.Windows.Forms.Label
    Friend WithEvents btnImageBrowse As System.Windows.Forms.Button
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents lblConversion As System.Windows.Forms.Label
    Friend WithEvents lstConversions As System.Windows.Forms.ListBox
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label

End Class
