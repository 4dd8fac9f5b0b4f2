Namespace Workspace
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SDELoginChecker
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SDELoginChecker))
        Me.LabelServer = New System.Windows.Forms.Label()
        Me.LabelInstance = New System.Windows.Forms.Label()
        Me.LabelDatabase = New System.Windows.Forms.Label()
        Me.TextBoxServer = New System.Windows.Forms.TextBox()
        Me.TextBoxInstance = New System.Windows.Forms.TextBox()
        Me.TextBoxDatabase = New System.Windows.Forms.TextBox()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.CheckBoxWindowsAuthentication = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.OSAOption = New System.Windows.Forms.RadioButton()
        Me.DBAOption = New System.Windows.Forms.RadioButton()
        Me.TextBoxPassword = New System.Windows.Forms.TextBox()
        Me.TextBoxUsername = New System.Windows.Forms.TextBox()
        Me.LabelPassword = New System.Windows.Forms.Label()
        Me.LabelUsername = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtVersion = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelServer
        '
        resources.ApplyResources(Me.LabelServer, "LabelServer")
        Me.LabelServer.Name = "LabelServer"
        '
        'LabelInstance
        '
        resources.ApplyResources(Me.LabelInstance, "LabelInstance")
        Me.LabelInstance.Name = "LabelInstance"
        '
        'LabelDatabase
        '
        resources.ApplyResources(Me.LabelDatabase, "LabelDatabase")
        Me.LabelDatabase.Name = "LabelDatabase"
        '
        'TextBoxServer
        '
        resources.ApplyResources(Me.TextBoxServer, "TextBoxServer")
        Me.TextBoxServer.Name = "TextBoxServer"
        '
        'TextBoxInstance
        '
        resources.ApplyResources(Me.TextBoxInstance, "TextBoxInstance")
        Me.TextBoxInstance.Name = "TextBoxInstance"
        '
        'TextBoxDatabase
        '
        resources.ApplyResources(Me.TextBoxDatabase, "TextBoxDatabase")
        Me.TextBoxDatabase.Name = "TextBoxDatabase"
        '
        'ButtonOK
        '
        resources.ApplyResources(Me.ButtonOK, "ButtonOK")
        Me.ButtonOK.Name = "ButtonOK"
        '
        'ButtonCancel
        '
        resources.ApplyResources(Me.ButtonCancel, "ButtonCancel")
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Name = "ButtonCancel"
        '
        'CheckBoxWindowsAuthentication
        '
        resources.ApplyResources(Me.CheckBoxWindowsAuthentication, "CheckBoxWindowsAuthentication")
        Me.CheckBoxWindowsAuthentication.Name = "CheckBoxWindowsAuthentication"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.OSAOption)
        Me.GroupBox1.Controls.Add(Me.DBAOption)
        Me.GroupBox1.Controls.Add(Me.TextBoxPassword)
        Me.GroupBox1.Controls.Add(Me.TextBoxUsername)
        Me.GroupBox1.Controls.Add(Me.LabelPassword)
        Me.GroupBox1.Controls.Add(Me.LabelUsername)
        Me.GroupBox1.ForeColor = System.Drawing.Color.Black
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'OSAOption
        '
        resources.ApplyResources(Me.OSAOption, "OSAOption")
        Me.OSAOption.Checked = True
        Me.OSAOption.Name = "OSAOption"
        Me.OSAOption.TabStop = True
        Me.OSAOption.UseVisualStyleBackColor = True
        '
        'DBAOption
        '
        resources.ApplyResources(Me.DBAOption, "DBAOption")
        Me.DBAOption.Name = "DBAOption"
        Me.DBAOption.UseVisualStyleBackColor = True
        '
        'TextBoxPassword
        '
        Me.TextBoxPassword.BackColor = System.Drawing.SystemColors.Control
        resources.ApplyResources(Me.TextBoxPassword, "TextBoxPassword")
        Me.TextBoxPassword.Name = "TextBoxPassword"
        '
        'TextBoxUsername
        '
        Me.TextBoxUsername.BackColor = System.Drawing.Color.Gainsboro
        resources.ApplyResources(Me.TextBoxUsername, "TextBoxUsername")
        Me.TextBoxUsername.HideSelection = False
        Me.TextBoxUsername.Name = "TextBoxUsername"
        '
        'LabelPassword
        '
        resources.ApplyResources(Me.LabelPassword, "LabelPassword")
        Me.LabelPassword.Name = "LabelPassword"
        '
        'LabelUsername
        '
        resources.ApplyResources(Me.LabelUsername, "LabelUsername")
        Me.LabelUsername.Name = "LabelUsername"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtVersion)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.ForeColor = System.Drawing.Color.Black
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'txtVersion
        '
        Me.txtVersion.BackColor = System.Drawing.SystemColors.Window
        resources.ApplyResources(Me.txtVersion, "txtVersion")
        Me.txtVersion.Name = "txtVersion"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'SDELoginChecker
        '
        Me.AcceptButton = Me.ButtonOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.ButtonCancel
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckBoxWindowsAuthentication)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.TextBoxDatabase)
        Me.Controls.Add(Me.TextBoxInstance)
        Me.Controls.Add(Me.TextBoxServer)
        Me.Controls.Add(Me.LabelDatabase)
        Me.Controls.Add(Me.LabelInstance)
        Me.Controls.Add(Me.LabelServer)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SDELoginChecker"
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelServer As System.Windows.Forms.Label
    Friend WithEvents LabelInstance As System.Windows.Forms.Label
    Friend WithEvents LabelDatabase As System.Windows.Forms.Label
    Friend WithEvents TextBoxServer As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxInstance As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxDatabase As System.Windows.Forms.TextBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OSAOption As System.Windows.Forms.RadioButton
    Friend WithEvents DBAOption As System.Windows.Forms.RadioButton
    Friend WithEvents TextBoxPassword As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxUsername As System.Windows.Forms.TextBox
    Friend WithEvents LabelPassword As System.Windows.Forms.Label
    Friend WithEvents LabelUsername As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtVersion As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxWindowsAuthentication As System.Windows.Forms.CheckBox
End Class
End Namespace
