Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Lays out what the calling program's installer would: a registry of the tests' own and a sync
''' folder with its logs folder.
''' </summary>
Public Class SyncFixture

    Public Const LibraryKey As String = "SOFTWARE\Lanvorio\NewSyncMechanism\SyncProcessFunctionLibrary"
    Public ReadOnly SyncLocation As String

    Public Sub New()
        Dim root As String = Path.Combine(Path.GetTempPath(), "synctests-" & Guid.NewGuid().ToString("N"))
        SyncLocation = root & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Path.Combine(root, "logs"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"))
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(LibraryKey)
            key.SetValue("sync_location", SyncLocation)
        End Using
    End Sub

End Class

<CollectionDefinition("sync")>
Public Class SyncCollection
    Implements ICollectionFixture(Of SyncFixture)
End Class
