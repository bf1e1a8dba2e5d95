' Holds the state that the install and uninstall steps pass between them: paths, the SQL
' connection string, the current phase and the outcome of the last step, plus a list of name/value
' pairs. There are two copies of the state class and of the pair class, one in each namespace. The
' uninstall copy has no result enumeration, so uninstall code sets Result using the values from
' the install copy. The SQL properties are computed on every read by splitting SQLConnection. They
' therefore stay in step with any change to that string, and they need it to be set before they
' are read.
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Management

Namespace InstallClass
    ''' <summary>
    ''' Class to track the current install status of the server.
    ''' </summary>
    Public Class InstallState
        ''' <summary>
        ''' Default type. Callers may overwrite it, as the uninstall entry point does with "PDM".
        ''' </summary>
        Public InstallType As String = "WINDIP"
        ''' <summary>
        ''' Holds an eResult value (0 for success, -1 for failure) as a plain Integer; each
        ''' uninstall step resets it at its start.
        ''' </summary>
        Public Result As Integer
        Public LastError As Exception
        Public SourcePath As String
        ''' <summary>
        ''' Used as a prefix by plain concatenation, so it must end with a path separator for names
        ''' such as the fault log to land inside the folder.
        ''' </summary>
        Public ServerPath As String
        Public NetworkServerPath As String
        Public SQLConnection As String
        Public CurrentScript As String = ""
        Public CurrentDepartmentCode As String = ""
        Public CurrentDepartmentConnection As String = ""
        Public InstalledClean As Boolean = True
        Public CurrentBackupFile As String = ""
        Public State As eInstallState = eInstallState.None
        Public Progress As eInstallProgress = eInstallProgress.None
        Public SQLDataUpgrade As Boolean = False
        Public FileList As [Property]()

        ''' <summary>
        ''' Returns the text after the first segment that begins with SERVER=, in any case. For
        ''' example, "Server=DB1;Database=Docs;UID=u;PWD=p" gives "DB1". Segments are not trimmed,
        ''' so " Server=DB1" after a space does not match, and no other keyword for the server is
        ''' recognised. With no match the result is an empty string. SQLConnection must not be
        ''' Nothing, or Split throws.
        ''' </summary>
        Public ReadOnly Property SQLServer() As String
            Get
                Dim sParts() As String
                Dim s As String
                Dim i As Integer

                SQLServer = ""

                sParts = SQLConnection.Split(";")
                For i = 0 To sParts.Length - 1
                    s = sParts(i)
                    If s.ToUpper.StartsWith("SERVER=") Then
                        SQLServer = s.Substring(7)
                        Exit For
                    End If
                Next i
            End Get
        End Property
        ''' <summary>
        ''' Same scan as SQLServer, this time for DATABASE=. Substring(9) skips exactly that prefix,
        ''' so the example string gives "Docs".
        ''' </summary>
        Public ReadOnly Property SQLDatabase() As String
            Get
                Dim sParts() As String
                Dim s As String
                Dim i As Integer

                SQLDatabase = ""

                sParts = SQLConnection.Split(";")
                For i = 0 To sParts.Length - 1
                    s = sParts(i)
                    If s.ToUpper.StartsWith("DATABASE=") Then
                        SQLDatabase = s.Substring(9)
                        Exit For
                    End If
                Next i
            End Get
        End Property
        ''' <summary>
        ''' Returns an empty string when the connection string contains INTEGRATED SECURITY=TRUE in
        ''' any case, written with no spaces around the equals sign. Otherwise it returns the text
        ''' after the first UID= segment.
        ''' </summary>
        Public ReadOnly Property SQLUser() As String
            Get
                Dim sParts() As String
                Dim s As String
                Dim i As Integer

                SQLUser = ""

                If Not SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") Then
                    sParts = SQLConnection.Split(";")
                    For i = 0 To sParts.Length - 1
                        s = sParts(i)
                        If s.ToUpper.StartsWith("UID=") Then
                            SQLUser = s.Substring(4)
                            Exit For
                        End If
                    Next i
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same rule as SQLUser, reading the first PWD= segment; Substring(4) drops the
        ''' four-character prefix.
        ''' </summary>
        Public ReadOnly Property SQLPassword() As String
            Get
                Dim sParts() As String
                Dim s As String
                Dim i As Integer

                SQLPassword = ""

                If Not SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") Then
                    sParts = SQLConnection.Split(";")
                    For i = 0 To sParts.Length - 1
                        s = sParts(i)
                        If s.ToUpper.StartsWith("PWD=") Then
                            SQLPassword = s.Substring(4)
                            Exit For
                        End If
                    Next i
                End If
            End Get
        End Property

        ''' <summary>
        ''' Outcome of a step, kept in Result.
        ''' </summary>
        Public Enum eResult
            Success = 0
            Failure = -1
        End Enum
        ''' <summary>
        ''' The values are distinct powers of two, so they can be combined with Or and tested with
        ''' And; None is zero.
        ''' </summary>
        Public Enum eInstallState
            None = 0
            Clean = 1
            Upgrade = 2
            Fix = 4
            Fault = 8
        End Enum
        ''' <summary>
        ''' Tracks the current installation phase.
        ''' </summary>
        Public Enum eInstallProgress
            ''' <summary>
            ''' Numbered 0 to 9 in increasing order, so a numeric comparison orders the phases as
            ''' they are listed.
            ''' </summary>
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
    End Class

    ''' <summary>
    ''' Immutable name/value pair: the constructor fixes both values, and they can only be read
    ''' afterwards.
    ''' </summary>
    Public Class [Property]
        Private mName As String
        Private mValue As String

        Public Sub New(ByVal Name As String, ByVal Value As String)
            mName = Name
            mValue = Value
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return mValue
            End Get
        End Property
    End Class
