''' <summary>
''' Rules of the first commit's plumbing: the central memory log and the zone lookup by number.
''' </summary>
Public Class InfrastructureTests

    <Fact>
    Public Sub MemoryLogFiltersBySeverityAndCategoryAndKeepsTheNewest()
        Dim log As New CentralLog.MemoryLogger
        log.Log(CentralLog.eSeverity.Low, CentralLog.eCategory.Hardware, "first")
        log.Log(CentralLog.eSeverity.High, CentralLog.eCategory.Hardware, "hardware")
        log.Log(CentralLog.eSeverity.Fatal, CentralLog.eCategory.Operation, "operation")

        ' High takes the High entry and the Fatal one, so the filter keeps the given severity and
        ' every level above it; the Low "first" entry drops out.
        Assert.Equal(2, log.GetAllLogs(CentralLog.eSeverity.High).Count)
        Dim hw = log.GetSpecificLogs(CentralLog.eSeverity.Medium, CentralLog.eCategory.Hardware)
        Assert.Single(hw)
        Assert.Contains("hardware", hw(0))
        ' eCategory.All matches every category, so from Low upward all three entries count.
        Assert.Equal(3, log.GetSpecificLogs(CentralLog.eSeverity.Low, CentralLog.eCategory.All).Count)

        For i As Integer = 1 To 1100
            log.Log(CentralLog.eSeverity.Low, CentralLog.eCategory.Operation, "n" & i)
        Next
        Dim all = log.GetAllLogs(CentralLog.eSeverity.Low)
        ' 3 + 1100 = 1103 entries were logged, but only 1001 are held, and the last in the list is
        ' the newest one.
        Assert.Equal(1001, all.Count)
        Assert.Contains("n1100", all(all.Count - 1))
    End Sub

    <Fact>
    Public Sub ZonesAreFoundByTheirNumberWhateverTheOrderAdded()
        Dim zones As New DeviceZones
        ' An empty collection answers Nothing rather than throwing.
        Assert.Null(zones.GetZoneByNo(1))
        zones.Add(New DeviceZone(3, Nothing))
        zones.Add(New DeviceZone(1, Nothing))
        Assert.Equal(3, zones.GetZoneByNo(3).No)
        Assert.Equal(1, zones.GetZoneByNo(1).No)
        ' Numbers between, below and above the added ones find nothing, so the lookup matches No
        ' exactly and does not go by position in the collection.
        Assert.Null(zones.GetZoneByNo(2))
        Assert.Null(zones.GetZoneByNo(0))
        Assert.Null(zones.GetZoneByNo(4))
    End Sub

End Class
