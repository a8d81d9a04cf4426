''' <summary>
''' Keeps one weather station's location, soil-layer water capacities and daily maximum temperature,
''' minimum temperature and precipitation. Each daily value sits in a grid whose row is the year
''' minus MIN_YEAR and whose column is the day of year minus one. SetDataDay or SetDataDayOld stores
''' one text line per day, and the getters and calculations look up the same grids by date. GetPE
''' relies on GetSolRad and GetBMT relies on GetDayLength, so SetInfo must set the latitude first.
''' SetMonthlyPtNormals must run after the daily data is loaded.
''' </summary>
Public Class Station

    Const MIN_YEAR As Integer = 2017
    Const MAX_DAYS As Integer = 366

    ''' <summary>
    ''' Every grid cell starts at this value, and the getters return it for any day that was never
    ''' loaded.
    ''' </summary>
    Const MISSING As Double = -99.9

    Dim iTotalCap As Integer
    Dim iLayerCount As Integer
    Dim iLayerMaxDepth() As Integer
    Dim iLayerMaxCap() As Integer
    Dim strID As String
    Dim strName As String
    Dim dLat As Double
    Dim dLon As Double
    Dim dPt(,) As Double
    Dim dTx(,) As Double
    Dim dTn(,) As Double
    ''' <summary>
    ''' Index 0 is January. SetMonthlyPtNormals adds into these values, so the constructor starts
    ''' them at zero.
    ''' </summary>
    Dim dNormPt(11) As Double
    Dim dLastDay As Date

    Dim bHasInfo As Boolean
    Dim bHasData As Boolean

    Dim PositionInQueue As Integer

    Sub New(ByVal strStnID As String)
        strID = strStnID
        ' Rows run from 0 to one past the current year's offset from MIN_YEAR, so the year after
        ' the running one still fits, and 366 columns cover leap years. A date outside these rows
        ' raises an index error in every method that looks it up.
        ReDim dTx(Date.Now.Year - MIN_YEAR + 1, MAX_DAYS - 1)
        ReDim dTn(Date.Now.Year - MIN_YEAR + 1, MAX_DAYS - 1)
        ReDim dPt(Date.Now.Year - MIN_YEAR + 1, MAX_DAYS - 1)
        For Y = 0 To Date.Now.Year - MIN_YEAR + 1
            For D = 0 To 365
                dTx(Y, D) = MISSING
                dTn(Y, D) = MISSING
                dPt(Y, D) = MISSING
            Next
        Next
        For M = 0 To 11
            dNormPt(M) = 0
        Next
    End Sub

    Sub SetPositionInQueue(ByVal Position As Integer)
        PositionInQueue = Position
    End Sub

    Function GetPositionInQueue() As Integer
        Return PositionInQueue
    End Function

    Sub SetInfo(ByVal strStnName As String, ByVal dLatitude As Double, ByVal dLongitude As Double)
        strName = strStnName
        dLat = dLatitude
        dLon = dLongitude
        bHasInfo = True
    End Sub

    Sub SetLayers(ByVal iDepths() As Integer, ByVal iCapacities() As Integer)
        ' A single capacity becomes four layers of depth 30, each holding a quarter of the total.
        ' CInt rounds halves to even, so a capacity of 10 gives 2.5 per layer, stored as 2, while
        ' iTotalCap keeps 10. A real one-layer list also lands in this branch.
        If iCapacities.Length = 1 Then
            iLayerCount = 4
            ReDim iLayerMaxDepth(iLayerCount - 1)
            ReDim iLayerMaxCap(iLayerCount - 1)
            Dim iLayerCap As Integer = CInt(iCapacities(0) / 4)
            Dim depth As Integer = 30
            For L = 0 To 3
                iLayerMaxCap(L) = iLayerCap
                iLayerMaxDepth(L) = depth
            Next
            iTotalCap = iCapacities(0)
        Else
            iLayerCount = iCapacities.Length
            ReDim iLayerMaxDepth(iLayerCount - 1)
            ReDim iLayerMaxCap(iLayerCount - 1)
            ' The caller's arrays replace the ones just allocated and are kept by reference, not
            ' copied. iDepths needs one entry for each capacity.
            iLayerMaxDepth = iDepths
            iLayerMaxCap = iCapacities
            iTotalCap = 0
            For L = 0 To iLayerCount - 1
                iTotalCap += iLayerMaxCap(L)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds the loaded precipitation into each calendar month over the inclusive year range, then
    ''' divides by the number of years. Missing days add nothing. The sums build on the current
    ''' values, so a second call adds to the first result. January totals of 90, 120 and 60 over
    ''' three years give 270 / 3 = 90.
    ''' </summary>
    Sub SetMonthlyPtNormals(ByVal iStartYear As Integer, ByVal iEndYear As Integer)
        Dim dtStartDate As New Date(iStartYear, 1, 1)
        Dim dtEndDate As New Date(iEndYear, 12, 31)
        Dim dtTemp As Date
        dtTemp = dtStartDate
        While dtTemp <= dtEndDate
            If dPt(dtTemp.Year - MIN_YEAR, dtTemp.DayOfYear - 1) <> MISSING Then
                dNormPt(dtTemp.Month - 1) += dPt(dtTemp.Year - MIN_YEAR, dtTemp.DayOfYear - 1)
            End If
            dtTemp = dtTemp.AddDays(1)
        End While
        For M = 0 To 11
            dNormPt(M) /= dtEndDate.Year - dtStartDate.Year + 1
        Next
    End Sub

    ''' <summary>
    ''' The line holds a year-month-day date split on hyphens, then precipitation, maximum
    ''' temperature and minimum temperature. So field 1 goes to dPt, field 2 to dTx and field 3 to
    ''' dTn. CDbl parses in the current culture, which Main sets to invariant.
    ''' </summary>
    Sub SetDataDay(ByVal strLine As String)
        Dim strDay As String
        With strLine
            strDay = .Split(",")(0)
            dLastDay = New Date(CInt(strDay.Split("-")(0)), CInt(strDay.Split("-")(1)), CInt(strDay.Split("-")(2)))
            dTx(dLastDay.Year - MIN_YEAR, dLastDay.DayOfYear - 1) = CDbl(.Split(",")(2))
            dTn(dLastDay.Year - MIN_YEAR, dLastDay.DayOfYear - 1) = CDbl(.Split(",")(3))
            dPt(dLastDay.Year - MIN_YEAR, dLastDay.DayOfYear - 1) = CDbl(.Split(",")(1))
        End With
        bHasData = True
    End Sub


    ''' <summary>
    ''' Fixed-width layout, counted from zero: year at 8–11, month at 13–14, day at 16–17, then
    ''' five-character fields for maximum temperature at 19, minimum at 25 and precipitation at 31.
    ''' </summary>
    Sub SetDataDayOld(ByVal strLine As String)
        With strLine
            dLastDay = New Date(CInt(.Substring(8, 4)), CInt(.Substring(13, 2)), CInt(.Substring(16, 2)))
            dTx(dLastDay.Year - MIN_YEAR, dLastDay.DayOfYear - 1) = CDbl(.Substring(19, 5))
            dTn(dLastDay.Year - MIN_YEAR, dLastDay.DayOfYear - 1) = CDbl(.Substring(25, 5))
            dPt(dLastDay.Year - MIN_YEAR, dLastDay.DayOfYear - 1) = CDbl(.Substring(31, 5))
        End With
        bHasData = True
    End Sub
    Function GetHasData() As Boolean
        Return bHasData
    End Function

    Function GetHasInfo() As Boolean
        Return bHasInfo
    End Function

    Function GetTmax(ByVal dDay As Date) As Double
        Return dTx(dDay.Year - MIN_YEAR, dDay.DayOfYear - 1)
    End Function

    Function GetTmin(ByVal dDay As Date) As Double
        Return dTn(dDay.Year - MIN_YEAR, dDay.DayOfYear - 1)
    End Function

    Function GetPt(ByVal dDay As Date) As Double
        Return dPt(dDay.Year - MIN_YEAR, dDay.DayOfYear - 1)
    End Function

    Function GetID() As String
        Return strID
    End Function

    Function GetName() As String
        Return strName
    End Function

    Function GetLatitude() As Double
        Return dLat
    End Function

    Function GetLongitude() As Double
        Return dLon
    End Function

    Function GetLayers() As Integer
        Return iLayerCount
    End Function

    Function GetLayerDepth(ByVal iLayer As Integer) As Integer
        Return iLayerMaxDepth(iLayer)
    End Function

    Function GetLayerCap(ByVal iLayer As Integer) As Integer
        Return iLayerMaxCap(iLayer)
    End Function

    Function GetTotalAWC() As Integer
        Return iTotalCap
    End Function

    Function GetLastDataDay() As Date
        Return dLastDay
    End Function

    Function GetMonthNormPt(ByVal iMonth As Integer) As Double
        Return dNormPt(iMonth - 1)
    End Function


    Function GetCorrectionFactor() As Double
        Return 14.2
    End Function

    ''' <summary>
    ''' Net radiation from GetSolRad is scaled, floored at zero and turned into an evaporation
    ''' depth. That depth is then weighted by slope / (slope + gamma) and multiplied by 1.28. Both
    ''' temperatures for the day should be loaded, because a MISSING value enters the average as
    ''' -99.9.
    ''' </summary>
    Function GetPE(ByVal dDay As Date, ByVal dSnowIceCover As Double) As Double
        Dim dSolRad As Double = GetSolRad(dDay)
        Dim dTavg As Double = (dTx(dDay.Year - MIN_YEAR, dDay.DayOfYear - 1) + dTn(dDay.Year - MIN_YEAR, dDay.DayOfYear - 1)) / 2
        Dim dTk As Double = 273.15 + dTavg

        ' slope of the saturation vapor pressure curve
        Dim dSlope As Double = 10 * Math.Exp(52.58 - 6790.5 / dTk - 5.03 * Math.Log(dTk)) * (6790.5 / dTk ^ 2 - 5.03 / dTk)
        Dim dGamma As Double = (0.06428 * dTavg + 64.5571) / 100

        ' net radiation
        Dim dNetRad As Double = 0.63 * (dSolRad * 1000 * 1000 / 43200) - 40
        If dNetRad < 0 Then
            dNetRad = 0
        End If
        ' This value is kept only when the cover test below fails; otherwise both the net
        ' radiation and its divisor are replaced.
        Dim dPE As Double = dNetRad * 43200 / 2450000.0

        ' snow or ice cover
        If dSnowIceCover > 10 Then
            ' Cover above 10 uses a smaller radiation coefficient and a larger divisor, so the
            ' same sunshine gives less evaporation.
            dNetRad = 0.25 * (dSolRad * 1000 * 1000 / 43200) - 40
            If dNetRad < 0 Then
                dNetRad = 0
            End If
            dPE = dNetRad * 43200 / 2830000.0
        End If

        Return 1.28 * (dSlope * dPE) / (dSlope + dGamma)
    End Function

    Function GetSolRad(ByVal dDay As Date) As Double
        Dim iDays As Integer
        If Date.IsLeapYear(dDay.Year) Then
            iDays = MAX_DAYS
        Else
            iDays = 365
        End If
        ' theta is 0 on January 1, and delta is the declination in radians.
        Dim theta As Double = (dDay.DayOfYear - 1) * 2 * Math.PI / iDays
        Dim delta As Double = _
            0.006917 + _
            -0.399912 * Math.Cos(theta * 1) + 0.070257 * Math.Sin(theta * 1) + _
            -0.006758 * Math.Cos(theta * 2) + 0.000907 * Math.Sin(theta * 2) + _
            -0.002697 * Math.Cos(theta * 3) + 0.00148 * Math.Sin(theta * 3)

        ' Earth's eccentricity factor
        Dim EE0E As Double = 1 + 0.033 * Math.Cos(2 * Math.PI * dDay.DayOfYear / iDays)

        ' latitude
        Dim phi As Double = dLat * Math.PI / 180

        ' hour angle (in radians)
        ' the maximum hour angle, H0
        Dim H0 As Double = -Math.Tan(delta) * Math.Tan(phi)
        Dim H0R As Double
        Dim QEXTR As Double
        ' With no sunrise (H0 > 1) H0R is 0 and QEXTR comes out 0; with no sunset (H0 < -1) H0R is
        ' pi and the sun shines all day.
        If H0 > 1 Then
            H0R = 0.0
        ElseIf H0 < -1 Then
            H0R = Math.PI
        Else
            H0R = Math.Acos(H0)
        End If
        QEXTR = 37.59519868530409 * EE0E * Math.Sin(phi) * Math.Sin(delta) * (H0R - Math.Tan(H0R))

        ' langley to MJ/m2
        QEXTR = QEXTR * 0.568
        Return QEXTR
    End Function

    ''' <summary>
    ''' Adds one day's increment to the running total sBMT for type iBMTs, which runs from 0 to 4.
    ''' The increment is a day-length factor times the sum of a maximum-temperature factor and a
    ''' minimum-temperature factor. Each factor is linear plus quadratic in its distance from a
    ''' base, and is floored at zero. Temperatures are converted to Fahrenheit first, and type 0
    ''' forces the day factor to 1.
    ''' </summary>
    Function GetBMT(ByVal iBMTs As Integer, ByVal dDay As Date, ByVal sBMT As Single) As Single
        '   IBMT=1 PINUS
        '   IBMT=2 LIQUIDAMBAR
        '   IBMT=3 FORBS
        '   IBMT=4 GRASSES

        Dim dayBase() As Double = {0, 8.413, 10.93, 10.94, 24.38}
        Dim dayLinear() As Double = {0, 1.005, 0.9256, 1.389, -1.14}
        Dim dayQuadratic() As Double = {0, 0, -0.06025, -0.08191, 0}

        Dim tempBase() As Double = {44.37, 23.64, 42.65, 42.18, 37.67}
        Dim tmaxLinear() As Double = {0.01086, -0.003512, 0.0002958, 0.0002458, 0.00006733}
        Dim tmaxQuadratic() As Double = {-0.000223, 0.00005026, 0, 0, 0}
        Dim tminLinear() As Double = {0.009732, 0.0003666, 0.0003943, 0.00003109, 0.0003442}
        Dim tminQuadratic() As Double = {-0.0002267, -0.000004282, 0, 0, 0}

        Dim TempX As Double = dTx(dDay.Year - MIN_YEAR, dDay.DayOfYear - 1) * 9 / 5 + 32    'tmax
        Dim TempN As Double = dTn(dDay.Year - MIN_YEAR, dDay.DayOfYear - 1) * 9 / 5 + 32    'tmin

        Dim dDayFactor As Double
        Dim dTmaxFactor As Double
        Dim dTminFactor As Double
        Dim dayLen As Double = GetDayLength(dDay)

        ' For type 4, 12 hours of daylight gives -1.14 × (12 - 24.38) = 14.11. Day lengths never
        ' exceed 24, so this factor stays positive and grows as the days shorten.
        dDayFactor = dayLinear(iBMTs) * (dayLen - dayBase(iBMTs)) + dayQuadratic(iBMTs) * (dayLen - dayBase(iBMTs)) ^ 2
        If dDayFactor < 0 Then
            dDayFactor = 0
        End If
        If iBMTs = 0 Then dDayFactor = 1.0#

        dTmaxFactor = tmaxLinear(iBMTs) * (TempX - tempBase(iBMTs)) + _
                      tmaxQuadratic(iBMTs) * (TempX - tempBase(iBMTs)) ^ 2

        If dTmaxFactor < 0 Then
            dTmaxFactor = 0
        End If

        dTminFactor = tminLinear(iBMTs) * (TempN - tempBase(iBMTs)) + _
                      tminQuadratic(iBMTs) * (TempN - tempBase(iBMTs)) ^ 2

        If dTminFactor < 0 Then
            dTminFactor = 0
        End If

        Return CSng(sBMT + dDayFactor * (dTmaxFactor + dTminFactor))
    End Function

    Private Function GetDayLength(ByVal dDay As Date) As Double
        Dim dDeclination As Double
        Dim dDayAngle As Double

        ' latitude
        Dim dLatRadians As Double = dLat * Math.PI / 180

        ' Unlike GetSolRad, this method does not reduce the day of year by one.
        dDayAngle = 2.0# * Math.PI * dDay.DayOfYear
        If Date.IsLeapYear(dDay.Year) Then
            dDayAngle = dDayAngle / 366
        Else
            dDayAngle = dDayAngle / 365
        End If

        ' the sun declination
        dDeclination = 0.39637 - 22.91326 * Math.Cos(dDayAngle) + 4.02543 * Math.Sin(dDayAngle) - 0.3872 * Math.Cos(2 * dDayAngle) + 0.05197 * Math.Sin(2 * dDayAngle) - 0.15453 * Math.Cos(3 * dDayAngle) + 0.08479 * Math.Sin(3 * dDayAngle)

        ' convert from degree to radians
        dDeclination = dDeclination * (Math.PI / 180)

        ' 7.6394 is 24/π, turning the sunrise hour angle in radians into hours of daylight. Near
        ' the poles around the solstices the argument leaves [-1, 1]; it is held there, so the
        ' day lasts 24 hours under the midnight sun and 0 in the polar night.
        Return 7.6394 * Math.Acos(Math.Max(-1.0, Math.Min(1.0, -1 * Math.Tan(dLatRadians) * Math.Tan(dDeclination))))
    End Function

End Class
