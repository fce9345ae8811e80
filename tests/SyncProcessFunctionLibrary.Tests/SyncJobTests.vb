Imports System.IO
Imports Xunit

''' <summary>
''' Shares SyncFixture with LocalJobTests for the server, registry and PATH. Tests in one collection
''' run one after another, so the PATH and TZ changes below don't reach a concurrent test.
''' </summary>
<Collection("sync")>
Public Class SyncJobTests

    Private ReadOnly fixture As SyncFixture

    Public Sub New(inFixture As SyncFixture)
        fixture = inFixture
    End Sub

    ''' <summary>
    ''' Each call builds a new library, so whatever it picks up when constructed reflects the
    ''' environment at that moment.
    ''' </summary>
    Private Shared Function NewLibrary() As Global.SyncProcessFunctionLibrary.SyncProcessFunctionLibrary
        Return New Global.SyncProcessFunctionLibrary.SyncProcessFunctionLibrary
    End Function

    ''' <summary>
    ''' Builds a one-record VFPData description of a file to send. file_path names the folder the
    ''' receiver writes it under, and file_size is the length being declared.
    ''' </summary>
    Private Shared Function DocumentXml(name As String, filePath As String, fileSize As Long) As String
        Return String.Format("<VFPData><table><name>{0}</name><file_path>{1}</file_path><mime_type>application/octet-stream</mime_type><file_size>{2}</file_size></table></VFPData>", name, filePath, fileSize)
    End Function

    ''' <summary>
    ''' Keeps the server's record order, so the Assert.Equal checks on it depend on order. A table
    ''' without serialno throws.
    ''' </summary>
    Private Shared Function SerialNumbers(vfpData As String) As IEnumerable(Of String)
        Return XDocument.Parse(vfpData).Root.Elements("table").Select(Function(table) table.Element("serialno").Value)
    End Function

    <Fact>
    Public Sub New_PicksTheSyncAddressOnlyOnceTheUpdaterServiceIsStarted()
        ' The fixture put stubs first on PATH, so cutting everything up to the first separator
        ' removes only the stub directory, and with it the stub sc.exe.
        Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", searchPath.Substring(searchPath.IndexOf(Path.PathSeparator) + 1))
        Try
            Assert.Equal("", NewLibrary().GetRegistrationInfo("1001"))
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
        ' A library built after PATH is restored is expected to reach the server and get system
        ' 1001's record.
        Assert.Contains("<name>Head Office</name>", NewLibrary().GetRegistrationInfo("1001"))
    End Sub

    <Fact>
    Public Sub UpdateLastSync_StoresTheLastSyncOfAKnownSystemOnly()
        ' "1" marks a stored update, which then shows as the record's synclastpc. An unknown
        ' serial gets an empty answer.
        Assert.Equal("1", NewLibrary().UpdateLastSync("1004", "17", "WAREHOUSE-PC", "bob", "127.0.0.1", "UTC"))
        Assert.Contains("<synclastpc>WAREHOUSE-PC</synclastpc>", NewLibrary().GetRegistrationInfo("1004"))
        Assert.Equal("", NewLibrary().UpdateLastSync("9999", "17", "WAREHOUSE-PC", "bob", "127.0.0.1", "UTC"))
    End Sub

    <Fact>
    Public Sub GetRegistrationInfo_GivesTheRecordOrEmptyVFPDataForAnUnknownSystem()
        Dim record As String = NewLibrary().GetRegistrationInfo("1002")
        Assert.Equal("REG-1002", XDocument.Parse(record).Root.Element("table").Element("regfile").Value)
        ' An unknown system still gets a VFPData document, only an empty one.
        Assert.Contains("<VFPData/>", NewLibrary().GetRegistrationInfo("9999"))
    End Sub

    <Fact>
    Public Sub Requests_AreStampedWithUtcSecondsInAnyTimeZone()
        Dim zone As String = Environment.GetEnvironmentVariable("TZ")
        ' Kolkata is UTC+5:30, so a stamp taken from local time would be 19800 seconds ahead and
        ' fall outside the window of up to 60 seconds back that is checked below.
        Environment.SetEnvironmentVariable("TZ", "Asia/Kolkata")
        ' TimeZoneInfo caches the local zone. Clearing the cache makes the new TZ take effect, and
        ' the Finally clears it again after restoring TZ.
        TimeZoneInfo.ClearCachedData()
        Try
            Dim api As New Global.SyncProcessFunctionLibrary.PPSAPIBase("", "1001", "")
            api.SetEndpoint("http://sync-dev.example/systems/1001/registration")
            Dim header As String = api.GenerateHeader()
            ' Takes the text between oauth_timestamp=" and the next quote, so
            ' oauth_timestamp="123" gives 123.
            Dim stamp As Long = Long.Parse(header.Split(New String() {"oauth_timestamp="""}, StringSplitOptions.None)(1).Split(""""c)(0))
            Assert.InRange(stamp, DateTimeOffset.UtcNow.ToUnixTimeSeconds() - 60, DateTimeOffset.UtcNow.ToUnixTimeSeconds())
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub StartSyncCycle_ReportsEachMismatchAsItsMessage()
        Dim library = NewLibrary()
        ' Each call sets one more field to its registered value, so each message names the field
        ' that is still wrong. With all four matching, the last call must open a cycle.
        Assert.Equal("Error : system not found!", library.StartSyncCycle("9999", "REG-9999", "OFFICE-PC", "anna"))
        Assert.Equal("Error : regfile does not match!", library.StartSyncCycle("1001", "REG-WRONG", "OFFICE-PC", "anna"))
        Assert.Equal("Error : synclastpc does not match!", library.StartSyncCycle("1001", "REG-1001", "OTHER-PC", "anna"))
        Assert.Equal("Error : synclastuser does not match!", library.StartSyncCycle("1001", "REG-1001", "OFFICE-PC", "eve"))
        SyncFixture.OpenCycle("1001", "REG-1001", "OFFICE-PC", "anna")
    End Sub

    <Fact>
    Public Sub SyncFamilyInfo_ListsTheSystemsToUploadTo()
        ' OpenCycle gives the cycle id and secret, which each cycle-bound call takes as its last
        ' two arguments.
        Dim cycle As String() = SyncFixture.OpenCycle("1001", "REG-1001", "OFFICE-PC", "anna")
        Assert.Equal({"1002", "1003"}, SerialNumbers(NewLibrary().SyncFamilyInfo("1001", "upload", cycle(0), cycle(1))))
    End Sub

    <Fact>
    Public Sub UploadTransactions_ReachesEachReceivingSystemsEncryptedDownload()
        Dim transaction As String = "TX-" & Guid.NewGuid().ToString("N")
        Dim sender As String() = SyncFixture.OpenCycle("1001", "REG-1001", "OFFICE-PC", "anna")
        Assert.Equal("1", NewLibrary().UploadTransactions("1001", transaction, sender(0), sender(1)))
        ' The receiver opens its own cycle. Its download arrives encrypted and is decrypted before
        ' it is searched for the unique transaction id.
        Dim receiver As String() = SyncFixture.OpenCycle("1003", "REG-1003")
        Dim record As XElement = SyncFixture.FindRecord(SyncFixture.Decrypt(NewLibrary().DownloadTransactions("1003", receiver(0), receiver(1))), "ppstransaction", transaction)
        Assert.Equal("1001", record.Element("sendingserialno").Value)
    End Sub

    <Fact>
    Public Sub DownloadedTransaction_IsTakenOffTheQueueWhenDoneAndComesBackWhenReassigned()
        Dim transaction As String = "TX-" & Guid.NewGuid().ToString("N")
        Dim sender As String() = SyncFixture.OpenCycle("1002", "REG-1002")
        Assert.Equal("1", NewLibrary().UploadTransactions("1002", transaction, sender(0), sender(1)))
        Dim cycle As String() = SyncFixture.OpenCycle("1001", "REG-1001", "OFFICE-PC", "anna")
        Dim library = NewLibrary()
        ' The closure fetches and decrypts again on each call, so each assertion sees the server's
        ' current queue for 1001.
        Dim download = Function() SyncFixture.FindRecord(SyncFixture.Decrypt(library.DownloadTransactions("1001", cycle(0), cycle(1))), "ppstransaction", transaction)
        Dim uniqueid As String = download().Element("uniqueid").Value

        ' Marking the transaction done removes it from the download. A second mark gets an empty
        ' answer, and reassigning brings it back.
        Assert.Equal("1", library.UpdateDownloadedTransaction("1001", "1002", uniqueid, cycle(0), cycle(1)))
        Assert.Null(download())
        Assert.Equal("", library.UpdateDownloadedTransaction("1001", "1002", uniqueid, cycle(0), cycle(1)))
        Assert.Equal("1", library.ReassignDownloadedTransaction("1001", "1002", uniqueid, cycle(0), cycle(1)))
        Assert.NotNull(download())
    End Sub

    <Fact>
    Public Sub UploadDocuments_InChunksAndGetDocumentWritesTheSameBytes()
        Dim name As String = "report-" & Guid.NewGuid().ToString("N") & ".bin"
        Dim outbox As String = Path.Combine(fixture.SyncLocation, "outbox")
        Directory.CreateDirectory(outbox)
        ' VB sizes arrays by upper bound, so this gives 2600001 bytes. The fixed seed 7 makes them
        ' the same on every run.
        Dim content(2600000) As Byte
        Call New Random(7).NextBytes(content)
        File.WriteAllBytes(Path.Combine(outbox, name), content)
        Dim sender As String() = SyncFixture.OpenCycle("1001", "REG-1001", "OFFICE-PC", "anna")
        ' After the cycle pair come the MIME type, the folder and name of the local file, and a
        ' final "1". The declared size equals the file's length.
        Assert.Equal("1", NewLibrary().UploadDocuments("1001", "1002", DocumentXml(name, "received", content.Length), sender(0), sender(1), "application/octet-stream", outbox, name, "1"))

        Dim receiver As String() = SyncFixture.OpenCycle("1002", "REG-1002")
        Dim record As XElement = SyncFixture.FindRecord(SyncFixture.Decrypt(NewLibrary().DownloadDocuments("1002", receiver(0), receiver(1))), "name", name)
        Dim inbox As String = Path.Combine(fixture.SyncLocation, "inbox")
        ' The downloaded record is wrapped back in VFPData as GetDocument's description. The bytes
        ' are expected under inbox, in the record's file_path folder.
        Assert.Equal("1", NewLibrary().GetDocument(record.Element("id").Value, inbox, New XElement("VFPData", record).ToString(), "1001", "1002", receiver(0), receiver(1)))
        Assert.Equal(content, File.ReadAllBytes(Path.Combine(inbox, "received", name)))
    End Sub

    <Fact>
    Public Sub UploadDocuments_CancelsWhenTheServerRefusesAChunk()
        Dim name As String = "short-" & Guid.NewGuid().ToString("N") & ".bin"
        ' New Byte(19) makes 20 bytes, while the description declares 10. The upload is expected
        ' to answer "0" and leave no record in 1002's download.
        File.WriteAllBytes(Path.Combine(fixture.SyncLocation, name), New Byte(19) {})
        Dim sender As String() = SyncFixture.OpenCycle("1001", "REG-1001", "OFFICE-PC", "anna")
        Assert.Equal("0", NewLibrary().UploadDocuments("1001", "1002", DocumentXml(name, "received", 10), sender(0), sender(1), "application/octet-stream", fixture.SyncLocation, name, "1"))
        Dim receiver As String() = SyncFixture.OpenCycle("1002", "REG-1002")
        Assert.DoesNotContain(name, SyncFixture.Decrypt(NewLibrary().DownloadDocuments("1002", receiver(0), receiver(1))))
    End Sub

    <Fact>
    Public Sub DownloadedDocument_IsTakenOffTheQueueWhenDoneAndComesBackWhenReassigned()
        Dim name As String = "empty-" & Guid.NewGuid().ToString("N") & ".txt"
        Dim sender As String() = SyncFixture.OpenCycle("1001", "REG-1001", "OFFICE-PC", "anna")
        ' A zero-size document with no local file arguments still uploads, and its queued id
        ' drives the done and reassign calls below.
        Assert.Equal("1", NewLibrary().UploadDocuments("1001", "1003", DocumentXml(name, "received", 0), sender(0), sender(1)))
        Dim cycle As String() = SyncFixture.OpenCycle("1003", "REG-1003")
        Dim library = NewLibrary()
        Dim download = Function() SyncFixture.FindRecord(SyncFixture.Decrypt(library.DownloadDocuments("1003", cycle(0), cycle(1))), "name", name)
        Dim id As String = download().Element("id").Value

        Assert.Equal("1", library.UpdateDownloadedDocument("1003", "1001", id, cycle(0), cycle(1)))
        Assert.Null(download())
        Assert.Equal("1", library.ReassignDownloadedDocument("1003", "1001", id, cycle(0), cycle(1)))
        Assert.NotNull(download())
    End Sub

    <Fact>
    Public Sub GetDocument_RefusesAPathOutsideTheDocumentsFolder()
        Dim documents As String = Path.Combine(fixture.SyncLocation, "documents")
        ' file_path climbs out of the documents folder with "..". GetDocument must answer empty
        ' and create nothing beside it.
        Dim record As String = "<VFPData><table><id>1</id><name>escaped.bin</name><file_path>../outside</file_path><mime_type>text/plain</mime_type><chunk_size>10</chunk_size><file_size>10</file_size></table></VFPData>"
        Assert.Equal("", NewLibrary().GetDocument("1", documents, record, "1001", "1002", "1", "secret"))
        Assert.False(Directory.Exists(Path.Combine(fixture.SyncLocation, "outside")))
    End Sub

    <Fact>
    Public Sub EndSyncCycle_ClosesTheCycleSoItsCallsAreRefused()
        Dim cycle As String() = SyncFixture.OpenCycle("1002", "REG-1002")
        ' Once the cycle has ended, its id and secret are expected to be refused, so the upload
        ' answers empty.
        Assert.Equal("1", NewLibrary().EndSyncCycle("1002", cycle(0), cycle(1)))
        Assert.Equal("", NewLibrary().UploadTransactions("1002", "TX-after-end", cycle(0), cycle(1)))
    End Sub

    <Fact>
    Public Sub GetSyncMasterSystems_ListsTheSystemsOfTheServer()
        ' This call answers a dictionary, not XML. syncsystems holds SYNCSRV2's serials, and an
        ' unknown server gives an empty dictionary.
        Dim systems As Dictionary(Of String, Object) = NewLibrary().GetSyncMasterSystems("SYNCSRV2")
        Assert.Equal({"1003", "1004"}, systems("syncsystems"))
        Assert.Empty(NewLibrary().GetSyncMasterSystems("NO-SUCH-SERVER"))
    End Sub

    <Fact>
    Public Sub GetRegFamilyInfo_GivesReceivingSystemsForUploadAndSendingSystemsOtherwise()
        ' For upload the family lists receiving systems, and otherwise sending ones: 1001 sends to
        ' 1002 and 1003, and 1003 receives from 1001.
        Assert.Equal({"1002", "1003"}, SerialNumbers(NewLibrary().GetRegFamilyInfo("1001", "upload")))
        Assert.Equal({"1001"}, SerialNumbers(NewLibrary().GetRegFamilyInfo("1003", "download")))
    End Sub

End Class
