Partial Class Form_DataLoader
    Inherits ZalvaRen.Cimera.Controls.CimeraForm

    Friend WithEvents cmdClearLog As System.Windows.Forms.Button
    Friend WithEvents cboLogLevel As Infragistics.Win.UltraWinEditors.UltraComboEditor

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    Friend WithEvents txtFilepath As System.Windows.Forms.TextBox
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents txtMessages As System.Windows.Forms.TextBox
    Friend WithEvents FileBrowser As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmdLoad As System.Windows.Forms.Button
    Friend WithEvents cmdValidate As System.Windows.Forms.Button
    Friend WithEvents chkContinueAfterFailure As System.Windows.Forms.CheckBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form_DataLoader))
        Me.txtFilepath = New System.Windows.Forms.TextBox
        Me.cmdBrowse = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.cmdClearLog = New System.Windows.Forms.Button
        Me.cmdValidate = New System.Windows.Forms.Button
        Me.chkContinueAfterFailure = New System.Windows.Forms.CheckBox
        Me.cmdLoad = New System.Windows.Forms.Button
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.txtMessages = New System.Windows.Forms.TextBox
        Me.FileBrowser = New System.Windows.Forms.OpenFileDialog
        Me.cboLogLevel = New Infragistics.Win.UltraWinEditors.UltraComboEditor
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.cboLogLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtFilepath
        '
        Me.txtFilepath.Location = New System.Drawing.Point(8, 8)
        Me.txtFilepath.Name = "txtFilepath"
        Me.txtFilepath.Size = New System.Drawing.Size(480, 20)
        Me.txtFilepath.TabIndex = 0
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(496, 8)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(56, 24)
        Me.cmdBrowse.TabIndex = 1
        Me.cmdBrowse.Text = "Browse"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.cboLogLevel)
        Me.Panel1.Controls.Add(Me.cmdClearLog)
        Me.Panel1.Controls.Add(Me.cmdValidate)
        Me.Panel1.Controls.Add(Me.chkContinueAfterFailure)
        Me.Panel1.Controls.Add(Me.cmdLoad)
        Me.Panel1.Controls.Add(Me.cmdBrowse)
        Me.Panel1.Controls.Add(Me.txtFilepath)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(560, 72)
        Me.Panel1.TabIndex = 2
        '
        'cmdClearLog
        '
        Me.cmdClearLog.Location = New System.Drawing.Point(479, 40)
        Me.cmdClearLog.Name = "cmdClearLog"
        Me.cmdClearLog.Size = New System.Drawing.Size(73, 23)
        Me.cmdClearLog.TabIndex = 6
        Me.cmdClearLog.Text = "Clear Log"
        '
        'cmdValidate
        '
        Me.cmdValidate.Enabled = False
        Me.cmdValidate.Location = New System.Drawing.Point(8, 40)
        Me.cmdValidate.Name = "cmdValidate"
        Me.cmdValidate.Size = New System.Drawing.Size(63, 23)
        Me.cmdValidate.TabIndex = 5
        Me.cmdValidate.Text = "Validate"
        '
        'chkContinueAfterFailure
        '
        Me.chkContinueAfterFailure.Location = New System.Drawing.Point(160, 40)
        Me.chkContinueAfterFailure.Name = "chkContinueAfterFailure"
        Me.chkContinueAfterFailure.Size = New System.Drawing.Size(216, 24)
        Me.chkContinueAfterFailure.TabIndex = 3
        Me.chkContinueAfterFailure.Text = "Continue to load items after a failure"
        '
        'cmdLoad
        '
        Me.cmdLoad.Enabled = False
        Me.cmdLoad.Location = New System.Drawing.Point(76, 40)
        Me.cmdLoad.Name = "cmdLoad"
        Me.cmdLoad.Size = New System.Drawing.Size(64, 23)
        Me.cmdLoad.TabIndex = 2
        Me.cmdLoad.Text = "Load"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.txtMessages)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 72)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(560, 151)
        Me.Panel2.TabIndex = 3
        '
        'txtMessages
        '
        Me.txtMessages.BackColor = System.Drawing.Color.White
        Me.txtMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessages.Location = New System.Drawing.Point(0, 0)
        Me.txtMessages.MaxLength = 0
        Me.txtMessages.Multiline = True
        Me.txtMessages.Name = "txtMessages"
        Me.txtMessages.ReadOnly = True
        Me.txtMessages.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMessages.Size = New System.Drawing.Size(560, 151)
        Me.txtMessages.TabIndex = 0
        '
        'cboLogLevel
        '
        Me.cboLogLevel.Location = New System.Drawing.Point(400, 41)
        Me.cboLogLevel.Name = "cboLogLevel"
        Me.cboLogLevel.Size = New System.Drawing.Size(73, 21)
        Me.cboLogLevel.TabIndex = 7
        Me.cboLogLevel.Text = "Warning"
        '
        'Form_DataLoader
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(560, 223)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(568, 150)
        Me.Name = "Form_DataLoader"
        Me.Text = "Cimera Data Loader"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.cboLogLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
