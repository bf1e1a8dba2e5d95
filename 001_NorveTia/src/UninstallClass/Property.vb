Namespace UninstallClass
''' <summary>
''' Read-only name and value pair. Both are set only in the constructor.
''' </summary>
Public Class [Property]

    'This class is used to save data items composed of a name and a vlaue object.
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
