' Presents a Windows Forms dialog that gathers SDE connection parameters and opens a geodatabase
' workspace from them. The constructors only fill the dialog's controls, from a property set, an
' existing workspace, a connection file or plain strings. The public properties read and write
' those controls directly, so the controls are the one store of connection state. When OK is
' pressed, CreateWorkspace packs the control values into a property set through SDEWorkspace,
' opens the workspace and passes the same values to its factory as default connection info. Failed
' attempts are counted, and the dialog cancels itself once the limit is reached.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Namespace Workspace
Public Class SDELoginChecker
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Version used when a caller supplies none, and always used by the three-argument OSA
    ''' constructor.
    ''' </summary>
    Private Const DEFAULTVERSION As String = "SDE.DEFAULT"

    Private m_Workspace As IWorkspace

    ''' <summary>
    ''' Number of failed OK presses so far. It starts at zero and is never reset.
    ''' </summary>
    Private LoginCount As Integer
    ''' <summary>
    ''' With a limit of 3, failures at counts 0, 1 and 2 each show an error and add one. The fourth
    ''' failure, at count 3, cancels and closes the dialog.
    ''' </summary>
    Private Const MaxLoginAttempts As Integer = 3
    Private m_ArcFactory As IArcObjectsFactory

    Public Sub New()
        MyBase.New()

        ' Every other constructor chains here through Me.New, so the license and the controls
        ' exist before any property writes to a text box.
        LicenseSingleton.LicenseApplication()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Public Sub New(ByVal sdeConnection As IPropertySet)
        Me.New()
        SetConnectionDetails(sdeConnection)
    End Sub

    Public Sub New(ByVal arcFactory As IArcObjectsFactory)
        Me.New()
        Me.m_ArcFactory = arcFactory
    End Sub

    ''' <summary>
    ''' Created on first read when no factory was injected. CreateWorkspace reads this, so a factory
    ''' set before OK is the one used.
    ''' </summary>
    Public Property ArcFactory() As IArcObjectsFactory
        Get
            If Me.m_ArcFactory Is Nothing Then
                Me.m_ArcFactory = New ArcObjectsFactory()
            End If

            Return Me.m_ArcFactory
        End Get
        Set(ByVal value As IArcObjectsFactory)
            Me.m_ArcFactory = value
        End Set
    End Property
    ''' <summary>
    ''' Fields are read only when the set holds more than one property. If any read throws, the
    ''' error is swallowed and the controls set before it keep their values. The password is never
    ''' taken from the set.
    ''' </summary>
    Private Sub SetConnectionDetails(ByVal sdeConnection As IPropertySet)
        'Set visible value in the connection window
        Try
            If sdeConnection.Count > 1 Then
                Me.Server = sdeConnection.GetProperty("SERVER").ToString
                Me.Service = sdeConnection.GetProperty("INSTANCE").ToString
                Me.Database = sdeConnection.GetProperty("DATABASE").ToString
                Me.Version = sdeConnection.GetProperty("VERSION").ToString

                ' Any mode other than the exact text "OSA" is treated as a user login, and the
                ' USER value is shown.
                If sdeConnection.GetProperty("AUTHENTICATION_MODE").ToString = "OSA" Then
                    Me.OSA = True
                    Me.Username = String.Empty
                    Me.Password = String.Empty
                Else
                    Me.OSA = False
                    Me.Username = sdeConnection.GetProperty("USER").ToString
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Sub New(ByVal serverName As String, ByVal serviceValue As String, ByVal databaseName As String, ByVal userName As String, ByVal password As String, ByVal version As String)
        Me.New()
        Try
            Me.Server = serverName
            Me.Service = serviceValue
            Me.Database = databaseName

            ' An empty or Nothing version falls back to SDE.DEFAULT.
            If String.IsNullOrEmpty(version) Then
                Me.Version = DEFAULTVERSION
            Else
                Me.Version = version
            End If

            'OSA access has no username or password
            If String.IsNullOrEmpty(userName) AndAlso String.IsNullOrEmpty(password) Then
                ' OSA is chosen only when both username and password are empty. A username with an
                ' empty password, or the reverse, gives a user login with both values stored.
                Me.OSA = True
            Else
                Me.OSA = False
                Me.Username = userName
                Me.Password = password
            End If
        Catch ex As System.Exception
            MessageBox.Show("An Error has occurred in SDEConnectionCollection:New constructing SDE connection parameters " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' New Instance of SDE Object for OSA connection type
    ''' </summary>
    ''' <param name="serverName"></param>
    ''' <param name="serviceValue"></param>
    ''' <param name="databaseName"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal serverName As String, ByVal serviceValue As String, ByVal databaseName As String)
        ' Errors while filling the controls are swallowed here, unlike the six-argument
        ' constructor, which reports them.
        Me.New()
        Try
            Me.Server = serverName
            Me.Service = serviceValue
            Me.Database = databaseName
            Me.Version = DEFAULTVERSION
            Me.OSA = True

        Catch
        End Try
    End Sub
    Public Sub New(ByVal sdeWorkspace As IWorkspace)
        ' Reuses the property-set path, so the displayed values come from the workspace's own
        ' ConnectionProperties.
        Me.New(sdeWorkspace.ConnectionProperties)
    End Sub

    Public Sub New(ByVal sdeFile As System.IO.FileInfo)
        Me.New()
        Dim sdeworkspace As SDEWorkspace = New SDEWorkspace()
        ' The file is turned into a property set by SDEWorkspace, then shown through the same
        ' rules as a property set passed in directly.
        SetConnectionDetails(sdeworkspace.GetPropertySet(sdeFile))
    End Sub

    ''' <summary>
    ''' Domain and user joined by a backslash, for example DOMAIN and jsmith give "DOMAIN\jsmith".
    ''' </summary>
    Public ReadOnly Property DomainName() As String
        Get
            Return System.Environment.UserDomainName + "\" + DomainUserName
        End Get
    End Property

    Public ReadOnly Property DomainUserName() As String
        Get
            Return System.Environment.UserName
        End Get
    End Property
    Public Property OSA() As Boolean
        Get
            Return Me.OSAOption.Checked
        End Get
        Set(ByVal Value As Boolean)
            ' The guard lets the setter be called before the control exists. The getter has no
            ' such guard.
            If Not Me.OSAOption Is Nothing Then
                Me.OSAOption.Checked = Value
            End If
        End Set
    End Property

    Public Property Version() As String
        Get
            Return Me.txtVersion.Text
        End Get
        Set(ByVal Value As String)
            Me.txtVersion.Text = Value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return Me.TextBoxServer.Text
        End Get
        Set(ByVal Value As String)
            Me.TextBoxServer.Text = Value
        End Set
    End Property

    Public Property Service() As String
        Get
            Return Me.TextBoxInstance.Text
        End Get
        Set(ByVal Value As String)
            Me.TextBoxInstance.Text = Value
        End Set
    End Property

    Public Property Database() As String
        Get
            Return Me.TextBoxDatabase.Text
        End Get
        Set(ByVal Value As String)
            Me.TextBoxDatabase.Text = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return Me.TextBoxUsername.Text
        End Get
        Set(ByVal Value As String)
            Me.TextBoxUsername.Text = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me.TextBoxPassword.Text
        End Get

        Protected Set(ByVal Value As String)
            Me.TextBoxPassword.Text = Value
        End Set
    End Property

    Public ReadOnly Property Workspace() As IWorkspace
        Get
            ' The workspace is opened once and then cached. Later edits to the controls do not
            ' reopen it; only the OK handler replaces it. A Nothing result is retried on the next
            ' read.
            If m_Workspace Is Nothing Then
                m_Workspace = CreateWorkspace()
            End If

            Return m_Workspace
        End Get
    End Property
    ''' <summary>
    ''' A fresh property set is built on every read from the current control values, with OSA taken
    ''' straight from the option control.
    ''' </summary>
    Public ReadOnly Property PropertySet() As IPropertySet
        Get
            Dim SDEWorkspace As SDEWorkspace = New SDEWorkspace()
            Return SDEWorkspace.SetPropertySet(Me.Server, Me.Service, Me.Database, Me.Version, Me.OSAOption.Checked, Me.Username, Me.Password)
        End Get
    End Property
    Private Sub CheckBoxWindowsAuthentication_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxWindowsAuthentication.CheckStateChanged
        ' Toggling the box always clears the password. When it is checked, the username becomes
        ' DomainName, the password box is disabled and holds a single backslash.
        TextBoxPassword.Text = ""
        TextBoxPassword.Enabled = Not CheckBoxWindowsAuthentication.Checked
        If CheckBoxWindowsAuthentication.Checked Then
            TextBoxUsername.Text = DomainName
            TextBoxPassword.Text = "\"
        End If
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            Me.Refresh()

            ' Each press opens a new workspace from the current values, replacing any cached one.
            m_Workspace = CreateWorkspace()
            If m_Workspace Is Nothing Then
                ' Below the limit the user is warned and may edit and retry. At the limit the
                ' dialog closes with Cancel.
                If Me.LoginCount < MaxLoginAttempts Then
                    Me.Cursor = Cursors.Default
                    MessageBox.Show(MLString.ml_string(60, "Error with the SDE parameters."), MLString.ml_string(61, "Attention"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    Me.Cursor = Cursors.Default
                    Me.LoginCount = Me.LoginCount + 1
                Else
                    If Me.LoginCount >= MaxLoginAttempts Then
                        Me.Cursor = Cursors.Default
                        Me.DialogResult = DialogResult.Cancel
                        Me.Close()
                    End If
                End If
            Else
                Me.Cursor = Cursors.Default
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

            Me.Cursor = Cursors.Default
            Me.Refresh()

        Catch ex As Exception
            ' When the form is shown with ShowDialog, setting DialogResult also closes it, so an
            ' unexpected error ends the dialog as cancelled.
            Me.DialogResult = DialogResult.Cancel
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when opening fails, after a message box. If opening succeeds but
    ''' SetParameters throws, the opened workspace is still returned.
    ''' </summary>
    Public Function CreateWorkspace() As IWorkspace
        Dim SDEWorkspace As SDEWorkspace = New SDEWorkspace(Me.ArcFactory)
        Dim Workspace As IWorkspace = Nothing

        Dim workspaceFactoryHelper As ESRI.ArcGIS.Geodatabase.ISetDefaultConnectionInfo

        Try
            Workspace = SDEWorkspace.CreateWorkspace(Me.PropertySet)

            If Not Workspace Is Nothing Then
                ' The factory must implement ISetDefaultConnectionInfo. Otherwise the cast throws
                ' and is reported by the catch below.
                workspaceFactoryHelper = CType(Workspace.WorkspaceFactory, ESRI.ArcGIS.Geodatabase.ISetDefaultConnectionInfo)
                workspaceFactoryHelper.SetParameters(Me.Server, Me.Service, Me.Username, Me.Password, Me.Version)
            End If

        Catch ex As Exception
            MessageBox.Show("An error has occurred in SDELoginChecker:CreateWorkspace " + ex.Message)
        Finally
            SDEWorkspace = Nothing
        End Try

        Return Workspace
    End Function

    Private Sub TextBoxUsername_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The box is checked exactly when the username equals DomainName. A change in its state
        ' runs the handler above, which clears the password.
        CheckBoxWindowsAuthentication.Checked = (TextBoxUsername.Text = DomainName)
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ConnectionTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxDatabase.TextChanged, TextBoxInstance.TextChanged, TextBoxServer.TextChanged
        ' OK is enabled when any of the five boxes has text. Only the three connection boxes raise
        ' this handler, so editing just the username or password does not re-run it.
        If Not String.IsNullOrEmpty(TextBoxDatabase.Text) OrElse Not String.IsNullOrEmpty(TextBoxInstance.Text) Then
            Me.ButtonOK.Enabled = True
        ElseIf Not String.IsNullOrEmpty(TextBoxServer.Text) OrElse Not String.IsNullOrEmpty(TextBoxUsername.Text) Then
            Me.ButtonOK.Enabled = True
        ElseIf Not String.IsNullOrEmpty(TextBoxPassword.Text) Then
            Me.ButtonOK.Enabled = True
        Else
            Me.ButtonOK.Enabled = False
        End If

    End Sub

    Private Sub DBA_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DBAOption.CheckedChanged
        ' Username and password are re-enabled only while the OSA option itself is enabled.
        If Me.OSAOption.Enabled Then
            Me.TextBoxPassword.Enabled = True
            Me.TextBoxUsername.Enabled = True
            Me.TextBoxPassword.BackColor = System.Drawing.Color.White
            Me.TextBoxUsername.BackColor = System.Drawing.Color.White
        End If
    End Sub

    Private Sub OSA_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OSAOption.CheckedChanged
        If DBAOption.Enabled Then
            ' Both boxes keep a white background even while disabled, so an OSA login still shows
            ' the same look.
            Me.TextBoxPassword.Enabled = False
            Me.TextBoxUsername.Enabled = False
            Me.TextBoxPassword.BackColor = System.Drawing.Color.White
            Me.TextBoxUsername.BackColor = System.Drawing.Color.White
        End If
    End Sub
End Class
End Namespace
