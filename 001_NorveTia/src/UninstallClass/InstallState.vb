' Carries the state of one uninstall run between the Functions methods of this namespace.
' Uninstall_Server fills ClientPath, ServerPath and NetworkServerPath, and Remove_Registry sets
' Result and LastError. The four SQL properties parse SQLConnection afresh on every read: they
' split it on semicolons, take the first part whose upper-cased text begins with their key, and
' return what follows, or an empty string. Reading them while SQLConnection is Nothing throws.
Option Explicit On 

Namespace UninstallClass
Public Class InstallState

    ''' <summary>
    ''' Uninstall_Server replaces this default type tag with "PDM".
    ''' </summary>
    Public InstallType As String = "WINDIP"
    Public Result As Integer
    Public LastError As System.Exception
    Public SourcePath As String
    Public ServerPath As String
    Public NetworkServerPath As String
    Public SQLConnection As String
    Public ClientPath As String
    Public CurrentScript As String = ""
    Public CurrentDepartmentCode As String = ""
    Public CurrentDepartmentConnection As String = ""
    Public InstalledClean As Boolean = True
    Public CurrentBackupFile As String = ""
    ''' <summary>
    ''' Bits 1, 2, 4 and 8 let several states be held in one value.
    ''' </summary>
    Public State As eInstallState = eInstallState.None
    Public Progress As eInstallProgress = eInstallProgress.None
    Public SQLDataUpgrade As Boolean = False
    Public FileList() As [Property]

  
    Public Enum eInstallState
        None = 0
        Clean = 1
        Upgrade = 2
        Fix = 4
        Fault = 8
    End Enum

    Public Enum eInstallProgress
        None = 0
        ServicesStopped = 1
        RegistryUpdated = 2
        BackupComplete = 3
        ExtractedFiles = 4
        UpdatedFiles = 5
        UpdatedSQL = 6
        ServicesRegistered = 7
        ServicesStarted = 8
        Finished = 9
    End Enum

    Public ReadOnly Property SQLServer() As String
        Get
            Dim ConnectionParts() As String
            Dim FoundServer As String = ""
            Dim i As Integer

            ' With "Database=Db1;Server=HOST1" the loop skips the first part and returns "HOST1".
            ' Keys written as "Data Source=" or with a leading space are not found and give an
            ' empty string.
            ConnectionParts = SQLConnection.Split(New Char() {";"c})
            For i = 0 To ConnectionParts.Length - 1
                If ConnectionParts(i).ToUpper.StartsWith("SERVER=") Then
                    FoundServer = ConnectionParts(i).Substring(7)
                    Exit For
                End If
            Next

            Return FoundServer
        End Get
    End Property

    Public ReadOnly Property SQLDatabase() As String
        Get
            Dim ConnectionParts() As String
            Dim FoundDatabase As String = ""
            Dim i As Integer

            ConnectionParts = SQLConnection.Split(New Char() {";"c})
            For i = 0 To ConnectionParts.Length - 1
                If ConnectionParts(i).ToUpper.StartsWith("DATABASE=") Then
                    FoundDatabase = ConnectionParts(i).Substring(9)
                    Exit For
                End If
            Next

            Return FoundDatabase
        End Get
    End Property


    Public ReadOnly Property SQLUser() As String
        Get
            Dim ConnectionParts() As String
            Dim FoundUser As String = ""
            Dim i As Integer

            ' When the upper-cased string holds "INTEGRATED SECURITY=TRUE", the user is empty and
            ' UID is never looked for.
            If SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") = False Then
                ConnectionParts = SQLConnection.Split(New Char() {";"c})
                For i = 0 To ConnectionParts.Length - 1
                    If ConnectionParts(i).ToUpper.StartsWith("UID=") Then
                        FoundUser = ConnectionParts(i).Substring(4)
                        Exit For
                    End If
                Next
            End If

            Return FoundUser
        End Get
    End Property

    Public ReadOnly Property SQLPassword() As String
        Get
            Dim ConnectionParts() As String
            Dim FoundPassword As String = ""
            Dim i As Integer

            ' The same rule as SQLUser applies: with integrated security the password is empty.
            ' Otherwise "PWD=abc" gives "abc", the text after the 4-character key.
            If SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") = False Then
                ConnectionParts = SQLConnection.Split(New Char() {";"c})
                For i = 0 To ConnectionParts.Length - 1
                    If ConnectionParts(i).ToUpper.StartsWith("PWD=") Then
                        FoundPassword = ConnectionParts(i).Substring(4)
                        Exit For
                    End If
                Next
            End If

            Return FoundPassword
        End Get
    End Property
End Class
End Namespace
