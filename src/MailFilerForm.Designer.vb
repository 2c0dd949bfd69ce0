Option Strict Off
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MailFilerForm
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
        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MailFilerForm))
        Me.AccountGroup = New System.Windows.Forms.GroupBox
        Me.NativeAllMailCheck = New System.Windows.Forms.CheckBox
        Me.AllMailBox = New System.Windows.Forms.TextBox
        Me.LabelingMethodLabel = New System.Windows.Forms.Label
        Me.FileNamesOption = New System.Windows.Forms.RadioButton
        Me.prefs = New System.Windows.Forms.ComboBox
        Me.getNest = New System.Windows.Forms.LinkLabel
        Me.NestedRootOption = New System.Windows.Forms.RadioButton
        Me.tagger = New System.Windows.Forms.CheckBox
        Me.getFile = New System.Windows.Forms.LinkLabel
        Me.OverrideLabelOption = New System.Windows.Forms.RadioButton
        Me.NestRootBox = New System.Windows.Forms.TextBox
        Me.mboxPath = New System.Windows.Forms.TextBox
        Me.MailFolderLabel = New System.Windows.Forms.Label
        Me.password = New System.Windows.Forms.TextBox
        Me.ovLabel = New System.Windows.Forms.TextBox
        Me.PasswordLabel = New System.Windows.Forms.Label
        Me.AccountLabel = New System.Windows.Forms.Label
        Me.account = New System.Windows.Forms.TextBox
        Me.ProgressGroup = New System.Windows.Forms.GroupBox
        Me.SizeCaptionLabel = New System.Windows.Forms.Label
        Me.SizeLabel = New System.Windows.Forms.Label
        Me.UploadCaptionLabel = New System.Windows.Forms.Label
        Me.MsgCaptionLabel = New System.Windows.Forms.Label
        Me.UploadCountLabel = New System.Windows.Forms.Label
        Me.MsgCountLabel = New System.Windows.Forms.Label
        Me.UploadProgressBar = New System.Windows.Forms.ProgressBar
        Me.progress = New System.Windows.Forms.TextBox
        Me.Play = New System.Windows.Forms.Button
        Me.tradeMark = New System.Windows.Forms.TextBox
        Me.Cancel = New System.Windows.Forms.Button
        Me.persona = New System.Windows.Forms.LinkLabel
        Me.yesLog = New System.Windows.Forms.CheckBox
        Me.OptionsGroup = New System.Windows.Forms.GroupBox
        Me.FolderDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.MboxFilesGroup = New System.Windows.Forms.GroupBox
        Me.MboxList = New System.Windows.Forms.CheckedListBox
        Me.toggler = New System.Windows.Forms.CheckBox
        Me.EncodingGroup = New System.Windows.Forms.GroupBox
        Me.validateEnc = New System.Windows.Forms.Button
        Me.CodePageLabel = New System.Windows.Forms.Label
        Me.EncodingHintLabel = New System.Windows.Forms.Label
        Me.CodePageBox = New System.Windows.Forms.ComboBox
        Me.CreditsLink = New System.Windows.Forms.LinkLabel
        Me.AccountGroup.SuspendLayout()
        Me.ProgressGroup.SuspendLayout()
        Me.OptionsGroup.SuspendLayout()
        Me.MboxFilesGroup.SuspendLayout()
        Me.EncodingGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'AccountGroup
        '
        Me.AccountGroup.Controls.Add(Me.NativeAllMailCheck)
        Me.AccountGroup.Controls.Add(Me.AllMailBox)
        Me.AccountGroup.Controls.Add(Me.LabelingMethodLabel)
        Me.AccountGroup.Controls.Add(Me.FileNamesOption)
        Me.AccountGroup.Controls.Add(Me.prefs)
        Me.AccountGroup.Controls.Add(Me.getNest)
        Me.AccountGroup.Controls.Add(Me.NestedRootOption)
        Me.AccountGroup.Controls.Add(Me.tagger)
        Me.AccountGroup.Controls.Add(Me.getFile)
        Me.AccountGroup.Controls.Add(Me.OverrideLabelOption)
        Me.AccountGroup.Controls.Add(Me.NestRootBox)
        Me.AccountGroup.Controls.Add(Me.mboxPath)
        Me.AccountGroup.Controls.Add(Me.MailFolderLabel)
        Me.AccountGroup.Controls.Add(Me.password)
        Me.AccountGroup.Controls.Add(Me.ovLabel)
        Me.AccountGroup.Controls.Add(Me.PasswordLabel)
        Me.AccountGroup.Controls.Add(Me.AccountLabel)
        Me.AccountGroup.Controls.Add(Me.account)
        Me.AccountGroup.Location = New System.Drawing.Point(4, 3)
        Me.AccountGroup.Name = "AccountGroup"
        Me.AccountGroup.Size = New System.Drawing.Size(485, 213)
        Me.AccountGroup.TabIndex = 0
        Me.AccountGroup.TabStop = False
        Me.AccountGroup.Text = "Required Information"
        '
        'NativeAllMailCheck
        '
        Me.NativeAllMailCheck.AutoSize = True
        Me.NativeAllMailCheck.Location = New System.Drawing.Point(272, 40)
        Me.NativeAllMailCheck.Name = "NativeAllMailCheck"
        Me.NativeAllMailCheck.Size = New System.Drawing.Size(97, 17)
        Me.NativeAllMailCheck.TabIndex = 101
        Me.NativeAllMailCheck.Text = "Native 'All Mail'"
        Me.NativeAllMailCheck.UseVisualStyleBackColor = True
        '
        'AllMailBox
        '
        Me.AllMailBox.Location = New System.Drawing.Point(374, 38)
        Me.AllMailBox.Name = "AllMailBox"
        Me.AllMailBox.ReadOnly = True
        Me.AllMailBox.Size = New System.Drawing.Size(105, 20)
        Me.AllMailBox.TabIndex = 100
        '
        'LabelingMethodLabel
        '
        Me.LabelingMethodLabel.AutoSize = True
        Me.LabelingMethodLabel.Location = New System.Drawing.Point(6, 93)
        Me.LabelingMethodLabel.Name = "LabelingMethodLabel"
        Me.LabelingMethodLabel.Size = New System.Drawing.Size(163, 13)
        Me.LabelingMethodLabel.TabIndex = 99
        Me.LabelingMethodLabel.Text = "Please Choose Labeling Method:"
        '
        'FileNamesOption
        '
        Me.FileNamesOption.AutoSize = True
        Me.FileNamesOption.Location = New System.Drawing.Point(9, 167)
        Me.FileNamesOption.Name = "FileNamesOption"
        Me.FileNamesOption.Size = New System.Drawing.Size(137, 17)
        Me.FileNamesOption.TabIndex = 7
        Me.FileNamesOption.TabStop = True
        Me.FileNamesOption.Text = "GOOD OLD FileNames!"
        Me.FileNamesOption.UseVisualStyleBackColor = True
        '
        'prefs
        '
        Me.prefs.DropDownHeight = 333
        Me.prefs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.prefs.DropDownWidth = 1024
        Me.prefs.FormattingEnabled = True
        Me.prefs.IntegralHeight = False
        Me.prefs.Items.AddRange(New Object() {"Prefs.js file to get Tags from..."})
        Me.prefs.Location = New System.Drawing.Point(144, 186)
        Me.prefs.Name = "prefs"
        Me.prefs.Size = New System.Drawing.Size(335, 21)
        Me.prefs.TabIndex = 9
        '
        'getNest
        '
        Me.getNest.ActiveLinkColor = System.Drawing.Color.Black
        Me.getNest.AutoSize = True
        Me.getNest.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.getNest.LinkColor = System.Drawing.Color.Black
        Me.getNest.Location = New System.Drawing.Point(110, 146)
        Me.getNest.Name = "getNest"
        Me.getNest.Size = New System.Drawing.Size(19, 13)
        Me.getNest.TabIndex = 6
        Me.getNest.TabStop = True
        Me.getNest.Text = "..."
        Me.getNest.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.getNest.VisitedLinkColor = System.Drawing.Color.Black
        '
        'NestedRootOption
        '
        Me.NestedRootOption.AutoSize = True
        Me.NestedRootOption.Location = New System.Drawing.Point(9, 144)
        Me.NestedRootOption.Name = "NestedRootOption"
        Me.NestedRootOption.Size = New System.Drawing.Size(85, 17)
        Me.NestedRootOption.TabIndex = 5
        Me.NestedRootOption.TabStop = True
        Me.NestedRootOption.Text = "Nested-Root"
        Me.NestedRootOption.UseVisualStyleBackColor = True
        '
        'tagger
        '
        Me.tagger.AutoSize = True
        Me.tagger.Location = New System.Drawing.Point(9, 188)
        Me.tagger.Name = "tagger"
        Me.tagger.Size = New System.Drawing.Size(129, 17)
        Me.tagger.TabIndex = 8
        Me.tagger.Text = "Also, label using Tags"
        Me.tagger.UseVisualStyleBackColor = True
        '
        'getFile
        '
        Me.getFile.ActiveLinkColor = System.Drawing.Color.Black
        Me.getFile.AutoSize = True
        Me.getFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.getFile.LinkColor = System.Drawing.Color.Black
        Me.getFile.Location = New System.Drawing.Point(74, 63)
        Me.getFile.Name = "getFile"
        Me.getFile.Size = New System.Drawing.Size(19, 13)
        Me.getFile.TabIndex = 2
        Me.getFile.TabStop = True
        Me.getFile.Text = "..."
        Me.getFile.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.getFile.VisitedLinkColor = System.Drawing.Color.Black
        '
        'OverrideLabelOption
        '
        Me.OverrideLabelOption.AutoSize = True
        Me.OverrideLabelOption.Location = New System.Drawing.Point(9, 119)
        Me.OverrideLabelOption.Name = "OverrideLabelOption"
        Me.OverrideLabelOption.Size = New System.Drawing.Size(94, 17)
        Me.OverrideLabelOption.TabIndex = 3
        Me.OverrideLabelOption.TabStop = True
        Me.OverrideLabelOption.Text = "Override-Label"
        Me.OverrideLabelOption.UseVisualStyleBackColor = True
        '
        'NestRootBox
        '
        Me.NestRootBox.Enabled = False
        Me.NestRootBox.Location = New System.Drawing.Point(135, 143)
        Me.NestRootBox.Name = "NestRootBox"
        Me.NestRootBox.ReadOnly = True
        Me.NestRootBox.ShortcutsEnabled = False
        Me.NestRootBox.Size = New System.Drawing.Size(344, 20)
        Me.NestRootBox.TabIndex = 99
        '
        'mboxPath
        '
        Me.mboxPath.Enabled = False
        Me.mboxPath.Location = New System.Drawing.Point(104, 60)
        Me.mboxPath.Name = "mboxPath"
        Me.mboxPath.ReadOnly = True
        Me.mboxPath.ShortcutsEnabled = False
        Me.mboxPath.Size = New System.Drawing.Size(375, 20)
        Me.mboxPath.TabIndex = 99
        '
        'MailFolderLabel
        '
        Me.MailFolderLabel.AutoSize = True
        Me.MailFolderLabel.Location = New System.Drawing.Point(6, 63)
        Me.MailFolderLabel.Name = "MailFolderLabel"
        Me.MailFolderLabel.Size = New System.Drawing.Size(58, 13)
        Me.MailFolderLabel.TabIndex = 99
        Me.MailFolderLabel.Text = "Mail Folder"
        '
        'password
        '
        Me.password.Location = New System.Drawing.Point(104, 38)
        Me.password.Name = "password"
        Me.password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(8226)
        Me.password.Size = New System.Drawing.Size(161, 20)
        Me.password.TabIndex = 1
        '
        'ovLabel
        '
        Me.ovLabel.Location = New System.Drawing.Point(135, 118)
        Me.ovLabel.MaxLength = 225
        Me.ovLabel.Name = "ovLabel"
        Me.ovLabel.Size = New System.Drawing.Size(344, 20)
        Me.ovLabel.TabIndex = 4
        '
        'PasswordLabel
        '
        Me.PasswordLabel.AutoSize = True
        Me.PasswordLabel.Location = New System.Drawing.Point(6, 41)
        Me.PasswordLabel.Name = "PasswordLabel"
        Me.PasswordLabel.Size = New System.Drawing.Size(53, 13)
        Me.PasswordLabel.TabIndex = 99
        Me.PasswordLabel.Text = "Password"
        '
        'AccountLabel
        '
        Me.AccountLabel.AutoSize = True
        Me.AccountLabel.Location = New System.Drawing.Point(6, 16)
        Me.AccountLabel.Name = "AccountLabel"
        Me.AccountLabel.Size = New System.Drawing.Size(92, 13)
        Me.AccountLabel.TabIndex = 99
        Me.AccountLabel.Text = "Full Email Address"
        '
        'account
        '
        Me.account.Location = New System.Drawing.Point(104, 16)
        Me.account.Name = "account"
        Me.account.Size = New System.Drawing.Size(375, 20)
        Me.account.TabIndex = 0
        '
        'ProgressGroup
        '
        Me.ProgressGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ProgressGroup.Controls.Add(Me.SizeCaptionLabel)
        Me.ProgressGroup.Controls.Add(Me.SizeLabel)
        Me.ProgressGroup.Controls.Add(Me.UploadCaptionLabel)
        Me.ProgressGroup.Controls.Add(Me.MsgCaptionLabel)
        Me.ProgressGroup.Controls.Add(Me.UploadCountLabel)
        Me.ProgressGroup.Controls.Add(Me.MsgCountLabel)
        Me.ProgressGroup.Controls.Add(Me.UploadProgressBar)
        Me.ProgressGroup.Controls.Add(Me.progress)
        Me.ProgressGroup.Location = New System.Drawing.Point(139, 216)
        Me.ProgressGroup.Name = "ProgressGroup"
        Me.ProgressGroup.Size = New System.Drawing.Size(350, 276)
        Me.ProgressGroup.TabIndex = 99
        Me.ProgressGroup.TabStop = False
        Me.ProgressGroup.Text = "Progress Information"
        '
        'SizeCaptionLabel
        '
        Me.SizeCaptionLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SizeCaptionLabel.AutoSize = True
        Me.SizeCaptionLabel.Location = New System.Drawing.Point(105, 235)
        Me.SizeCaptionLabel.Name = "SizeCaptionLabel"
        Me.SizeCaptionLabel.Size = New System.Drawing.Size(46, 13)
        Me.SizeCaptionLabel.TabIndex = 8
        Me.SizeCaptionLabel.Text = "size(kb):"
        Me.SizeCaptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SizeLabel
        '
        Me.SizeLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SizeLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SizeLabel.Location = New System.Drawing.Point(159, 234)
        Me.SizeLabel.Name = "SizeLabel"
        Me.SizeLabel.Size = New System.Drawing.Size(54, 16)
        Me.SizeLabel.TabIndex = 7
        Me.SizeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UploadCaptionLabel
        '
        Me.UploadCaptionLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UploadCaptionLabel.AutoSize = True
        Me.UploadCaptionLabel.Location = New System.Drawing.Point(219, 235)
        Me.UploadCaptionLabel.Name = "UploadCaptionLabel"
        Me.UploadCaptionLabel.Size = New System.Drawing.Size(54, 13)
        Me.UploadCaptionLabel.TabIndex = 6
        Me.UploadCaptionLabel.Text = "to-upload:"
        Me.UploadCaptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'MsgCaptionLabel
        '
        Me.MsgCaptionLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.MsgCaptionLabel.AutoSize = True
        Me.MsgCaptionLabel.Location = New System.Drawing.Point(3, 235)
        Me.MsgCaptionLabel.Name = "MsgCaptionLabel"
        Me.MsgCaptionLabel.Size = New System.Drawing.Size(29, 13)
        Me.MsgCaptionLabel.TabIndex = 5
        Me.MsgCaptionLabel.Text = "msg:"
        Me.MsgCaptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UploadCountLabel
        '
        Me.UploadCountLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UploadCountLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.UploadCountLabel.Location = New System.Drawing.Point(282, 233)
        Me.UploadCountLabel.Name = "UploadCountLabel"
        Me.UploadCountLabel.Size = New System.Drawing.Size(63, 18)
        Me.UploadCountLabel.TabIndex = 4
        Me.UploadCountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'MsgCountLabel
        '
        Me.MsgCountLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.MsgCountLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.MsgCountLabel.Location = New System.Drawing.Point(35, 233)
        Me.MsgCountLabel.Name = "MsgCountLabel"
        Me.MsgCountLabel.Size = New System.Drawing.Size(64, 16)
        Me.MsgCountLabel.TabIndex = 3
        Me.MsgCountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UploadProgressBar
        '
        Me.UploadProgressBar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UploadProgressBar.Location = New System.Drawing.Point(5, 253)
        Me.UploadProgressBar.Name = "UploadProgressBar"
        Me.UploadProgressBar.Size = New System.Drawing.Size(339, 17)
        Me.UploadProgressBar.Step = 1
        Me.UploadProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.UploadProgressBar.TabIndex = 1
        '
        'progress
        '
        Me.progress.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.progress.BackColor = System.Drawing.SystemColors.Control
        Me.progress.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.progress.ForeColor = System.Drawing.Color.Black
        Me.progress.Location = New System.Drawing.Point(5, 19)
        Me.progress.Multiline = True
        Me.progress.Name = "progress"
        Me.progress.ReadOnly = True
        Me.progress.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.progress.Size = New System.Drawing.Size(339, 211)
        Me.progress.TabIndex = 3
        Me.progress.Text = resources.GetString("progress.Text")
        '
        'Play
        '
        Me.Play.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Play.Location = New System.Drawing.Point(5, 19)
        Me.Play.Name = "Play"
        Me.Play.Size = New System.Drawing.Size(123, 58)
        Me.Play.TabIndex = 2
        Me.Play.Text = "Start Filing!"
        Me.Play.UseVisualStyleBackColor = True
        '
        'tradeMark
        '
        Me.tradeMark.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tradeMark.Location = New System.Drawing.Point(4, 498)
        Me.tradeMark.Multiline = True
        Me.tradeMark.Name = "tradeMark"
        Me.tradeMark.ReadOnly = True
        Me.tradeMark.Size = New System.Drawing.Size(485, 17)
        Me.tradeMark.TabIndex = 4
        Me.tradeMark.Text = "Licensed by Toolsmith.Example under GNU General Public License (GPLv3). All rights re" & _
            "served."
        '
        'Cancel
        '
        Me.Cancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cancel.Location = New System.Drawing.Point(5, 83)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(123, 23)
        Me.Cancel.TabIndex = 3
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'persona
        '
        Me.persona.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.persona.AutoSize = True
        Me.persona.Location = New System.Drawing.Point(495, 501)
        Me.persona.Name = "persona"
        Me.persona.Size = New System.Drawing.Size(267, 13)
        Me.persona.TabIndex = 4
        Me.persona.TabStop = True
        Me.persona.Text = "Toolsmith.Example: updated GWFTB versions and more..."
        Me.persona.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'yesLog
        '
        Me.yesLog.AutoSize = True
        Me.yesLog.Location = New System.Drawing.Point(9, 112)
        Me.yesLog.Name = "yesLog"
        Me.yesLog.Size = New System.Drawing.Size(92, 17)
        Me.yesLog.TabIndex = 0
        Me.yesLog.Text = "Detailed Log?"
        Me.yesLog.UseVisualStyleBackColor = True
        '
        'OptionsGroup
        '
        Me.OptionsGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OptionsGroup.Controls.Add(Me.Play)
        Me.OptionsGroup.Controls.Add(Me.yesLog)
        Me.OptionsGroup.Controls.Add(Me.Cancel)
        Me.OptionsGroup.Location = New System.Drawing.Point(4, 357)
        Me.OptionsGroup.Name = "OptionsGroup"
        Me.OptionsGroup.Size = New System.Drawing.Size(134, 135)
        Me.OptionsGroup.TabIndex = 3
        Me.OptionsGroup.TabStop = False
        Me.OptionsGroup.Text = "Options"
        '
        'FolderDialog
        '
        Me.FolderDialog.Description = "Select a Scan-Root or a Nested-Root..."
        '
        'MboxFilesGroup
        '
        Me.MboxFilesGroup.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MboxFilesGroup.Controls.Add(Me.MboxList)
        Me.MboxFilesGroup.Location = New System.Drawing.Point(492, 3)
        Me.MboxFilesGroup.Name = "MboxFilesGroup"
        Me.MboxFilesGroup.Size = New System.Drawing.Size(333, 469)
        Me.MboxFilesGroup.TabIndex = 2
        Me.MboxFilesGroup.TabStop = False
        Me.MboxFilesGroup.Text = "Detected mbox Files"
        '
        'MboxList
        '
        Me.MboxList.BackColor = System.Drawing.SystemColors.Control
        Me.MboxList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.MboxList.CheckOnClick = True
        Me.MboxList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MboxList.FormattingEnabled = True
        Me.MboxList.HorizontalScrollbar = True
        Me.MboxList.Location = New System.Drawing.Point(3, 16)
        Me.MboxList.Name = "MboxList"
        Me.MboxList.Size = New System.Drawing.Size(327, 450)
        Me.MboxList.Sorted = True
        Me.MboxList.TabIndex = 0
        '
        'toggler
        '
        Me.toggler.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.toggler.AutoCheck = False
        Me.toggler.AutoSize = True
        Me.toggler.Location = New System.Drawing.Point(492, 475)
        Me.toggler.Name = "toggler"
        Me.toggler.Size = New System.Drawing.Size(70, 17)
        Me.toggler.TabIndex = 98
        Me.toggler.TabStop = False
        Me.toggler.Text = "Select All"
        Me.toggler.UseVisualStyleBackColor = True
        '
        'EncodingGroup
        '
        Me.EncodingGroup.Controls.Add(Me.validateEnc)
        Me.EncodingGroup.Controls.Add(Me.CodePageLabel)
        Me.EncodingGroup.Controls.Add(Me.EncodingHintLabel)
        Me.EncodingGroup.Controls.Add(Me.CodePageBox)
        Me.EncodingGroup.Location = New System.Drawing.Point(4, 216)
        Me.EncodingGroup.Name = "EncodingGroup"
        Me.EncodingGroup.Size = New System.Drawing.Size(134, 135)
        Me.EncodingGroup.TabIndex = 1
        Me.EncodingGroup.TabStop = False
        Me.EncodingGroup.Text = "Encoding?"
        '
        'validateEnc
        '
        Me.validateEnc.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.validateEnc.Location = New System.Drawing.Point(5, 104)
        Me.validateEnc.Name = "validateEnc"
        Me.validateEnc.Size = New System.Drawing.Size(123, 25)
        Me.validateEnc.TabIndex = 4
        Me.validateEnc.Text = "Validate Encoding"
        Me.validateEnc.UseVisualStyleBackColor = True
        '
        'CodePageLabel
        '
        Me.CodePageLabel.Location = New System.Drawing.Point(3, 86)
        Me.CodePageLabel.Name = "CodePageLabel"
        Me.CodePageLabel.Size = New System.Drawing.Size(126, 15)
        Me.CodePageLabel.TabIndex = 2
        Me.CodePageLabel.Text = "CP: "
        '
        'EncodingHintLabel
        '
        Me.EncodingHintLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EncodingHintLabel.Location = New System.Drawing.Point(6, 16)
        Me.EncodingHintLabel.Name = "EncodingHintLabel"
        Me.EncodingHintLabel.Size = New System.Drawing.Size(122, 43)
        Me.EncodingHintLabel.TabIndex = 1
        Me.EncodingHintLabel.Text = "Choose encoding, or enter your own CodePage"
        '
        'CodePageBox
        '
        Me.CodePageBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CodePageBox.FormattingEnabled = True
        Me.CodePageBox.Items.AddRange(New Object() {"From System", "UTF-8"})
        Me.CodePageBox.Location = New System.Drawing.Point(6, 62)
        Me.CodePageBox.Name = "CodePageBox"
        Me.CodePageBox.Size = New System.Drawing.Size(123, 21)
        Me.CodePageBox.TabIndex = 1
        '
        'CreditsLink
        '
        Me.CreditsLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CreditsLink.AutoSize = True
        Me.CreditsLink.Location = New System.Drawing.Point(784, 501)
        Me.CreditsLink.Name = "CreditsLink"
        Me.CreditsLink.Size = New System.Drawing.Size(39, 13)
        Me.CreditsLink.TabIndex = 100
        Me.CreditsLink.TabStop = True
        Me.CreditsLink.Text = "Credits"
        Me.CreditsLink.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'MailFilerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(829, 517)
        Me.Controls.Add(Me.CreditsLink)
        Me.Controls.Add(Me.EncodingGroup)
        Me.Controls.Add(Me.toggler)
        Me.Controls.Add(Me.MboxFilesGroup)
        Me.Controls.Add(Me.OptionsGroup)
        Me.Controls.Add(Me.persona)
        Me.Controls.Add(Me.tradeMark)
        Me.Controls.Add(Me.ProgressGroup)
        Me.Controls.Add(Me.AccountGroup)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MailFilerForm"
        Me.Text = "Toolsmith.Example - GWFTB v2.9: Last GPL Version"
        Me.AccountGroup.ResumeLayout(False)
        Me.AccountGroup.PerformLayout()
        Me.ProgressGroup.ResumeLayout(False)
        Me.ProgressGroup.PerformLayout()
        Me.OptionsGroup.ResumeLayout(False)
        Me.OptionsGroup.PerformLayout()
        Me.MboxFilesGroup.ResumeLayout(False)
        Me.EncodingGroup.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AccountGroup As System.Windows.Forms.GroupBox
    Friend WithEvents account As System.Windows.Forms.TextBox
    Friend WithEvents AccountLabel As System.Windows.Forms.Label
    Friend WithEvents password As System.Windows.Forms.TextBox
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents MailFolderLabel As System.Windows.Forms.Label
    Friend WithEvents mboxPath As System.Windows.Forms.TextBox
    Friend WithEvents getFile As System.Windows.Forms.LinkLabel
    Friend WithEvents ProgressGroup As System.Windows.Forms.GroupBox
    Friend WithEvents Play As System.Windows.Forms.Button
    Friend WithEvents progress As System.Windows.Forms.TextBox
    Friend WithEvents UploadProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents tradeMark As System.Windows.Forms.TextBox
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents persona As System.Windows.Forms.LinkLabel
    Friend WithEvents yesLog As System.Windows.Forms.CheckBox
    Friend WithEvents OptionsGroup As System.Windows.Forms.GroupBox
    Friend WithEvents FolderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents MboxFilesGroup As System.Windows.Forms.GroupBox
    Friend WithEvents MboxList As System.Windows.Forms.CheckedListBox
    Friend WithEvents toggler As System.Windows.Forms.CheckBox
    Friend WithEvents tagger As System.Windows.Forms.CheckBox
    Friend WithEvents prefs As System.Windows.Forms.ComboBox
    Friend WithEvents ovLabel As System.Windows.Forms.TextBox
    Friend WithEvents OverrideLabelOption As System.Windows.Forms.RadioButton
    Friend WithEvents getNest As System.Windows.Forms.LinkLabel
    Friend WithEvents NestRootBox As System.Windows.Forms.TextBox
    Friend WithEvents NestedRootOption As System.Windows.Forms.RadioButton
    Friend WithEvents FileNamesOption As System.Windows.Forms.RadioButton
    Friend WithEvents LabelingMethodLabel As System.Windows.Forms.Label
    Friend WithEvents EncodingGroup As System.Windows.Forms.GroupBox
    Friend WithEvents CodePageBox As System.Windows.Forms.ComboBox
    Friend WithEvents EncodingHintLabel As System.Windows.Forms.Label
    Friend WithEvents CodePageLabel As System.Windows.Forms.Label
    Friend WithEvents validateEnc As System.Windows.Forms.Button
    Friend WithEvents MsgCountLabel As System.Windows.Forms.Label
    Friend WithEvents UploadCountLabel As System.Windows.Forms.Label
    Friend WithEvents MsgCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents UploadCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents SizeCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents SizeLabel As System.Windows.Forms.Label
    Friend WithEvents CreditsLink As System.Windows.Forms.LinkLabel
    Friend WithEvents AllMailBox As System.Windows.Forms.TextBox
    Friend WithEvents NativeAllMailCheck As System.Windows.Forms.CheckBox

End Class
