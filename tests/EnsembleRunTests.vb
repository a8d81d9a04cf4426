Imports System.IO
Imports System.Text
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
                    Assert.InRange(dZ - (1.0 + iRow / 10) * (CDbl(astr(10)) - CDbl(astr(6))) / 25.4, -0.015, 0.015)
                    Assert.InRange(CDbl(astr(3)) - (0.897 * dLastPDI + dZ / 3.0), -0.015, 0.015)
                    dLastPDI = CDbl(astr(3))
                Next
                Assert.Equal(1 + 120, File.ReadAllLines(root.OutputFile(iMember, strID & "_VSMB.csv")).Length)
                Dim strSPEI() As String = File.ReadAllLines(root.SPEIFile(iMember, strID))
                Assert.Equal("Year,Month,P-PE", strSPEI(0))
                Assert.Equal(5, strSPEI.Length)
                ' With gamma 0 and no precipitation normals, January's CAFEC water in is alpha times
                ' PET plus beta times the room the soil has at the start. Each layer starts at half
                ' its capacity less 30%: 4 x (19 - 11.4) = 30.4 of Alpha's 150 mm, and
                ' 8 + 10 + 12 + 14 = 44 of Beta's 220 mm.
                Dim astrJan() As String = strPDI(1).Split(","c)
                Dim dPET As Double = CDbl(astrJan(5)) - CDbl(strSPEI(1).Split(","c)(2))
                Dim dRoom As Double = If(strID = "1000001", 150 - 30.4, 220 - 44)
                Assert.InRange(CDbl(astrJan(6)) - (0.8 * dPET + 0.5 * dRoom), -0.1, 0.1)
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

    <Fact>
    Public Sub HeavyRainOnDrySoilPassesWhatTheTopLayerCannotHoldDown()
        ' A warm dry spring empties Alpha's soil, then 1000 mm fall on 10 June: more sinks in than
        ' the top layer has room for, and the rest must reach the layers below.
        Dim root As New DataRoot(New Date(2018, 6, 10))
        Dim sbData As New StringBuilder("Date,Precip,Tmax,Tmin" & vbLf)
        For iDay = 0 To root.LastDay.DayOfYear - 2
            sbData.Append(New Date(2018, 1, 1).AddDays(iDay).ToString("yyyy-MM-dd") & ",0.0,25.0,15.0" & vbLf)
        Next
        sbData.Append("2018-06-10,1000.0,25.0,15.0" & vbLf)
        File.WriteAllText(Path.Combine(root.Root, "MonthlyForecasts", root.Label & "Forecast", "0", "1000001.csv"), sbData.ToString())
        Assert.True(root.Run() = 0, root.Output.ToString())

        Dim strVSMB() As String = File.ReadAllLines(root.OutputFile(0, "1000001_VSMB.csv"))
        Dim iTotal As Integer = Array.IndexOf(strVSMB(0).Split(","c), "TotMoist")
        Dim dBefore As Double = CDbl(strVSMB(strVSMB.Length - 2).Split(","c)(iTotal))
        Assert.True(CDbl(strVSMB(strVSMB.Length - 1).Split(","c)(iTotal)) > dBefore + 100, strVSMB(strVSMB.Length - 1))
    End Sub

    <Fact>
    Public Sub UnderACommaCultureNumbersAreStillReadAndWrittenWithAPoint()
        Dim root As New DataRoot(New Date(2018, 1, 31))
        Assert.True(root.Run("de_DE.UTF-8") = 0, root.Output.ToString())
        Dim astrJan() As String = File.ReadAllLines(root.OutputFile(0, "1000001_PDI.csv"))(1).Split(","c)
        Assert.Equal(11, astrJan.Length)
        Assert.Equal("62.0", astrJan(5))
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
