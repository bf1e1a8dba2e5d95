Namespace DocumentSecurity
''' <summary>
''' The base class for all data information collection objects.
''' </summary>
Public MustInherit Class InfomationLoaderBaseCollection

    ''' <summary>
    ''' Gets or sets a collection of flags associated with the current object.
    ''' </summary>
    Public Flags As Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Gets or sets properties collection for the current object.
    ''' </summary>
    Public Properties As Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Creates a new instance of the InfomationLoaderBaseCollection object.
    ''' </summary>
    Public Sub New()
        ' Created here so every derived object starts with empty, non-Nothing Flags and
        ' Properties. These Collections index from 1.
        Flags = New Microsoft.VisualBasic.Collection
        Properties = New Microsoft.VisualBasic.Collection
    End Sub
End Class

''' <summary>
''' Represents a collection of Documents.
''' </summary>
Public Class Documents
    Inherits InfomationLoaderBaseCollection

    ''' <summary>
    ''' Represents the collection of documents.
    ''' </summary>
    Private mItems As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' The number of documents in the current collection.
    ''' </summary>
    ''' <remarks>Read-Only value.</remarks>
    Friend mDocumentCount As Integer
    ''' <summary>
    ''' Creates a new instance of the Documents object.
    ''' </summary>
    Public Sub New()
        mItems = New Microsoft.VisualBasic.Collection
    End Sub

    ''' <summary>
    ''' Gets the Document object at the specified index.
    ''' </summary>
    ''' <value>The index at which the document is requested at.</value>
    ''' <returns>The document object at the requested index if it exists.</returns>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
        Get
            ' Collection indices start at 1; 0 or a value over Count throws.
            Return mItems.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Index is untyped so a string key can be looked up; an Integer argument binds to the overload
    ''' above.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index) As Object
        Get
            Return mItems.Item(Index)
        End Get
    End Property

    Public Sub Add(ByVal Item As Object, Optional ByVal Key As String = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
        ' A Key already in use raises ArgumentException, and so does passing both Before and
        ' After. Add does not change mDocumentCount.
        mItems.Add(Item, Key, Before, After)
    End Sub

    ''' <summary>
    ''' Gets the collection of <seealso cref="File"/> object references that represent documents.
    ''' </summary>
    Public Property Items() As Microsoft.VisualBasic.Collection
        Get
            Return mItems
        End Get
        Set(ByVal value As Microsoft.VisualBasic.Collection)
            mItems = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the number of documents in the current collection.
    ''' </summary>
    Public ReadOnly Property DocumentCount() As Integer
        Get
            ' Set only from inside the assembly; GetPageData counts Items instead.
            Return mDocumentCount
        End Get
    End Property

    ''' <summary>
    ''' Gets a pre-delimited string containing the data contained within this collection within a string representation.
    ''' </summary>
    ''' <returns>String value representing the current collection.</returns>
    Public Function GetPageData() As String
        ' Every item must be a File and every property a DocumentProperty, or the For Each casts
        ' throw. Values are written unescaped, so a flag, name or value must not contain |, ~ or
        ' ^, and a name must not contain =. PadLeft never truncates, so 100000 pages print six
        ' digits. Example: one page with Index 3, flag X and property A=1 gives
        ' #PAGEDATA|00001|PAGE00003~FLAGS^X~PROPERTIES^A=1~IMAGESTART=%IPAGEST0000000003%~IMAGEEND=%IPAGEND0000000003%.
        ' An empty collection gives #PAGEDATA|00000.
        Dim sData As String
        Dim sCurrent As File
        Dim i As Integer

        sData = "#PAGEDATA"
        sData &= "|" & Me.Items.Count.ToString.PadLeft(5, "0"c)

        For Each sCurrent In Me.Items
            sData &= "|PAGE" & sCurrent.Index.ToString.PadLeft(5, "0"c)

            'Loop over flags...
            sData &= "~FLAGS"
            ' Flags is read from 1 to Count to match the Collection's 1-based index.
            For i = 1 To sCurrent.Flags.Count
                sData += "^" & sCurrent.Flags(i)
            Next
            'Loop over Properties...
            sData &= "~PROPERTIES"
            Dim oCurrent As DocumentProperty
            For Each oCurrent In sCurrent.Properties
                sData += "^" & oCurrent.Name & "=" & oCurrent.Value
            Next
            sData &= "~IMAGESTART=%IPAGEST" & sCurrent.Index.ToString.PadLeft(10, "0"c) & "%"
            sData &= "~IMAGEEND=%IPAGEND" & sCurrent.Index.ToString.PadLeft(10, "0"c) & "%"

        Next

        Return sData
    End Function
End Class
End Namespace
