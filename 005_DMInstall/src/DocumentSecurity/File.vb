Imports System.IO
Namespace DocumentSecurity
Public Class File
    ''' <summary>
    ''' Offset of this page's bytes in the parent loader's Buffer, read from the page header by
    ''' InformationLoader.ExtractPage.
    ''' </summary>
    Private mStartAddress As Integer = 0
    ''' <summary>
    ''' Used as a byte count, not an end offset: ExtractBufferedData reads this many bytes from
    ''' StartAddress, and Save writes each page's data length into the header field this is loaded
    ''' from.
    ''' </summary>
    Private mEndAddress As Integer = 0
    Private mEncrypted As Boolean = False

    Public Index As Integer
    Public Flags As New Collection
    ''' <summary>
    ''' Holds name/value pairs; Filename, ImageFile and Encryption below read and write entries in
    ''' this collection, matched regardless of case.
    ''' </summary>
    Public Properties As New Collection
    Public DocFilename As String
    Public Tag As Object = Nothing
    ''' <summary>
    ''' WriteData adds the path of each file it writes to this collection.
    ''' </summary>
    Private cTemps As New Collection

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Setting Data fills mData directly, so this instance never needs the lazy extraction from a
    ''' parent buffer.
    ''' </summary>
    Public Sub New(ByVal bData() As Byte)
        Data = bData
    End Sub

    Public Sub New(ByVal bData() As Byte, ByVal Index As Integer)
        Data = bData
        Me.Index = Index
    End Sub

    ''' <summary>
    ''' Filename is not a field; it is stored as a "Filename" entry in Properties.
    ''' </summary>
    Public Sub New(ByVal bData() As Byte, ByVal Filename As String)
        Data = bData
        Me.Filename = Filename
    End Sub

    Public Sub New(ByVal bData() As Byte, ByVal Index As Integer, ByVal Filename As String)
        Data = bData
        Me.Index = Index
        Me.Filename = Filename
    End Sub

    Public ReadOnly Property Encrypted() As Boolean
        Get
            Return mEncrypted
        End Get
    End Property

    ''' <summary>
    ''' The loader calls this for pages read from a loaded file; nothing clears the flag again.
    ''' </summary>
    Friend Sub SetEncrypted()
        mEncrypted = True

    End Sub

    Public Property Filename() As String
        Get
            ' Returns the value of the first entry named FILENAME in any letter case, or an empty
            ' string if there is none.
            For Each item As DocumentProperty In Properties
                If item.Name.ToUpper = "FILENAME" Then
                    Return item.Value
                End If
            Next
            Return ""
        End Get
        Set(ByVal value As String)
            Dim bFound As Boolean
            ' Every matching entry is updated, and a new entry is added only when none matched, so
            ' repeated sets never create duplicates.
            For Each item As DocumentProperty In Properties
                If item.Name.ToUpper = "FILENAME" Then
                    item.Value = value
                    bFound = True
                End If
            Next
            If Not bFound Then
                Properties.Add(New DocumentProperty("Filename", value))
            End If
        End Set
    End Property

    Public Property ImageFile() As String
        Get
            For Each item As DocumentProperty In Properties
                If item.Name.ToUpper = "IMAGEFILE" Then
                    Return item.Value
                End If
            Next
            Return ""
        End Get
        Set(ByVal value As String)
            Dim bFound As Boolean
            For Each item As DocumentProperty In Properties
                If item.Name.ToUpper = "IMAGEFILE" Then
                    item.Value = value
                    bFound = True
                End If
            Next
            If Not bFound Then
                Properties.Add(New DocumentProperty("ImageFile", value))
            End If
        End Set
    End Property

    Public Property Encryption() As String
        Get
            For Each item As DocumentProperty In Properties
                If item.Name.ToUpper = "Encryption".ToUpper Then
                    Return item.Value
                End If
            Next
            Return ""
        End Get
        Set(ByVal value As String)
            Dim bFound As Boolean
            For Each item As DocumentProperty In Properties
                If item.Name.ToUpper = "Encryption".ToUpper Then
                    item.Value = value
                    bFound = True
                End If
            Next
            If Not bFound Then
                Properties.Add(New DocumentProperty("Encryption", value))
            End If
        End Set
    End Property

    Public Property StartAddress() As Integer
        Get
            Return mStartAddress
        End Get
        Set(ByVal value As Integer)
            mStartAddress = value
        End Set
    End Property

    Public Property EndAddress() As Integer
        Get
            Return mEndAddress
        End Get
        Set(ByVal value As Integer)
            mEndAddress = value
        End Set
    End Property


    Private mData() As Byte
    Friend Parent As InformationLoader

    Public Property Data() As Byte()
        Get
            ' Pages parsed from a file carry only addresses until first access. Extraction needs
            ' Parent, which only InformationLoader.ExtractPage sets.
            If mData Is Nothing Then ExtractData()
            Return mData
        End Get
        Set(ByVal value As Byte())
            mData = value
        End Set
    End Property

    Private Sub ExtractData()
        ExtractBufferedData()
    End Sub

    Private Sub ExtractBufferedData()
        Try
            ' Reads EndAddress bytes starting at StartAddress, e.g. start 500 and count 1000 give
            ' bytes 500 to 1499. ReadBytes returns fewer bytes if the buffer ends early. If
            ' anything throws, mData stays Nothing, so Data returns Nothing and the next access
            ' tries again.
            Dim msServer As New MemoryStream(Parent.Buffer)
            Dim bsServer As New BufferedStream(msServer)
            Dim brServer As New BinaryReader(bsServer)
            bsServer.Seek(Me.StartAddress, SeekOrigin.Begin)
            mData = brServer.ReadBytes(Me.EndAddress)
            brServer.Close()
            bsServer.Close()
            msServer.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function WriteData(ByVal Filename As String) As Integer
        ' An empty page writes nothing and returns 0. Otherwise the method creates or overwrites
        ' the file, records the path in cTemps and returns 1.
        If Data.Length = 0 Then Return 0
        Dim frsServer As New FileStream(Filename, FileMode.Create)
        Dim bsServer As New BufferedStream(frsServer)
        Dim brServer As New BinaryWriter(bsServer)
        brServer.Write(Data)
        brServer.Close()
        bsServer.Close()
        frsServer.Close()
        cTemps.Add(Filename)
        Return 1
    End Function
End Class
End Namespace
