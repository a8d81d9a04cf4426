Imports Xunit

Public Class VWBMODTests

    <Fact>
    Public Sub ZTablesHoldTheCurvesForOneToOneHundredPercent()
        Dim vwb As New VWBMOD
        Assert.Equal(100, vwb.dZTable1.Length)
        Assert.Equal(100, vwb.dZTable2.Length)
        ' Index i holds the value for i + 1 percent: the first table falls from about 16 to 0.84,
        ' the second from 1.55 to 0.83.
        Assert.Equal(15.9782, vwb.dZTable1(0), 3)
        Assert.Equal(1.3248, vwb.dZTable1(49), 3)
        Assert.Equal(0.8364, vwb.dZTable1(99), 3)
        Assert.Equal(1.5537, vwb.dZTable2(0), 3)
        Assert.Equal(1.0082, vwb.dZTable2(49), 3)
        Assert.Equal(0.8266, vwb.dZTable2(99), 3)
    End Sub

End Class
