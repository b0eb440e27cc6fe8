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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSrcServer = New System.Windows.Forms.Label()
        Me.txtSrcServer = New System.Windows.Forms.TextBox()
        Me.lblSrcData = New System.Windows.Forms.Label()
        Me.txtSrcData = New System.Windows.Forms.TextBox()
        Me.lblSourceText = New System.Windows.Forms.Label()
        Me.txtSourceText = New System.Windows.Forms.TextBox()
        Me.lblDestServer = New System.Windows.Forms.Label()
        Me.txtDestServer = New System.Windows.Forms.TextBox()
        Me.lblDestDatabase = New System.Windows.Forms.Label()
        Me.txtDestDatabase = New System.Windows.Forms.TextBox()
        Me.lblLogFolder = New System.Windows.Forms.Label()
        Me.txtLogFolder = New System.Windows.Forms.TextBox()
        Me.lblSrcImages = New System.Windows.Forms.Label()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.lblDataFile = New System.Windows.Forms.Label()
        Me.txtDataFile = New System.Windows.Forms.TextBox()
        Me.lblStartDoc = New System.Windows.Forms.Label()
        Me.txtStartDoc = New System.Windows.Forms.TextBox()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.txtDate = New System.Windows.Forms.TextBox()
        Me.lblDepartments = New System.Windows.Forms.Label()
        Me.cboDepartments = New System.Windows.Forms.ComboBox()
        Me.grpImages = New System.Windows.Forms.GroupBox()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.lblRoutine = New System.Windows.Forms.Label()
        Me.cboRoutines = New System.Windows.Forms.ComboBox()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.grpImages.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSrcServer
        '
        Me.lblSrcServer.AutoSize = True
        Me.lblSrcServer.Location = New System.Drawing.Point(12, 15)
        Me.lblSrcServer.Name = "lblSrcServer"
        Me.lblSrcServer.Text = "Source server:"
        '
        'txtSrcServer
        '
        Me.txtSrcServer.DataBindings.Add(New System.Windows.Forms.Binding("Text", Global.RalreTro.My.MySettings.Default, "SourceServer", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtSrcServer.Location = New System.Drawing.Point(150, 12)
        Me.txtSrcServer.Name = "txtSrcServer"
        Me.txtSrcServer.Size = New System.Drawing.Size(420, 20)
        Me.txtSrcServer.TabIndex = 0
        '
        'lblSrcData
        '
        Me.lblSrcData.AutoSize = True
        Me.lblSrcData.Location = New System.Drawing.Point(12, 41)
        Me.lblSrcData.Name = "lblSrcData"
        Me.lblSrcData.Text = "Source database:"
        '
        'txtSrcData
        '
        Me.txtSrcData.DataBindings.Add(New System.Windows.Forms.Binding("Text", Global.RalreTro.My.MySettings.Default, "SourceData", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtSrcData.Location = New System.Drawing.Point(150, 38)
        Me.txtSrcData.Name = "txtSrcData"
        Me.txtSrcData.Size = New System.Drawing.Size(420, 20)
        Me.txtSrcData.TabIndex = 1
        '
        'lblSourceText
        '
        Me.lblSourceText.AutoSize = True
        Me.lblSourceText.Location = New System.Drawing.Point(12, 67)
        Me.lblSourceText.Name = "lblSourceText"
        Me.lblSourceText.Text = "Text source (ODBC):"
        '
        'txtSourceText
        '
        Me.txtSourceText.DataBindings.Add(New System.Windows.Forms.Binding("Text", Global.RalreTro.My.MySettings.Default, "SourceText", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtSourceText.Location = New System.Drawing.Point(150, 64)
        Me.txtSourceText.Name = "txtSourceText"
        Me.txtSourceText.Size = New System.Drawing.Size(420, 20)
        Me.txtSourceText.TabIndex = 2
        '
        'lblDestServer
        '
        Me.lblDestServer.AutoSize = True
        Me.lblDestServer.Location = New System.Drawing.Point(12, 93)
        Me.lblDestServer.Name = "lblDestServer"
        Me.lblDestServer.Text = "Destination server:"
        '
        'txtDestServer
        '
        Me.txtDestServer.DataBindings.Add(New System.Windows.Forms.Binding("Text", Global.RalreTro.My.MySettings.Default, "DestServer", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtDestServer.Location = New System.Drawing.Point(150, 90)
        Me.txtDestServer.Name = "txtDestServer"
        Me.txtDestServer.Size = New System.Drawing.Size(420, 20)
        Me.txtDestServer.TabIndex = 3
        '
        'lblDestDatabase
        '
        Me.lblDestDatabase.AutoSize = True
        Me.lblDestDatabase.Location = New System.Drawing.Point(12, 119)
        Me.lblDestDatabase.Name = "lblDestDatabase"
        Me.lblDestDatabase.Text = "Destination database:"
        '
        'txtDestDatabase
        '
        Me.txtDestDatabase.DataBindings.Add(New System.Windows.Forms.Binding("Text", Global.RalreTro.My.MySettings.Default, "DestDatabase", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtDestDatabase.Location = New System.Drawing.Point(150, 116)
        Me.txtDestDatabase.Name = "txtDestDatabase"
        Me.txtDestDatabase.Size = New System.Drawing.Size(420, 20)
        Me.txtDestDatabase.TabIndex = 4
        '
        'lblLogFolder
        '
        Me.lblLogFolder.AutoSize = True
        Me.lblLogFolder.Location = New System.Drawing.Point(12, 145)
        Me.lblLogFolder.Name = "lblLogFolder"
        Me.lblLogFolder.Text = "Log folder:"
        '
        'txtLogFolder
        '
        Me.txtLogFolder.DataBindings.Add(New System.Windows.Forms.Binding("Text", Global.RalreTro.My.MySettings.Default, "LogFolder", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtLogFolder.Location = New System.Drawing.Point(150, 142)
        Me.txtLogFolder.Name = "txtLogFolder"
        Me.txtLogFolder.Size = New System.Drawing.Size(420, 20)
        Me.txtLogFolder.TabIndex = 5
        '
        'lblSrcImages
        '
        Me.lblSrcImages.AutoSize = True
        Me.lblSrcImages.Location = New System.Drawing.Point(12, 171)
        Me.lblSrcImages.Name = "lblSrcImages"
        Me.lblSrcImages.Text = "Source images:"
        '
        'txtSrcImages
        '
        Me.txtSrcImages.DataBindings.Add(New System.Windows.Forms.Binding("Text", Global.RalreTro.My.MySettings.Default, "ImageLocation", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtSrcImages.Location = New System.Drawing.Point(150, 168)
        Me.txtSrcImages.Name = "txtSrcImages"
        Me.txtSrcImages.Size = New System.Drawing.Size(420, 20)
        Me.txtSrcImages.TabIndex = 6
        '
        'lblDataFile
        '
        Me.lblDataFile.AutoSize = True
        Me.lblDataFile.Location = New System.Drawing.Point(12, 197)
        Me.lblDataFile.Name = "lblDataFile"
        Me.lblDataFile.Text = "Data file:"
        '
        'txtDataFile
        '
        Me.txtDataFile.Location = New System.Drawing.Point(150, 194)
        Me.txtDataFile.Name = "txtDataFile"
        Me.txtDataFile.Size = New System.Drawing.Size(420, 20)
        Me.txtDataFile.TabIndex = 7
        '
        'lblStartDoc
        '
        Me.lblStartDoc.AutoSize = True
        Me.lblStartDoc.Location = New System.Drawing.Point(12, 223)
        Me.lblStartDoc.Name = "lblStartDoc"
        Me.lblStartDoc.Text = "Start after doc:"
        '
        'txtStartDoc
        '
        Me.txtStartDoc.Location = New System.Drawing.Point(150, 220)
        Me.txtStartDoc.Name = "txtStartDoc"
        Me.txtStartDoc.Size = New System.Drawing.Size(420, 20)
        Me.txtStartDoc.TabIndex = 8
        '
        'lblDate
        '
        Me.lblDate.AutoSize = True
        Me.lblDate.Location = New System.Drawing.Point(12, 249)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Text = "Cutoff date:"
        '
        'txtDate
        '
        Me.txtDate.Location = New System.Drawing.Point(150, 246)
        Me.txtDate.Name = "txtDate"
        Me.txtDate.Size = New System.Drawing.Size(420, 20)
        Me.txtDate.TabIndex = 9
        '
        'lblDepartments
        '
        Me.lblDepartments.AutoSize = True
        Me.lblDepartments.Location = New System.Drawing.Point(12, 275)
        Me.lblDepartments.Name = "lblDepartments"
        Me.lblDepartments.Text = "Department:"
        '
        'cboDepartments
        '
        Me.cboDepartments.Items.AddRange(New Object() {"RECORDER", "UCC", "MARRIAGE"})
        Me.cboDepartments.Location = New System.Drawing.Point(150, 272)
        Me.cboDepartments.Name = "cboDepartments"
        Me.cboDepartments.Size = New System.Drawing.Size(200, 21)
        Me.cboDepartments.TabIndex = 10
        '
        'grpImages
        '
        Me.grpImages.Controls.Add(Me.radCopy)
        Me.grpImages.Controls.Add(Me.radCopySkip)
        Me.grpImages.Controls.Add(Me.radMove)
        Me.grpImages.Location = New System.Drawing.Point(12, 300)
        Me.grpImages.Name = "grpImages"
        Me.grpImages.Size = New System.Drawing.Size(558, 46)
        Me.grpImages.TabIndex = 11
        Me.grpImages.TabStop = False
        Me.grpImages.Text = "Image files"
        '
        'radCopy
        '
        Me.radCopy.AutoSize = True
        Me.radCopy.Checked = True
        Me.radCopy.Location = New System.Drawing.Point(12, 19)
        Me.radCopy.Name = "radCopy"
        Me.radCopy.Text = "Copy, overwrite existing"
        '
        'radCopySkip
        '
        Me.radCopySkip.AutoSize = True
        Me.radCopySkip.Location = New System.Drawing.Point(192, 19)
        Me.radCopySkip.Name = "radCopySkip"
        Me.radCopySkip.Text = "Copy, skip existing"
        '
        'radMove
        '
        Me.radMove.AutoSize = True
        Me.radMove.Location = New System.Drawing.Point(372, 19)
        Me.radMove.Name = "radMove"
        Me.radMove.Text = "Move"
        '
        'lblRoutine
        '
        Me.lblRoutine.AutoSize = True
        Me.lblRoutine.Location = New System.Drawing.Point(12, 359)
        Me.lblRoutine.Name = "lblRoutine"
        Me.lblRoutine.Text = "Routine:"
        '
        'cboRoutines
        '
        Me.cboRoutines.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRoutines.Location = New System.Drawing.Point(150, 356)
        Me.cboRoutines.Name = "cboRoutines"
        Me.cboRoutines.Size = New System.Drawing.Size(320, 21)
        Me.cboRoutines.Sorted = True
        Me.cboRoutines.TabIndex = 12
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(480, 355)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(90, 23)
        Me.btnStart.TabIndex = 13
        Me.btnStart.Text = "Start"
        '
        'lblStatus
        '
        Me.lblStatus.AutoEllipsis = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 386)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(558, 20)
        '
        'lstLog
        '
        Me.lstLog.HorizontalScrollbar = True
        Me.lstLog.Location = New System.Drawing.Point(12, 410)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(558, 160)
        Me.lstLog.TabIndex = 14
        '
        'frmMain
        '
        Me.AcceptButton = Me.btnStart
        Me.ClientSize = New System.Drawing.Size(584, 582)
        Me.Controls.Add(Me.lstLog)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.cboRoutines)
        Me.Controls.Add(Me.lblRoutine)
        Me.Controls.Add(Me.grpImages)
        Me.Controls.Add(Me.cboDepartments)
        Me.Controls.Add(Me.lblDepartments)
        Me.Controls.Add(Me.txtDate)
        Me.Controls.Add(Me.lblDate)
        Me.Controls.Add(Me.txtStartDoc)
        Me.Controls.Add(Me.lblStartDoc)
        Me.Controls.Add(Me.txtDataFile)
        Me.Controls.Add(Me.lblDataFile)
        Me.Controls.Add(Me.txtSrcImages)
        Me.Controls.Add(Me.lblSrcImages)
        Me.Controls.Add(Me.txtLogFolder)
        Me.Controls.Add(Me.lblLogFolder)
        Me.Controls.Add(Me.txtDestDatabase)
        Me.Controls.Add(Me.lblDestDatabase)
        Me.Controls.Add(Me.txtDestServer)
        Me.Controls.Add(Me.lblDestServer)
        Me.Controls.Add(Me.txtSourceText)
        Me.Controls.Add(Me.lblSourceText)
        Me.Controls.Add(Me.txtSrcData)
        Me.Controls.Add(Me.lblSrcData)
        Me.Controls.Add(Me.txtSrcServer)
        Me.Controls.Add(Me.lblSrcServer)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "RalreTro"
        Me.grpImages.ResumeLayout(False)
        Me.grpImages.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblSrcServer As System.Windows.Forms.Label
    Friend WithEvents txtSrcServer As System.Windows.Forms.TextBox
    Friend WithEvents lblSrcData As System.Windows.Forms.Label
    Friend WithEvents txtSrcData As System.Windows.Forms.TextBox
    Friend WithEvents lblSourceText As System.Windows.Forms.Label
    Friend WithEvents txtSourceText As System.Windows.Forms.TextBox
    Friend WithEvents lblDestServer As System.Windows.Forms.Label
    Friend WithEvents txtDestServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDestDatabase As System.Windows.Forms.Label
    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    Friend WithEvents lblLogFolder As System.Windows.Forms.Label
    Friend WithEvents txtLogFolder As System.Windows.Forms.TextBox
    Friend WithEvents lblSrcImages As System.Windows.Forms.Label
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents lblDataFile As System.Windows.Forms.Label
    Friend WithEvents txtDataFile As System.Windows.Forms.TextBox
    Friend WithEvents lblStartDoc As System.Windows.Forms.Label
    Friend WithEvents txtStartDoc As System.Windows.Forms.TextBox
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents lblDepartments As System.Windows.Forms.Label
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox
    Friend WithEvents grpImages As System.Windows.Forms.GroupBox
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents lblRoutine As System.Windows.Forms.Label
    Friend WithEvents cboRoutines As System.Windows.Forms.ComboBox
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
End Class
