Imports System.IO
Imports Xunit

Public Class EnsembleRunTests

    <Fact>
    Public Sub RunWritesIndicesBudgetAndSPEIInputForEveryMemberAndStation()
        Dim root As New DataRoot(New Date(2018, 4, 30))
        Assert.True(root.Run() = 0, root.Output.ToString())

        For iMember = 0 To 20
            For Each strID As String In DataRoot.StationIDs
                Dim strPDI() As String = File.ReadAllLines(root.OutputFile(iMember, strID & "_PDI.csv"))
                Assert.Equal("StnID,Year,Month,PDI,MoistAnomInd,Precip,CafecWaterIn,DeltaPDI,BM_PDI,BM_MoistAnomInd,WaterIn", strPDI(0))
                Assert.Equal(5, strPDI.Length)
                Dim dLastPDI As Double = 0
                For iRow = 1 To 4
                    Dim astr() As String = strPDI(iRow).Split(","c)
                    Assert.Equal(strID & ",2018," & iRow, String.Join(",", astr, 0, 3))
                    ' Z is K times the departure of water in from its CAFEC value, over 25.4;
                    ' the calibration's K for month M is 1 + M/10.
                    Dim dZ As Double = CDbl(astr(4))
                    Assert.Equal((1.0 + iRow / 10) * (CDbl(astr(10)) - CDbl(astr(6))) / 25.4, dZ, 1)
                    Assert.InRange(CDbl(astr(3)) - (0.897 * dLastPDI + dZ / 3.0), -0.015, 0.015)
                    dLastPDI = CDbl(astr(3))
                Next
                Assert.Equal(1 + 120, File.ReadAllLines(root.OutputFile(iMember, strID & "_VSMB.csv")).Length)
                Dim strSPEI() As String = File.ReadAllLines(root.SPEIFile(iMember, strID))
                Assert.Equal("Year,Month,P-PE", strSPEI(0))
                Assert.Equal(5, strSPEI.Length)
            Next
        Next
        Assert.Equal("Month,Station,K_prime", File.ReadAllLines(root.LoserFile())(0))

        ' Snow piles up through the cold months and melts on the warm days of March: the pack
        ' falls while water in exceeds rain.
        Dim strVSMB() As String = File.ReadAllLines(root.OutputFile(0, "1000001_VSMB.csv"))
        Dim iCover As Integer = Array.IndexOf(strVSMB(0).Split(","c), "Snow Cover")
        Dim iRain As Integer = Array.IndexOf(strVSMB(0).Split(","c), "Rain")
        Dim iWaterIn As Integer = Array.IndexOf(strVSMB(0).Split(","c), "WaterIn")
        Dim dFeb28() As String = strVSMB(59).Split(","c)
        Dim dMar3() As String = strVSMB(62).Split(","c)
        Assert.True(CDbl(dFeb28(iCover)) > 50, strVSMB(59))
        Assert.True(CDbl(dMar3(iCover)) < CDbl(strVSMB(61).Split(","c)(iCover)) - 5, strVSMB(62))
        Assert.True(CDbl(dMar3(iWaterIn)) > CDbl(dMar3(iRain)) + 5, strVSMB(62))
        Assert.Equal(0.0, CDbl(strVSMB(120).Split(","c)(iCover)))
    End Sub

End Class

Public Class RunErrorPathTests

    <Fact>
    Public Sub StationWithoutCalibrationGetsNoOutputWhileTheOtherDoes()
        Dim root As New DataRoot(New Date(2018, 1, 31))
        For iMember = 0 To 20
            File.Delete(Path.Combine(root.Root, "Misc", "PDICal", iMember.ToString(), "1000002.csv"))
        Next
        Assert.True(root.Run() = 0, root.Output.ToString())
        For iMember = 0 To 20
            Assert.True(File.Exists(root.OutputFile(iMember, "1000001_PDI.csv")))
            Assert.True(File.Exists(root.SPEIFile(iMember, "1000001")))
            Assert.False(File.Exists(root.OutputFile(iMember, "1000002_PDI.csv")))
            Assert.False(File.Exists(root.OutputFile(iMember, "1000002_VSMB.csv")))
            Assert.False(File.Exists(root.SPEIFile(iMember, "1000002")))
        Next
    End Sub

    <Fact>
    Public Sub WithoutSnowMeltTableNoStationGetsOutputAndTheRunEnds()
        Dim root As New DataRoot(New Date(2018, 1, 31))
        File.Delete(Path.Combine(root.Root, "Misc", "NAISSnowMeltTable.csv"))
        Assert.True(root.Run() = 0, root.Output.ToString())
        Assert.Empty(Directory.GetFiles(Path.Combine(root.Root, "Indices"), "*.csv", SearchOption.AllDirectories))
        Assert.True(File.Exists(root.LoserFile()))
    End Sub

End Class
