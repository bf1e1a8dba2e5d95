' Strongly typed wrapper of the WMI class Win32_LogicalDisk (namespace root\CIMV2), over
' System.Management, holding only the members the installer reads.
Imports System.Management

Namespace ROOT.CIMV2
    Public Class LogicalDisk
        Private ReadOnly mObject As ManagementBaseObject

        ''' <summary>
        ''' The values of Win32_LogicalDisk.DriveType.
        ''' </summary>
        Public Enum DriveTypeValues
            Unknown0 = 0
            No_Root_Directory = 1
            Removable_Disk = 2
            Local_Disk = 3
            Network_Drive = 4
            Compact_Disc = 5
            RAM_Disk = 6
        End Enum

        Public Sub New(ByVal Item As ManagementBaseObject)
            mObject = Item
        End Sub

        ''' <summary>
        ''' The drive letter with its colon, such as "C:".
        ''' </summary>
        Public ReadOnly Property DeviceID() As String
            Get
                Return CStr(mObject("DeviceID"))
            End Get
        End Property

        ''' <summary>
        ''' The UNC name behind a mapped network drive, such as "\\FILES01\Share".
        ''' </summary>
        Public ReadOnly Property ProviderName() As String
            Get
                Return CStr(mObject("ProviderName"))
            End Get
        End Property

        Public ReadOnly Property DriveType() As DriveTypeValues
            Get
                If mObject("DriveType") Is Nothing Then Return DriveTypeValues.Unknown0
                Return CType(Convert.ToInt32(mObject("DriveType")), DriveTypeValues)
            End Get
        End Property

        ''' <summary>
        ''' Every logical disk of this machine.
        ''' </summary>
        Public Shared Function GetInstances() As LogicalDiskCollection
            Using DiskClass As New ManagementClass("root\CIMV2", "Win32_LogicalDisk", Nothing)
                Return New LogicalDiskCollection(DiskClass.GetInstances())
            End Using
        End Function

        Public Class LogicalDiskCollection
            Implements IEnumerable

            Private ReadOnly mItems As ManagementObjectCollection

            Public Sub New(ByVal Items As ManagementObjectCollection)
                mItems = Items
            End Sub

            Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
                For Each Item As ManagementBaseObject In mItems
                    Yield New LogicalDisk(Item)
                Next
            End Function
        End Class
    End Class
End Namespace