End Namespace


Namespace UninstallClass
''' <summary>
''' Copy of the install state class for the uninstall code. It has no eResult enumeration, which is
''' why the uninstall steps assign InstallClass.InstallState.eResult values to Result.
''' </summary>
Public Class InstallState
    Public InstallType As String = "WINDIP"
    Public Result As Integer
    Public LastError As Exception
    Public SourcePath As String
    Public ServerPath As String
    Public NetworkServerPath As String
    Public SQLConnection As String
    Public CurrentScript As String = ""
    Public CurrentDepartmentCode As String = ""
    Public CurrentDepartmentConnection As String = ""
    Public InstalledClean As Boolean = True
    Public CurrentBackupFile As String = ""
    Public State As eInstallState = eInstallState.None
    Public Progress As eInstallProgress = eInstallProgress.None
    Public SQLDataUpgrade As Boolean = False
    Public FileList As [Property]()

    ''' <summary>
    ''' Parsed on every read with the same rules as the install copy: first SERVER= segment,
    ''' case-insensitive, untrimmed, and an empty string when absent.
    ''' </summary>
    Public ReadOnly Property SQLServer() As String
        Get
            Dim sParts() As String
            Dim s As String
            Dim i As Integer

            SQLServer = ""

            sParts = SQLConnection.Split(";")
            For i = 0 To sParts.Length - 1
                s = sParts(i)
                If s.ToUpper.StartsWith("SERVER=") Then
                    SQLServer = s.Substring(7)
                    Exit For
                End If
            Next i
        End Get
    End Property
    Public ReadOnly Property SQLDatabase() As String
        Get
            Dim sParts() As String
            Dim s As String
            Dim i As Integer

            SQLDatabase = ""

            sParts = SQLConnection.Split(";")
            For i = 0 To sParts.Length - 1
                s = sParts(i)
                If s.ToUpper.StartsWith("DATABASE=") Then
                    SQLDatabase = s.Substring(9)
                    Exit For
                End If
            Next i
        End Get
    End Property
    ''' <summary>
    ''' Empty when integrated security is switched on in the string; otherwise the first UID= value.
    ''' </summary>
    Public ReadOnly Property SQLUser() As String
        Get
            Dim sParts() As String
            Dim s As String
            Dim i As Integer

            SQLUser = ""

            If Not SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") Then
                sParts = SQLConnection.Split(";")
                For i = 0 To sParts.Length - 1
                    s = sParts(i)
                    If s.ToUpper.StartsWith("UID=") Then
                        SQLUser = s.Substring(4)
                        Exit For
                    End If
                Next i
            End If
        End Get
    End Property
    Public ReadOnly Property SQLPassword() As String
        Get
            Dim sParts() As String
            Dim s As String
            Dim i As Integer

            SQLPassword = ""

            If Not SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") Then
                sParts = SQLConnection.Split(";")
                For i = 0 To sParts.Length - 1
                    s = sParts(i)
                    If s.ToUpper.StartsWith("PWD=") Then
                        SQLPassword = s.Substring(4)
                        Exit For
                    End If
                Next i
            End If
        End Get
    End Property

    Public Enum eInstallState
        None = 0
        Clean = 1
        Upgrade = 2
        Fix = 4
        Fault = 8
    End Enum
    ''' <summary>
    ''' Tracks the current installation phase.
    ''' </summary>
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
End Class

Public Class [Property]
    Private mName As String
    Private mValue As String

    Public Sub New(ByVal Name As String, ByVal Value As String)
        mName = Name
        mValue = Value
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return mValue
        End Get
    End Property
End Class
End Namespace
