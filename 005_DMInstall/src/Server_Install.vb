' Provides a reversible character-shift cipher and the installer class that the install framework
' runs for the server component. Encrypt adds, and Decrypt subtracts, the code of a key character
' from each input character. CreateMap repeats the key constant to the input's length, so both
' directions line up position by position. Server_Install checks prerequisites before install,
' then hands the install context and saved state to Install_Server, and on uninstall to
' Uninstall_Server. A DEBUG parameter pauses either step with a message box.
Imports System.ServiceProcess
Imports System.Security
Imports System.Security.Cryptography
Imports System.Management
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Windows.Forms

Public Class InstallerSecurity
#Region "Variables"

    ''' <summary>
    ''' Encrypt and Decrypt both build their map from this constant, so text only decrypts correctly
    ''' with the same value it was encrypted with.
    ''' </summary>
    Private Const EncryptMap As String = "ENCRYPTION_MAP_PLACEHOLDER"

#End Region

#Region "Methods"

    Public Shared Function Encrypt(ByVal Value As String) As String
        Dim strEncrypt As String = ""
        Dim strMap As String
        Dim lngValue As Long
        Dim lngIndex As Long

        If Value <> "" Then
            ' Build character map
            strMap = CreateMap(Len(Value))

            For lngIndex = 1 To Len(Value)
                ' Shifts each character by the matching map character and wraps sums above 255 by
                ' subtracting 255; e.g. 200 plus a map code of 100 gives 300, stored as 45.
                lngValue = Asc(Mid$(Value, lngIndex, 1)) + Asc(Mid$(strMap, lngIndex, 1))
                If lngValue > 255 Then lngValue = lngValue - 255
                strEncrypt &= Chr(lngValue)
            Next
        End If

        Return strEncrypt
    End Function

    Public Shared Function Decrypt(ByVal Value As String) As String
        Dim strString As String = ""
        Dim strMap As String
        Dim lngValue As Long
        Dim lngIndex As Long

        ' Empty input returns an empty string without building a map.
        If Value = "" Then Return ""

        Try
            ' Build character map
            strMap = CreateMap(Len(Value))

            For lngIndex = 1 To Len(Value)
                ' Reverses the shift in Encrypt: 45 minus 100 is -55, and adding 255 restores 200.
                lngValue = Asc(Mid$(Value, lngIndex, 1)) - Asc(Mid$(strMap, lngIndex, 1))
                If lngValue < 0 Then lngValue = lngValue + 255
                strString &= Chr(lngValue)
            Next
        Catch ex As Exception

        End Try

        Return strString
    End Function

    Public Shared Function CreateMap(ByVal Length As Long) As String
        Dim strMap As String = ""
        Dim lngChar As Long
        Dim lngLength As Long

        lngLength = Len(EncryptMap)
        ' Appends whole copies of the key until at least Length characters exist, then Left trims
        ' the result; e.g. a 5-character key and Length 12 loop at 1, 6 and 11, giving 15
        ' characters cut to 12.
        For lngChar = 1 To Length Step lngLength
            strMap &= EncryptMap
        Next

        Return Left(strMap, CInt(Length))
    End Function

#End Region

End Class

<RunInstaller(True)> Public Class Server_Install
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    ''' <summary>
    ''' Runs before Install; wrapping any failure as InstallException makes the framework stop the
    ''' install and report the message.
    ''' </summary>
    Private Sub Server_Install_BeforeInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeInstall
        Try
            InstallClass.Functions.Check_Prerequisites(Context)

        Catch ex As Exception
            Throw New InstallException(ex.Message, ex)
        End Try
    End Sub

    Public Overloads Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
        ' Passing a DEBUG parameter blocks here on a message box so a debugger can be attached
        ' before server installation starts.
        If Not Me.Context.Parameters("DEBUG") Is Nothing Then
            System.Windows.Forms.MessageBox.Show("Attach Debugger Now", "Pegasus Document Management - Installer", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Try
            Application.DoEvents()

            ' stateSaver is passed on so the server step can record state that the framework later
            ' hands to Uninstall as savedState.
            InstallClass.Functions.Install_Server(Me.Context, stateSaver)


        Catch ex As InstallException
            ' Both kinds of failure become InstallException, which makes the framework roll back
            ' the install.
            Throw New InstallException("Install Aborted", ex)

        Catch ex As Exception
            Throw New InstallException("An unhandled exception has occured during install", ex)

        End Try
    End Sub

    Public Overloads Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        MyBase.Commit(savedState)
    End Sub

    Public Overloads Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
        MyBase.Rollback(savedState)
    End Sub

    Public Overloads Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        ' The base uninstall runs first, then the server-specific removal; failures there are
        ' caught so the uninstall still completes.
        MyBase.Uninstall(savedState)
        If Not Me.Context.Parameters("DEBUG") Is Nothing Then
            System.Windows.Forms.MessageBox.Show("Attach Debugger Now", "Pegasus Document Management - Uninstaller", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Try
            UninstallClass.Functions.Uninstall_Server(Me.Context, savedState)

        Catch ex As Exception
            ' Deliberately don't show the error
        End Try
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub


End Class
