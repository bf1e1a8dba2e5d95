Imports System.IO

''' <summary>
''' One registry folder of the tests' own (MONO_REGISTRY_PATH), set before the first registry use;
''' the install host runs on it too, so the classes that use it share a collection and run in turn.
''' </summary>
Friend Module TestRegistry
    Public ReadOnly Folder As String = UseOwnRegistry()
    Public ReadOnly ServerKey As String = "Software\GaltaLor Ltd\WinDIP Enterprise\Server"

    Private Function UseOwnRegistry() As String
        Dim Own = Path.Combine(Path.GetTempPath(), "DMInstall.Tests.registry." & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Own)
        Return Own
    End Function
End Module
