Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' The installer class the install host calls. Install keeps the client, server and network paths
''' passed as CI, SI and NSI; Uninstall hands them to the client uninstall.
''' </summary>
<RunInstaller(True)> Public Class Client_Install
    Inherits System.Configuration.Install.Installer

    Public Overloads Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
        stateSaver("CI") = Me.Context.Parameters("CI")
        stateSaver("SI") = Me.Context.Parameters("SI")
        stateSaver("NSI") = Me.Context.Parameters("NSI")
    End Sub

    Public Overloads Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.Uninstall(savedState)
        UninstallClass.Functions.Uninstall_Server(Me.Context, savedState)
    End Sub

End Class
