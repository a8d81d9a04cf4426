Imports Xunit

Public Class StationTests

    <Fact>
    Public Sub SetDataDayStoresPrecipTmaxTminUnderItsDate()
        Dim stn As New Station("1000001")
        ' A line reads Date,Precip,Tmax,Tmin, the same column order the DataRoot files use; one
        ' line is enough for the station to report data and to make that date its last day.
        stn.SetDataDay("2018-03-05,12.5,8.0,-2.0")
        Dim dDay As New Date(2018, 3, 5)
        Assert.True(stn.GetHasData())
        Assert.Equal(dDay, stn.GetLastDataDay())
        Assert.Equal(12.5, stn.GetPt(dDay))
        Assert.Equal(8.0, stn.GetTmax(dDay))
        Assert.Equal(-2.0, stn.GetTmin(dDay))
        ' A day without a line reads as missing, next year's included.
        Assert.Equal(-99.9, stn.GetPt(New Date(Date.Now.Year + 1, 6, 1)))
    End Sub

    <Fact>
    Public Sub SetLayersSplitsOneCapacityIntoFourAndSumsSeveral()
        Dim stn As New Station("1000001")
        ' A single zero depth with one capacity makes four layers of 30: 150 / 4 = 37.5 comes back
        ' as 38 in each layer, while the total stays 150.
        stn.SetLayers(New Integer() {0}, New Integer() {150})
        Assert.Equal(4, stn.GetLayers())
        Assert.Equal(150, stn.GetTotalAWC())
        For L = 0 To 3
            Assert.Equal(38, stn.GetLayerCap(L))
            Assert.Equal(30, stn.GetLayerDepth(L))
        Next

        ' A second call replaces the layers rather than adding to them, giving three layers with a
        ' total of 10 + 20 + 30 = 60.
        stn.SetLayers(New Integer() {20, 30, 40}, New Integer() {10, 20, 30})
        Assert.Equal(3, stn.GetLayers())
        Assert.Equal(60, stn.GetTotalAWC())
        Assert.Equal(40, stn.GetLayerDepth(2))
    End Sub

    <Fact>
    Public Sub SetMonthlyPtNormalsAveragesEachMonthOverTheYears()
        Dim stn As New Station("1000001")
        ' 270 mm of January rain over three years, all other days missing.
        stn.SetDataDay("2018-01-10,100,1,-1")
        stn.SetDataDay("2019-01-10,80,1,-1")
        stn.SetDataDay("2020-01-20,90,1,-1")
        stn.SetDataDay("2020-02-01,6,1,-1")
        ' January sums to 100 + 80 + 90 = 270 over three years, giving 90. February's 6 gives 2
        ' and March gives 0, so missing days are not counted as -99.9.
        stn.SetMonthlyPtNormals(2018, 2020)
        Assert.Equal(90.0, stn.GetMonthNormPt(1), 6)
        Assert.Equal(2.0, stn.GetMonthNormPt(2), 6)
        Assert.Equal(0.0, stn.GetMonthNormPt(3), 6)
    End Sub

    <Fact>
    Public Sub GetPEUsesLessRadiationOverSnowDeeperThanTen()
        Dim stn As New Station("1000001")
        stn.SetInfo("Alpha", 50.0, -100.0)
        stn.SetDataDay("2018-06-21,0,25,15")
        Dim dDay As New Date(2018, 6, 21)
        Assert.Equal(23.7456, stn.GetSolRad(dDay), 3)
        ' Snow 10 deep still gives the bare-ground value; only at 20 does the estimate drop.
        Assert.Equal(4.7398, stn.GetPE(dDay, 0.0), 3)
        Assert.Equal(4.7398, stn.GetPE(dDay, 10.0), 3)
        Assert.Equal(1.3051, stn.GetPE(dDay, 20.0), 3)
    End Sub

    <Fact>
    Public Sub GetBMTNeverFallsBelowItsStartValue()
        Dim stn As New Station("1000001")
        stn.SetInfo("Alpha", 50.0, -100.0)
        stn.SetDataDay("2018-01-15,0,-10,-20")
        stn.SetDataDay("2018-06-21,0,25,15")
        ' On a cold January day, each index from 0 to 4 returns the start value 0.4 unchanged.
        For iBMT = 0 To 4
            Assert.Equal(0.4F, stn.GetBMT(iBMT, New Date(2018, 1, 15), 0.4F))
        Next
        Assert.True(stn.GetBMT(1, New Date(2018, 6, 21), 0.4F) > 0.4F)
    End Sub

    <Fact>
    Public Sub AboveThePolarCircleTheSunShinesAllDayInJuneAndNotAtAllInDecember()
        Dim stn As New Station("1000003")
        stn.SetInfo("Polar", 75.0, -95.0)
        stn.SetDataDay("2018-06-21,0,25,15")
        stn.SetDataDay("2018-12-21,0,25,15")
        Dim dJune As New Date(2018, 6, 21)
        Assert.Equal(24.952, stn.GetSolRad(dJune), 3)
        Assert.True(stn.GetPE(dJune, 0.0) > 0)
        Assert.True(stn.GetBMT(1, dJune, 0.4F) > 0.4F)
        Dim dDecember As New Date(2018, 12, 21)
        ' At 75° north, December's radiation is zero, so BMT stays at its start value.
        Assert.Equal(0.0, stn.GetSolRad(dDecember))
        Assert.Equal(0.4F, stn.GetBMT(1, dDecember, 0.4F))
    End Sub

End Class
