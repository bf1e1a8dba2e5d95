Option Strict Off

Imports System.IO

Namespace DocumentSecurity
Public Class DSInformation
    Public FileInformation As New FileInformation
    Public Documents As New Documents
    ''' <summary>
    ''' The loader sets this to the page count from the header on load, or to the newest page's
    ''' Index when a document is added.
    ''' </summary>
    Friend mDocumentCount As Integer

    Public ReadOnly Property DocumentCount() As Integer
        Get
            Return mDocumentCount
        End Get
    End Property

End Class


''' <summary>
''' Name/value pair used for both file-level and page properties.
''' </summary>
Public MustInherit Class InfomationLoaderBaseProperty

    Public Name As String
    Public Value As String

    Public Sub New(ByVal sName As String, ByVal sValue As String)
        Name = sName
        Value = sValue
    End Sub

End Class

Public Class DocumentProperty : Inherits InfomationLoaderBaseProperty
    Public Sub New(ByVal sName As String, ByVal sValue As String)
        MyBase.New(sName, sValue)
    End Sub
End Class

'--------------------------------------------------------------------------
Public Class InformationLoader


    ''' <summary>
    ''' Raised with a page's Index each time a page is parsed from a file or added through
    ''' AddDocument.
    ''' </summary>
    Public Event DocumentLoaded(ByVal Index As Integer)

    Private DSI As New DSInformation

    Private mEncrypted As Boolean = False
    Public ReadOnly Property Encrypted() As Boolean
        Get
            Return mEncrypted
        End Get
    End Property

    Private mFilename As String
    Public Tag As Object = Nothing
    ''' <summary>
    ''' Holds the whole contents of the last loaded file. Pages parsed from it keep a Parent
    ''' reference and copy their bytes out of this buffer on first access to Data.
    ''' </summary>
    Friend Buffer() As Byte

    Public ReadOnly Property DocumentSecurityInformation() As DSInformation
        Get
            Return DSI
        End Get
    End Property

    Public Property Filename() As String
        Get
            Return mFilename
        End Get
        Set(ByVal value As String)
            ' mFilename is cleared first, so a rejected value leaves Filename empty. Only the root
            ' of the full path is checked, and errors from GetFullPath for malformed paths are
            ' reported as the same InformationLoaderException.
            mFilename = ""
            Try
                If IO.Directory.Exists(IO.Path.GetPathRoot(IO.Path.GetFullPath(value))) Then
                    mFilename = value
                Else
                    Throw New InformationLoaderException("Directory Not Found")
                End If
            Catch ex As Exception
                Throw New InformationLoaderException("Directory Not Found")
            End Try

        End Set
    End Property

    Public Sub Load(Optional ByVal Password As String = "")
        ' State is reset before parsing, so pages and flags from an earlier load never mix with
        ' the new ones.
        DSI = New DSInformation
        mEncrypted = False
        Try
            WEILoad(Password)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function Save() As Integer
        ' The header is EC, a 14-character length field, the Document Warning text, then the
        ' #FILEDATA, page and #IMAGEDATA sections. ECWEILoad reads it back by splitting on #.
        Dim sHeader As String = "EC%HEADERLENGTH%"
        sHeader += "Document Warning"
        sHeader += DSI.FileInformation.GetFileData
        sHeader += DSI.Documents.GetPageData
        sHeader += "#IMAGEDATA"

        ' The length is counted before the placeholders are replaced. It stays correct because
        ' each replacement has the same width: %HEADERLENGTH% is 14 characters and becomes 14
        ' digits, and each 19-character %IPAGEST/%IPAGEND token becomes 19 digits.
        Dim iHeaderLength As Integer = System.Text.Encoding.UTF8.GetBytes(sHeader).Length
        sHeader = sHeader.Replace("%HEADERLENGTH%", iHeaderLength.ToString.PadLeft(14, "0"c))
        ' Page images follow the header back to back. A 500-byte header with pages of 1000 and 200
        ' bytes gives starts 500 and 1500 and lengths 1000 and 200.
        Dim iImageStart As Integer = iHeaderLength
        For Each item As File In DSI.Documents.Items
            sHeader = sHeader.Replace("%IPAGEST" + item.Index.ToString.PadLeft(10, "0"c) + "%", iImageStart.ToString.PadLeft(19, "0"c))
            ' The end token receives the page's length, not an end offset; File reads it back as a
            ' byte count.
            sHeader = sHeader.Replace("%IPAGEND" + item.Index.ToString.PadLeft(10, "0"c) + "%", item.Data.Length.ToString.PadLeft(19, "0"c))
            iImageStart += item.Data.Length
        Next

        Dim frsServer As New FileStream(mFilename, FileMode.Create)
        Dim bsServer As New BufferedStream(frsServer)
        Dim brServer As New BinaryWriter(bsServer)
        Try
            ' BinaryWriter encodes these characters as UTF-8 by default, which matches the byte
            ' count used for the header length.
            brServer.Write(sHeader.ToCharArray)

            ' Pages are written in the same order their offsets were computed in, so the stored
            ' start positions line up with the bytes.
            For Each item As File In DSI.Documents.Items
                brServer.Write(item.Data)
            Next
        Finally
            brServer.Close()
            bsServer.Close()
            frsServer.Close()
        End Try

    End Function

    Public Function AddDocument(ByVal Filename As String) As File
        Dim NewDocument As File = Nothing
        Dim frsServer As FileStream = Nothing
        If IO.File.Exists(Filename) Then
            NewDocument = New File
            Dim dTemp As Date = Now
            ' Retries opening for about 11 seconds, for example while another process still holds
            ' the file. If the file never opens, Nothing is returned and no page is added.
            While DateDiff(DateInterval.Second, dTemp, Now) < 11
                Try
                    frsServer = New FileStream(Filename, FileMode.Open, FileAccess.Read)
                    Exit While
                Catch ex As Exception

                End Try
            End While
            If frsServer Is Nothing Then Return Nothing
            Dim brServer As New BinaryReader(frsServer)
            NewDocument.Data = brServer.ReadBytes(frsServer.Length)
            NewDocument.Encryption = "Simple"
            ' The Index is one more than the current count, so pages added this way are numbered
            ' 1, 2, 3 in order, matching the tokens Save replaces.
            NewDocument.Index = DSI.Documents.Items.Count + 1
            NewDocument.Properties.Add(New DocumentProperty("Filename", Path.GetFileName(Filename)))
            DSI.Documents.Items.Add(NewDocument)
            brServer.Close()
            frsServer.Close()
            DSI.mDocumentCount = NewDocument.Index
            RaiseEvent DocumentLoaded(NewDocument.Index)
        End If
        Return NewDocument
    End Function

    ''' <summary>
    ''' Works like the path overload but takes the bytes directly, so it does no file access and
    ''' never returns Nothing. Only the file name part of Filename is stored.
    ''' </summary>
    Public Function AddDocument(ByVal FileData() As Byte, ByVal Filename As String) As File
        Dim NewDocument As File = Nothing
        NewDocument = New File
        NewDocument.Data = FileData
        NewDocument.Encryption = "Simple"
        NewDocument.Index = DSI.Documents.Items.Count + 1
        NewDocument.Properties.Add(New DocumentProperty("Filename", Path.GetFileName(Filename)))
        DSI.Documents.Items.Add(NewDocument)
        DSI.mDocumentCount = NewDocument.Index
        RaiseEvent DocumentLoaded(NewDocument.Index)
        Return NewDocument
    End Function

#Region "Loading"

#Region "Global"

    Private Sub WEILoad(Optional ByVal Password As String = "")
        Try
            ECWEILoad(Password)
        Catch EX As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "Custom"

    Private Sub ECWEILoad(Optional ByVal Password As String = "")
        Dim frsServer As System.IO.FileStream = Nothing
        Dim brServer As System.IO.BinaryReader = Nothing

        Dim headerLength As Integer
        Dim bytesRead As Integer

        Dim sHeader As System.Text.StringBuilder
        Dim sHeaderLength As New System.Text.StringBuilder

        Dim tDateTime As Date = Now()
        ' Waits up to about 30 seconds for the file to become readable, then fails with an
        ' exception that names the file.
        While DateDiff(DateInterval.Second, tDateTime, Now()) < 30
            Try
                frsServer = New System.IO.FileStream(mFilename, IO.FileMode.Open, IO.FileAccess.Read)
                Exit While
            Catch
            End Try
        End While
        If frsServer Is Nothing Then Throw New System.Exception("Unable to open file '" & mFilename & "'")

        Try
            brServer = New System.IO.BinaryReader(frsServer)
            ' The whole file is read into Buffer. Page bytes are not copied here; each File pulls
            ' its own bytes from Buffer later.
            ReDim Buffer(frsServer.Length)
            bytesRead = brServer.Read(Buffer, 0, Buffer.Length)
        Catch err As Exception
            brServer.Close()
        End Try

        ReDim Preserve Buffer(bytesRead)
        Try
            brServer.Close()
        Catch
        End Try
        Try
            frsServer.Close()
        Catch
        End Try

        Dim msServer As New MemoryStream(Buffer)
        Dim bsServer As New BufferedStream(msServer)
        brServer = New System.IO.BinaryReader(bsServer)
        ' The first 16 characters are EC plus the 14-digit header length. Dropping the first two
        ' leaves the number, e.g. EC00000000000512 gives 512.
        sHeaderLength = sHeaderLength.Append(brServer.ReadChars(16))
        headerLength = CInt(sHeaderLength.ToString.Substring(2))
        ' Set before pages are parsed, so each page created below is marked encrypted.
        mEncrypted = True
        sHeader = New System.Text.StringBuilder
        sHeader = sHeader.Append(brServer.ReadChars(headerLength - 16))
        brServer.Close()
        bsServer.Close()
        msServer.Close()
        Dim sHeaderString As String = sHeader.ToString
        ' Element 0 holds the Document Warning text, element 1 the FILEDATA section and element 2
        ' the page section. A # inside any password or property value would shift these elements.
        Dim sEncDocString() As String = sHeaderString.Split("#")
        ExtractFileData(sEncDocString(1))
        ExtractPageData(sEncDocString(2))
    End Sub


#End Region

#End Region


    Private Sub ExtractFileData(ByVal FileDataString As String)
        Dim BasicInformationString() As String = FileDataString.Split("|")
        ' Splits at the first = only, so a password may itself contain =.
        DSI.FileInformation.Password = BasicInformationString(1).Split("=".ToCharArray, 2)(1)
        Dim FlagList() As String = BasicInformationString(2).Split("^")
        Dim PropertiesList() As String = BasicInformationString(3).Split("^")
        Dim i As Integer
        ' Element 0 of each ^ list is the section label, FLAGS or PROPERTIES, so items start at
        ' index 1.
        If FlagList.Length > 1 Then
            For i = 1 To FlagList.Length - 1
                DSI.FileInformation.Flags.Add(FlagList(i))
            Next
        End If
        If PropertiesList.Length > 1 Then
            For i = 1 To PropertiesList.Length - 1
                ' Each property is split at its first =, so a value may contain =.
                DSI.FileInformation.Properties.Add(New DocumentProperty(PropertiesList(i).Split("=".ToCharArray, 2)(0), PropertiesList(i).Split("=".ToCharArray, 2)(1)))
            Next
        End If

    End Sub

    Private Sub ExtractPageData(ByVal PageDataString As String)
        Dim PagesArray() As String = PageDataString.Split("|")
        ' Element 1 is the page count and pages follow from element 2, e.g. a count of 2 reads
        ' elements 2 and 3.
        DSI.mDocumentCount = CInt(PagesArray(1))
        For i As Integer = 1 To CInt(PagesArray(1))
            ExtractPage(PagesArray(i + 1))
        Next
    End Sub

    Private Sub ExtractPage(ByVal PageDataString As String)

        Dim TempPage As New File

        TempPage.Parent = Me
        If mEncrypted Then TempPage.SetEncrypted()
        ' Page fields are separated by ~: PAGEn, flags, properties, then start and length as
        ' name=value pairs.
        Dim PageArray() As String = PageDataString.Split("~")
        ' PAGE3 becomes Index 3; Option Strict Off lets the remaining string convert implicitly.
        TempPage.Index = PageArray(0).ToUpper.Replace("PAGE", "")

        Dim FlagList() As String = PageArray(1).Split("^")
        Dim PropertiesList() As String = PageArray(2).Split("^")
        Dim i As Integer
        If FlagList.Length > 1 Then
            For i = 1 To FlagList.Length - 1
                TempPage.Flags.Add(FlagList(i))
            Next
        End If
        If PropertiesList.Length > 1 Then
            For i = 1 To PropertiesList.Length - 1
                TempPage.Properties.Add(New DocumentProperty(PropertiesList(i).Split("=".ToCharArray, 2)(0), PropertiesList(i).Split("=".ToCharArray, 2)(1)))
            Next
        End If

        ' Only the addresses are stored here; Data is extracted from Buffer on first access.
        TempPage.StartAddress = PageArray(3).Split("=")(1)
        TempPage.EndAddress = PageArray(4).Split("=")(1)
        TempPage.DocFilename = mFilename
        DSI.Documents.Items.Add(TempPage)
        RaiseEvent DocumentLoaded(TempPage.Index)
    End Sub

    ''' <summary>
    ''' Reading Data on each page forces every lazily loaded page to copy its bytes out of Buffer.
    ''' </summary>
    Private Sub ExtractDocuments()
        Dim i As Integer
        For Each item As File In DSI.Documents.Items
            i = item.Data.Length
        Next
    End Sub

End Class
#Region "Exceptions"

''' <summary>
''' The text is held in the public Exception field; this constructor does not pass it to the base
''' exception's message.
''' </summary>
Public Class InformationLoaderException : Inherits Exception
    Public Exception As String
    Public Sub New(ByVal Exception As String)
        Me.Exception = Exception
    End Sub
End Class
#End Region
End Namespace
