Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Joins the "sync" collection, so the shared SyncFixture has already pointed the registry and
''' sync_location at its temporary folder before these tests run.
''' </summary>
<Collection("sync")>
Public Class LocalJobTests

    Private ReadOnly fixture As SyncFixture

    Public Sub New(inFixture As SyncFixture)
        fixture = inFixture
    End Sub

    <Fact>
    Public Sub GetRegValue_ReadsAValueAndGivesEmptyForAMissingKey()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\SyncTests\GetRegValue")
            key.SetValue("answer", "42")
        End Using
        Dim library As New Global.SyncProcessFunctionLibrary.SyncProcessFunctionLibrary
        Assert.Equal("42", library.GetRegValue("SOFTWARE\SyncTests\GetRegValue", "answer"))
        ' A key that was never created is expected to give an empty string, not an exception.
        Assert.Equal("", library.GetRegValue("SOFTWARE\SyncTests\NoSuchKey", "answer"))
    End Sub

    <Fact>
    Public Sub WriteToFile_AppendsOneLinePerCallToTheDaysLog()
        Dim library As New Global.SyncProcessFunctionLibrary.SyncProcessFunctionLibrary
        library.WriteToFile("first", "writetest")
        library.WriteToFile("second", "writetest")
        ' The log sits in the logs folder of the fixture's sync folder and is named by the prefix
        ' plus the day as ddMMyyyy. The folder is fresh, so it holds only these two lines.
        Dim lines As String() = File.ReadAllLines(Path.Combine(fixture.SyncLocation, "logs", "writetest" & Now.ToString("ddMMyyyy") & ".txt"))
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("first - ", lines(0))
        Assert.StartsWith("second - ", lines(1))
    End Sub

End Class
