Imports System.IO
Imports System.IO.Compression
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Lays out what the calling program's machine would have: a registry of the tests' own, a sync
''' folder with its logs folder, stubs/ first on PATH for sc.exe, and the stand-in sync server on a
''' free port as the HTTP proxy that the library's development address goes through.
''' </summary>
Public Class SyncFixture
    Implements IDisposable

    Public Const LibraryKey As String = "SOFTWARE\Lanvorio\NewSyncMechanism\SyncProcessFunctionLibrary"
    Public ReadOnly SyncLocation As String
    Private ReadOnly server As Process

    Public Sub New()
        Dim root As String = Path.Combine(Path.GetTempPath(), "synctests-" & Guid.NewGuid().ToString("N"))
        SyncLocation = root & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Path.Combine(root, "logs"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"))
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(LibraryKey)
            key.SetValue("sync_location", SyncLocation)
        End Using

        Dim stubs As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(stubs, "stubs"))
            stubs = Path.GetDirectoryName(stubs.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        stubs = Path.Combine(stubs, "stubs")
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        server = Process.Start(New ProcessStartInfo("python3", String.Format("""{0}"" {1} ""{2}""", Path.Combine(stubs, "sync_server.py"), port, Path.Combine(stubs, "sync-data.json"))) With {.UseShellExecute = False})
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
        Environment.SetEnvironmentVariable("PATH", stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

    ''' <summary>Opens a sync cycle as the calling program does and splits "id : secret".</summary>
    Public Shared Function OpenCycle(serialno As String, regfile As String, Optional pc As String = "TEST-PC", Optional user As String = "tester") As String()
        Dim answer As String = New Global.SyncProcessFunctionLibrary.SyncProcessFunctionLibrary().StartSyncCycle(serialno, regfile, pc, user)
        Assert.Matches("^\d+ : \w+$", answer)
        Return answer.Split(New String() {" : "}, StringSplitOptions.None)
    End Function

    ''' <summary>Decrypts AESZEncrypt's output with the shared key, as the calling program does.</summary>
    Public Shared Function Decrypt(encrypted As String) As String
        Dim data As Byte() = Convert.FromBase64String(encrypted)
        Dim key As String = GetType(Global.SyncProcessFunctionLibrary.AESEncrypt).GetField("AESKey", BindingFlags.NonPublic Or BindingFlags.Static).GetRawConstantValue()
        Using aesAlgorithm As Aes = Aes.Create()
            aesAlgorithm.Key = Encoding.ASCII.GetBytes(key)
            aesAlgorithm.IV = data.Take(16).ToArray()
            Using plain As New CryptoStream(New MemoryStream(data, 16, data.Length - 16), aesAlgorithm.CreateDecryptor(), CryptoStreamMode.Read),
                  unzipped As New GZipStream(plain, CompressionMode.Decompress),
                  reader As New StreamReader(unzipped, Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>The downloaded record (table) whose field has the value, or Nothing.</summary>
    Public Shared Function FindRecord(vfpData As String, field As String, value As String) As XElement
        Return XDocument.Parse(vfpData).Root.Elements("table").FirstOrDefault(Function(table) table.Element(field)?.Value = value)
    End Function

End Class

<CollectionDefinition("sync")>
Public Class SyncCollection
    Implements ICollectionFixture(Of SyncFixture)
End Class
