Imports System.IO
Imports System.Xml.Linq
Imports LicenseAdapter.Installer
Imports Xunit

''' <summary>
''' The units come from the sx32w stand-in, which reads the file named by SX32W_UNITS; the
''' tests that use it run one at a time.
''' </summary>
<Collection("sx32w")>
Public Class DongleTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SX32W_UNITS", Nothing)
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' Two units of developer ID 18584 (IDs 1001 and 1002 at word 0) and one of another ID.
    ''' </summary>
    Friend Shared Sub AttachUnits(ByVal folder As String)
        Dim unitFile As String = Path.Combine(folder, "units.txt")
        File.WriteAllLines(unitFile, {"18584 4660 1 5 1 0 64 1001 7", "12345 1 1 0 0 0 64 3003", "18584 4661 2 15 2 1 128 1002"})
        Environment.SetEnvironmentVariable("SX32W_UNITS", unitFile)
    End Sub

    Private Shared Function Ids(ByVal entries As IEnumerable(Of IDescribable)) As Integer()
        Return entries.Select(Function(d As IDescribable) d.GetId()).ToArray()
    End Function

    Private Shared Function Dongle(ByVal id As Integer) As IDescribable
        Dim info As New DongleInfo()
        info.SetId(id)
        Return info
    End Function

    <Fact>
    Public Sub ReadDonglesFindsTheUnitsOfTheDeveloperId()
        AttachUnits(_folder)
        Dim reader As New DongleReader()
        Dim result As ResultItem = reader.ReadDongles()
        Assert.Equal(InitStatus.Success, result.GetStatus())
        Assert.Equal({1001, 1002}, Ids(reader.GetEntries()))
    End Sub

    <Fact>
    Public Sub ReadDonglesReportsMissingUnitsAsDongleError()
        Dim reader As New DongleReader()
        Assert.Equal(InitStatus.DongleError, reader.ReadDongles().GetStatus())
        Assert.Empty(reader.GetEntries())

        Environment.SetEnvironmentVariable("SX32W_UNITS", Path.Combine(_folder, "missing.txt"))
        Dim result As ResultItem = New DongleReader().ReadDongles()
        Assert.Equal(InitStatus.DongleError, result.GetStatus())
        Assert.Equal(3, result.GetCode())
    End Sub

    <Fact>
    Public Sub ItemStoreKeepsEachIdOnceWithItsFirstTimestamp()
        Dim file As String = Path.Combine(_folder, "Dongles.xml")
        Dim first As New ItemStore(file, {Dongle(1), Dongle(2)})
        first.SaveTo()
        Dim stamp As String = XDocument.Load(file).Root.Elements().First().Attribute(xname_recordTimestamp).Value
        Threading.Thread.Sleep(1100)
        Dim second As New ItemStore(file, {Dongle(2), Dongle(3)})
        second.SaveTo()

        Dim records As XElement() = XDocument.Load(file).Root.Elements().ToArray()
        Assert.Equal({"1", "2", "3"}, records.Select(Function(e As XElement) e.Attribute(xname_recordDonglIDAttr).Value))
        Assert.Equal(stamp, records(0).Attribute(xname_recordTimestamp).Value)
        Assert.EndsWith("1, 2, 3", New SummaryReader(second).GetSummary())
    End Sub

    <Fact>
    Public Sub InstallReportAppendsToAnExistingLog()
        Dim file As String = Path.Combine(_folder, "InitialisationLog.xml")
        Dim first As New InstallReport(file, New Results(Of Integer()) With {.AdditionalInfo = {1, 2}, .Log = New List(Of String) From {"first run"}})
        first.SaveTo()
        Dim second As New InstallReport(file, New Results(Of Integer()) With {.AdditionalInfo = {2, 3}, .Log = New List(Of String) From {"second run"}, .Exceptions = New List(Of Exception) From {New InvalidOperationException("broken")}})
        second.SaveTo()

        Dim root As XElement = XDocument.Load(file).Root
        Assert.Equal({"1", "2", "3"}, root.Element(xname_donglesE).Elements().Select(Function(e As XElement) e.Attribute(xname_recordDonglIDAttr).Value))
        Assert.Equal({"first run", "second run"}, root.Element(xname_logE).Elements().Select(Function(e As XElement) e.Element(xname_recordDescrE).Value))
        Assert.Contains("broken", root.Element(xname_exceptionsE).Element(xname_recordException).Value)
    End Sub

    <Fact>
    Public Sub FormWritesTheInitialisationFiles()
        AttachUnits(_folder)
        Dim previous As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = _folder
        Try
            Using form As New InitialisatonForm()
                form.Show()
            End Using
            For Each name As String In {"Dongles.xml", "InitialisationLog.xml", "Initialisation.txt"}
                Assert.Contains("1002", File.ReadAllText(name))
            Next
            Assert.False(File.Exists("InitialisationError.txt"))

            File.WriteAllText("StartupContext.xml", "<StartupContext>")
            Using form As New InitialisatonForm()
                form.Show()
            End Using
            Assert.Contains("XmlException", File.ReadAllText("InitialisationError.txt"))
            Assert.Contains("XmlException", XDocument.Load("InitialisationLog.xml").Root.Element(xname_exceptionsE).Value)
        Finally
            Environment.CurrentDirectory = previous
        End Try
    End Sub
End Class
