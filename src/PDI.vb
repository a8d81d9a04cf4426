''' <summary>
''' Runs a daily layered soil water balance for one station and turns its period totals into two
''' recursive drought indexes. Init must run first, because it creates the McKay object that
''' FINGRDNEW draws daily snowmelt from. FINGRDNEW resets the class-level period and monthly arrays,
''' then steps day by day from the first day of period 0 through dEnd. It writes one CSV row per day
''' from START_YEAR on and fills one array slot per completed period. After the loop it reads twelve
''' monthly coefficient rows from the station's calibration file, derives the expected moisture
''' input and its departure per period, and writes one row per period to the index file and, when
''' asked, to a P minus PET file. On missing weather data, AbortStation closes the streams and
''' deletes the partial outputs.
''' </summary>
Public Class PDI

    ''' <summary>
    ''' Arrays declared with this bound have indices 0 to 2048 and are indexed by the period
    ''' counter, so one run can hold at most that many completed periods.
    ''' </summary>
    Const MAX_ARRAY = 2048
    ''' <summary>
    ''' Starting value of the previous-period index; it never equals a period index such as a month
    ''' 0 to 11, so the first simulated day always opens a new period.
    ''' </summary>
    Private Const BeginningPeriod As Double = -100
    Const MONTHS = 12
    ''' <summary>
    ''' Size of the rolling soil temperature window used to smooth the daily soil temperature.
    ''' </summary>
    Const SOIL_TEMP_DAYS = 3
    Const FORMAT As String = "0.0000"
    ''' <summary>
    ''' Each daily Tmax, Tmin and precipitation value is compared with this exactly; any match
    ''' aborts the station.
    ''' </summary>
    Const MISSING = -99.9

    ''' <summary>
    ''' Assigned only in Init; FINGRDNEW calls it every day for snowmelt, so Init has to run before
    ''' FINGRDNEW.
    ''' </summary>
    Private objMcKay As McKay

    ''' <summary>
    ''' Supplies the stage counts, snow coefficient, root coefficients, Z tables, curve number and
    ''' layer thresholds read during the daily loop.
    ''' </summary>
    Dim vwbObject As New VWBMOD

    Dim sStn As Station
    ''' <summary>
    ''' These twelve-element arrays are indexed by month 0 to 11 and, with the ones below, are
    ''' refilled from the calibration file after each daily loop.
    ''' </summary>
    Dim dAlpha(MONTHS - 1) As Double
    Dim dBeta(MONTHS - 1) As Double
    Dim dRho(MONTHS - 1) As Double
    Dim dGam(MONTHS - 1) As Double
    Dim dSumCMAI As Double
    Dim dCCFactor(MONTHS - 1) As Double
    Dim dKprime(MONTHS - 1) As Double
    Dim dCafecMoistAnomInd(MONTHS - 1) As Double

    Dim dCalSumSqMoistInput(MONTHS - 1) As Double

    Dim dCalSumAET(MONTHS - 1) As Double
    Dim dCalSumPET(MONTHS - 1) As Double
    Dim dCalSumRecharge(MONTHS - 1) As Double
    Dim dCalSumPotRecharge(MONTHS - 1) As Double
    Dim dCalSumRunoff(MONTHS - 1) As Double
    Dim dCalSumPotRunoff(MONTHS - 1) As Double
    Dim dCalSumLoss(MONTHS - 1) As Double
    Dim dCalSumPotLoss(MONTHS - 1) As Double
    Dim dCalSumMoistInput(MONTHS - 1) As Double
    Dim dCalSumSM(MONTHS - 1) As Double
    Dim dCalAveSM(MONTHS - 1) As Double

    Dim dCalAveMoistDepart(MONTHS - 1) As Double
    Dim dCalAveAbsMoistDepart(MONTHS - 1) As Double
    Dim dCalAveMoistInput(MONTHS - 1) As Double

    Dim dSMVarSum(MONTHS - 1) As Double
    Dim dSMstd(MONTHS - 1) As Double
    ''' <summary>
    ''' Monthly standard deviation of moisture input; it divides each period's departure to give the
    ''' normalised departure.
    ''' </summary>
    Dim dMoistInputStd(MONTHS - 1) As Double

    ''' <summary>
    ''' Per-period arrays indexed by the period counter; a slot is filled when its period's last day
    ''' has been simulated.
    ''' </summary>
    Dim dMonthPt(MAX_ARRAY) As Double

    Dim dMonthMoistInput(MAX_ARRAY) As Double
    Dim dMonthPotRecharge(MAX_ARRAY) As Double
    Dim dMonthPET(MAX_ARRAY) As Double
    Dim dMonthPotLoss(MAX_ARRAY) As Double
    Dim dMonthPotRunoff(MAX_ARRAY) As Double
    Dim dMonthRunoff(MAX_ARRAY) As Double
    Dim dMonthDryAET(MAX_ARRAY) As Double
    Dim dMonthAET(MAX_ARRAY) As Double

    ''' <summary>
    ''' Derived after the daily loop from the per-period totals and the monthly coefficients.
    ''' </summary>
    Dim dDepartNormMoistInput(MAX_ARRAY) As Double
    Dim dCafecMoistInput(MAX_ARRAY) As Double
    Dim dMonthMoistureDeparture(MAX_ARRAY) As Double
    Dim dPDI(MAX_ARRAY) As Double
    Dim dPDIBM(MAX_ARRAY) As Double

    ''' <summary>
    ''' Mean daily total soil water over the period's days.
    ''' </summary>
    Dim dMonthAveAW(MAX_ARRAY) As Double

    ''' <summary>
    ''' The daily loop records the period index and year here, but both are rewritten after the loop
    ''' as consecutive month and year values.
    ''' </summary>
    Dim iObsYear(MAX_ARRAY) As Int32
    Dim iObsMonth(MAX_ARRAY) As Int32
    ''' <summary>
    ''' Class field, so if no period with index 0 is found it keeps the value from an earlier call.
    ''' </summary>
    Dim iIndexOfbeginMonth As Int32

    Dim sAccmPt() As Single

    ''' <summary>
    ''' Output paths are kept in fields so AbortStation can delete exactly the files opened for the
    ''' current station.
    ''' </summary>
    Dim strPDI As String
    Dim strVSMB As String
    Dim strSPEI As String
    Dim swPDI, swVSMB, swSPEI As System.IO.StreamWriter
    Dim srDbase As System.IO.StreamReader

    Dim swDebug As System.IO.StreamWriter

    Public Sub PrepOutput(ByVal Member As Integer)

    End Sub

    ''' <summary>
    ''' Creates the snowmelt helper and passes back its own Init result unchanged.
    ''' </summary>
    Public Function Init() As Integer
        objMcKay = New McKay

        Return objMcKay.Init()
    End Function

    ''' <summary>
    ''' Writers are closed before their files are deleted, because an open FileStream holds the file
    ''' and Delete would fail. The P minus PET file is touched only when bSPEI is set, matching how
    ''' it was opened.
    ''' </summary>
    Private Sub AbortStation(ByVal bSPEI As Boolean)

        If Not IsNothing(swVSMB) Then
            swVSMB.Close()
        End If
        If Not IsNothing(swPDI) Then
            swPDI.Close()
        End If
        If System.IO.File.Exists(strPDI) Then
            System.IO.File.Delete(strPDI)
        End If
        If System.IO.File.Exists(strVSMB) Then
            System.IO.File.Delete(strVSMB)
        End If

        If bSPEI Then
            If Not IsNothing(swSPEI) Then
                swSPEI.Close()
            End If
            If System.IO.File.Exists(strSPEI) Then
                System.IO.File.Delete(strSPEI)
            End If
        End If
        If Not IsNothing(swDebug) Then
            swDebug.Close()
        End If
        If Not IsNothing(srDbase) Then
            srDbase.Close()
        End If

    End Sub
    Private Sub WriteDebug()

    End Sub
    ''' <summary>
    ''' With no period table, returns the calendar month as 0 to 11 (15 March gives 2). Otherwise
    ''' returns iPeriods(DayOfYear - 1), so the table needs an entry for every day of the year,
    ''' including day 366 in leap years.
    ''' </summary>
    Private Function GetPeriods(ByVal dDate As Date, ByVal iPeriods() As Integer) As Integer
        If iPeriods.Length = 0 Then
            Return dDate.Month - 1
        Else
            Return iPeriods(dDate.DayOfYear - 1)
        End If
    End Function
    ''' <summary>
    ''' Simulates one station from the first day of period 0 to dEnd, then computes and writes the
    ''' per-period indexes. The run returns without writing anything if the station's calibration
    ''' file does not exist.
    ''' </summary>
    Public Sub FINGRDNEW(ByVal Member As Integer, ByVal sStation As Station, ByVal dEnd As Date, ByVal bWriteSPEI As Boolean, ByVal ParamArray iPeriods() As Integer)


        sStn = sStation

        ' Per-layer working arrays. Later lines index layers 0 to 3 directly, so the station needs
        ' at least four layers.
        Dim dSMW(sStn.GetLayers() - 1) As Double
        Dim dRootCoef(sStn.GetLayers() - 1) As Double
        Dim dMC(sStn.GetLayers() - 1) As Double
        Dim dSMC(sStn.GetLayers() - 1) As Double
        Dim dFNSM(sStn.GetLayers() - 1) As Double
        Dim dDepth(sStn.GetLayers() - 1) As Double
        Dim dMoist(sStn.GetLayers() - 1) As Double
        Dim dMW(sStn.GetLayers() - 1) As Double
        Dim dST(sStn.GetLayers() - 1) As Double
        Dim dSMD(sStn.GetLayers() - 1) As Double
        Dim dSat(sStn.GetLayers() - 1) As Double
        Dim dTL(sStn.GetLayers() - 1) As Double
        ' Day of year on which each crop stage was reached; 0 means not yet, which never matches a
        ' day of year.
        Dim iKCounter(vwbObject.iTotalStages - 1) As Int32

        ' Slots holding 999.9 are treated as empty and skipped when the window is averaged.
        Dim dSoilTemps(SOIL_TEMP_DAYS - 1) As Double

        Dim dZValue As Double, dPET As Double, dRemPET As Double, dSnowWeight As Double, dSumTemp As Double, dSoilTemp As Double, dPriorSoilTemp As Double, dAveThreeDaysTemp As Double, dTotalBMT As Double
        Dim dDeltaRecharge As Double, dMeltOut As Double, dSoilRoom As Double, dMelt As Double, dSnowPack As Double, dSnowLiquid As Double, dTotalSoilWater As Double, dLayerFract As Double, dETLayer As Double
        Dim dRunoff As Double, dFrozenRunoff As Double, dSnowEvap As Double, dAvgTemp As Double, dTMAXM As Double, dTMINM As Double, dPtday As Double, dRain As Double, dSnow As Double
        Dim dMoistureInput As Double, dInflow As Double, dSS As Double, dSGH As Double, dCumDepth As Double, dAET As Double, dCurrentDayDepartIndex As Double, dCurrentDayDepartBMIndex As Double
        Dim dNewTemp As Double, dCumSoilTemp As Double, dTopLayerDeltaMoistDepth As Double, dSumMoistInput As Double, dSumPt As Double, dSumPET As Double, dSumAW As Double, dSnowHold As Double
        Dim dDryLayerFract As Double, dDryETLayer As Double, dDryAET As Double, dStress As Double
        Dim iV As Int32, iL1 As Int32
        Dim iLayer As Int32  ' Counter for layer
        Dim iSoilLayer As Int32
        Dim iPass As Int32
        Dim iBeginCheckStage As Int32, iPlantDay As Int32, iEndStage As Int32, iEndCheck As Int32, iBeginCheck As Int32
        Dim iSeasonEnd As Int32, iFrostCheck As Int32, iStageIndex As Int32, iDayCount As Int32
        Dim iStartLayer As Int32
        Dim iMonCount As Int32
        Dim strHeader As String
        Dim strLine As String

        Dim dDrainage As Double
        Dim dDepthWeight(sStn.GetLayers() - 1) As Double
        Dim dKC(sStn.GetLayers() - 1) As Double
        Dim dVolWet(sStn.GetLayers() - 1) As Double
        Dim dVolWilt(sStn.GetLayers() - 1) As Double

        ' The calibration file is per member and station, and its presence decides whether the
        ' station is run at all.
        Dim strParamFileName As String = Common.MODEL_PATH & "/Misc/PDICal/" & Member & "/" & sStn.GetID() & ".csv"
        strPDI = Common.MODEL_OUTPUT & "/" & Member & "/" & sStn.GetID() & "_PDI.csv"
        strVSMB = Common.MODEL_OUTPUT & "/" & Member & "/" & sStn.GetID() & "_VSMB.csv"
        If bWriteSPEI Then
            strSPEI = Common.SPEI_INPUT_PATH & Member & "/" & sStn.GetID() & ".csv"
        End If


        If System.IO.File.Exists(strParamFileName) Then
            If Not System.IO.Directory.Exists(Common.MODEL_OUTPUT & "/" & Member) Then
                System.IO.Directory.CreateDirectory(Common.MODEL_OUTPUT & "/" & Member)
            End If
            If Not System.IO.Directory.Exists(Common.SPEI_INPUT_PATH & "/" & Member) Then
                System.IO.Directory.CreateDirectory(Common.SPEI_INPUT_PATH & Member)
            End If

            ' FileMode.Create replaces any file left by an earlier run.
            swPDI = New System.IO.StreamWriter(New System.IO.FileStream(strPDI, System.IO.FileMode.Create))
            swVSMB = New System.IO.StreamWriter(New System.IO.FileStream(strVSMB, System.IO.FileMode.Create))

            If bWriteSPEI Then
                swSPEI = New System.IO.StreamWriter(New System.IO.FileStream(strSPEI, System.IO.FileMode.Create))
            End If
            ' Opened now but read only after the daily loop, so it stays open throughout the
            ' simulation.
            srDbase = New System.IO.StreamReader(New System.IO.FileStream(strParamFileName, System.IO.FileMode.Open))
        Else
            Exit Sub
        End If

        strHeader = "Year,Mon,Day"
        For iLayer = 0 To Common.clbVSMBTitles.Length - 1
            strHeader = strHeader & "," & Common.clbVSMBHeaders(iLayer)
        Next
        swVSMB.WriteLine(strHeader)

        ' Fixed per-layer values; the first layer loop turns them into dSat before the second loop
        ' reuses dFNSM.
        dFNSM(0) = 165
        dFNSM(1) = 153
        dFNSM(2) = 135
        dFNSM(3) = 135

        ' Depth is scaled by 10, and the unavailable water dSMC is 30% of capacity. For a layer
        ' with capacity 50 and depth 10: dSMC 15, dDepth 100, dKC 0.65, dVolWilt 0.15, and dSat
        ' 165/100 = 1.65 for the first layer.
        For iLayer = 0 To sStn.GetLayers() - 1
            dSMC(iLayer) = sStn.GetLayerCap(iLayer) * 0.3
            dMC(iLayer) = sStn.GetLayerCap(iLayer)
            dDepth(iLayer) = sStn.GetLayerDepth(iLayer) * 10
            dKC(iLayer) = (dMC(iLayer) + dSMC(iLayer)) / dDepth(iLayer)
            dSat(iLayer) = dFNSM(iLayer) / dDepth(iLayer)
            dVolWilt(iLayer) = dSMC(iLayer) / dDepth(iLayer)
        Next iLayer
        dTotalSoilWater = 0
        ' Each layer starts at half its capacity less the unavailable part; with capacity 50 and
        ' dSMC 15 that is 25 - 15 = 10. The dry-pass store dSMD starts equal to it, and their sum
        ' seeds the total soil water used for the first potential recharge.
        For iLayer = 0 To sStn.GetLayers() - 1
            dSMW(iLayer) = sStn.GetLayerCap(iLayer) * 0.5
            If dSMC(iLayer) > (dKC(iLayer) * dDepth(iLayer)) * 0.95 Then
                dSMC(iLayer) = 0.95 * dKC(iLayer) * dDepth(iLayer)
            End If
            If dFNSM(iLayer) < dSMW(iLayer) Then
                dFNSM(iLayer) = dSMW(iLayer)
            End If
            dSMW(iLayer) = dSMW(iLayer) - dSMC(iLayer)
            dSMD(iLayer) = dSMW(iLayer)
            dTotalSoilWater = dTotalSoilWater + dSMW(iLayer)
            dFNSM(iLayer) = dFNSM(iLayer) - (dMC(iLayer) + dSMC(iLayer))
            If dFNSM(iLayer) < 0.0 Then
                dFNSM(iLayer) = 0.0
            End If
        Next iLayer

        Dim dSumWater As Double
        dSumWater = dFNSM(0)
        For iLayer = 1 To sStn.GetLayers() - 1
            dSumWater = dSumWater + dFNSM(iLayer)
        Next iLayer

        'start to set the intial soil moisture.
        If dSumWater <= 0.0 Then
            For iLayer = 0 To sStn.GetLayers() - 1
                dFNSM(iLayer) = dMC(iLayer) * 2
            Next iLayer
        End If

        For iLayer = 0 To sStn.GetLayers() - 1
            dRootCoef(iLayer) = 0.0
        Next iLayer

        ' dSGH scales how much of the day's snow is added to the pack.
        dSGH = vwbObject.dSnowCoef(0)
        For iV = 0 To 2
            dSoilTemps(iV) = 999.9
        Next iV
        ' These are class fields shared across calls, so every run clears them before simulating a
        ' new station.
        For iV = 0 To 2047 'version 2
            iObsYear(iV) = 0
            iObsMonth(iV) = 0
            dMonthMoistInput(iV) = 0
            dMonthPt(iV) = 0

            dMonthPotRecharge(iV) = 0
            dMonthPET(iV) = 0
            dMonthPotLoss(iV) = 0
            dMonthPotRunoff(iV) = 0
            dCafecMoistInput(iV) = 0
            dMonthMoistureDeparture(iV) = 0
            dPDI(iV) = 0
            dPDIBM(iV) = 0
            dDepartNormMoistInput(iV) = 0
            dMonthAveAW(iV) = 0
        Next iV
        For iV = 0 To MONTHS - 1 'version 2
            dCalSumAET(iV) = 0
            dCalSumPET(iV) = 0

            dCalSumRecharge(iV) = 0
            dCalSumPotRecharge(iV) = 0
            dCalSumRunoff(iV) = 0
            dCalSumPotRunoff(iV) = 0
            dCalSumLoss(iV) = 0
            dCalSumPotLoss(iV) = 0
            dCalSumMoistInput(iV) = 0
            dCalSumSM(iV) = 0
            dAlpha(iV) = 0
            dBeta(iV) = 0
            dRho(iV) = 0
            dGam(iV) = 0

            dCalAveMoistDepart(iV) = 0
            dCalAveAbsMoistDepart(iV) = 0
            dKprime(iV) = 0
            dCCFactor(iV) = 0
            dMoistInputStd(iV) = 0
            dCalSumSqMoistInput(iV) = 0
            dCalAveSM(iV) = 0
            dSMVarSum(iV) = 0
            dSMstd(iV) = 0
            dCalAveMoistInput(iV) = 0
        Next iV

        Dim iStageCounter As Int32 ' current crop stage
        Dim iCurrentPeriod As Integer ' current period
        Dim iPrevPeriod As Integer ' previous period
        Dim CurrentDate As Date
        Dim dSnowWater As Double
        Dim dCN As Double, dRetention As Double, dCN1 As Double, dCN3 As Double, dWetFactor As Double, dDryFactor As Double, dRTI As Double, dPrevWeight As Double, dExcess As Double
        Dim dWeight As Double
        Dim iZIndex As Int32
        Dim dExcessWater As Double, dRoom As Double
        Dim iLayerS As Int32
        Dim dTopLayerRelWet As Double, dNextLayerRelWet As Double, dConductivity As Double, dTopLayerDeltaMoist As Double

        iStageCounter = 0
        iCurrentPeriod = 0
        ' Combined with GetPeriods never returning -100, this forces the period-start block to run
        ' on the first day.
        iPrevPeriod = BeginningPeriod
        dSnowLiquid = 0.0
        dSnowPack = 0.0
        dSumTemp = 0.0
        dSoilTemp = 0.0
        dPriorSoilTemp = 0.0
        iMonCount = 0
        CurrentDate = New Date(Common.START_YEAR, 1, 1)

        'go back to the first day of the first period
        Do While iCurrentPeriod = 0
            ' Walks back until the day before period 0 begins, then steps forward one day. With
            ' calendar months this lands on 1 January of START_YEAR; if period 0 began on 20
            ' December, the run would start there and those December days would be simulated but
            ' not written.
            CurrentDate = CurrentDate.AddDays(-1)
            iCurrentPeriod = GetPeriods(CurrentDate, iPeriods)
        Loop
        CurrentDate = CurrentDate.AddDays(1)

        ' Runs at least once, and keeps running while the date is on or before dEnd.
        Do

            iCurrentPeriod = GetPeriods(CurrentDate, iPeriods)
            ' Potential recharge and potential runoff are fixed once per period from the soil
            ' water left at the end of the previous day.
            If iCurrentPeriod <> iPrevPeriod Then ' if the period changes
                dSumMoistInput = 0
                dSumPt = 0
                dSumPET = 0
                dMonthAET(iMonCount) = 0
                dMonthRunoff(iMonCount) = 0
                dMonthDryAET(iMonCount) = 0
                dSumAW = 0
                dMonthPotRecharge(iMonCount) = sStn.GetTotalAWC() - dTotalSoilWater 'potential recharge
                ' Three times the monthly normal precipitation, minus potential recharge, floored
                ' at zero. With AWC 200 and soil water 150, recharge is 50; with a normal of 40,
                ' runoff is 120 - 50 = 70.
                dMonthPotRunoff(iMonCount) = Math.Max(0, (3 * sStn.GetMonthNormPt(CurrentDate.Month)) - dMonthPotRecharge(iMonCount))
                iPrevPeriod = iCurrentPeriod
            End If

            If CurrentDate.Day = 1 Then 'if new month

                ' Crop state is reset each January, while the check dates are rebuilt every month
                ' from the current year so leap years shift their day numbers.
                If CurrentDate.Month = 1 Then ' if January
                    iPlantDay = 0
                    iBeginCheckStage = 0
                    dCumSoilTemp = 0.0
                    iStageIndex = 0
                    dTotalBMT = 0.0
                    For iV = 0 To vwbObject.iTotalStages - 1
                        iKCounter(iV) = 0
                    Next iV
                    ' 366 marks a season end that is not yet fixed; the end checks below only act
                    ' while it still holds.
                    iEndStage = 366
                End If

                iBeginCheck = New Date(CurrentDate.Year, 4, 15).DayOfYear
                iEndCheck = New Date(CurrentDate.Year, 6, 15).DayOfYear
                iFrostCheck = New Date(CurrentDate.Year, 8, 15).DayOfYear
                iSeasonEnd = New Date(CurrentDate.Year, 9, 30).DayOfYear

            End If

            dTMAXM = sStn.GetTmax(CurrentDate) 'get daily maximum temperature in Celcius
            dTMINM = sStn.GetTmin(CurrentDate) 'get daily minimum temperature in Celcius
            dPtday = sStn.GetPt(CurrentDate) ' get daily precip

            'If any form of data is missing, exit out
            If dTMAXM.Equals(MISSING) Or dTMINM.Equals(MISSING) Or dPtday.Equals(MISSING) Then
                MsgBox("Missing value found for " & CurrentDate.ToShortDateString & vbCr & "Exitting")
                ' Any missing input ends the whole station, and AbortStation removes the partial
                ' output files so no incomplete file is left behind.
                AbortStation(bWriteSPEI)
                Exit Sub
            End If

            dSumPt = dSumPt + dPtday

            ' All of the day's precipitation is snow when Tmax is at or below 0, and all of it is
            ' rain otherwise.
            If dTMAXM <= 0.0 Then
                dRain = 0.0
                dSnow = dPtday
            Else
                dRain = dPtday
                dSnow = 0.0
            End If

            ' (dPtday - dRain) equals the day's snow, scaled by dSGH and kept non-negative.
            dSS = (dPtday - dRain) * dSGH     'snow added to the pack
            If dSS < 0.0 Then
                dSS = 0.0
            End If

            dAvgTemp = (dTMAXM + dTMINM) / 2.0

            ' Planting is searched only when more than one yearly stage exists. Qualifying days
            ' between 15 April and 15 June are counted without resetting on unsuitable days, so
            ' the tenth qualifying day, consecutive or not, sets the planting day.
            If iPlantDay = 0 And vwbObject.iYearlyStages > 1 Then 'figure out when to start planting
                If CurrentDate.DayOfYear >= iBeginCheck And CurrentDate.DayOfYear < iEndCheck Then
                    If (dAvgTemp >= 10 And dPtday <= 2 And dSnowPack < 10 And dSMW(0) < 0.9 * dMC(0)) Then
                        iBeginCheckStage = iBeginCheckStage + 1
                        If iBeginCheckStage = 10 Then 'after 10 suitable days, it's planting time
                            iPlantDay = CurrentDate.DayOfYear
                        End If
                    End If
                End If
                ' If ten qualifying days never occur, planting is forced on 15 June.
                If CurrentDate.DayOfYear = iEndCheck And iPlantDay = 0 Then
                    iPlantDay = CurrentDate.DayOfYear
                End If
            End If

            ' After planting, GetBMT accumulates toward the current stage; reaching 1 records
            ' today as that stage's day and starts the next stage from zero. The index guard stops
            ' once the last stage is recorded.
            If iPlantDay > 0 And CurrentDate.DayOfYear > iPlantDay AndAlso iStageIndex <= vwbObject.iTotalStages - 1 Then
                dTotalBMT = sStn.GetBMT(iStageIndex, CurrentDate, dTotalBMT)
                If dTotalBMT >= 1 Then
                    iKCounter(iStageIndex) = CurrentDate.DayOfYear
                    iStageIndex = iStageIndex + 1
                    dTotalBMT = 0
                End If
            End If

            dSnowPack = dSnowPack + dSS
            ' PET is computed after today's snow is added, so it sees the current pack.
            dPET = sStn.GetPE(CurrentDate, dSnowPack) 'potential evapotranspiration

            ' Reaching the recorded day of the final stage fixes the season end seven days later,
            ' unless frost or the date limit fixed it first.
            If CurrentDate.DayOfYear = iKCounter(vwbObject.iTotalStages - 1) And iEndStage = 366 Then
                iEndStage = CurrentDate.DayOfYear + 7
            End If
            ' The counter that selects root coefficients advances only on the exact day recorded
            ' for the next stage, and is clamped to the last stage.
            If CurrentDate.DayOfYear = iKCounter(iStageCounter) Then
                iStageCounter = iStageCounter + 1
            End If
            If iStageCounter > vwbObject.iTotalStages - 1 Then
                iStageCounter = vwbObject.iTotalStages - 1
            End If
            If iStageCounter > vwbObject.iYearlyStages - 1 Then
                dSGH = vwbObject.dSnowCoef(0)
            End If
            ' After 15 August, a minimum of -2 or lower ends the season that day if no end is set
            ' yet; after 30 September the season ends regardless.
            If dTMINM <= -2 And CurrentDate.DayOfYear > iFrostCheck Then
                If iEndStage = 366 Then
                    iEndStage = CurrentDate.DayOfYear
                End If
            End If
            If iEndStage = 366 And CurrentDate.DayOfYear > iSeasonEnd Then
                iEndStage = CurrentDate.DayOfYear
            End If
            ' On the end day, the stage counter returns to 0, so later days use stage-0 root
            ' coefficients and Z-table choice.
            If CurrentDate.DayOfYear = iEndStage Then
                iStageCounter = 0
            End If
            If CurrentDate.DayOfYear = vwbObject.KSNO Then
                dSGH = vwbObject.dSnowCoef(0)
            End If

            ' Today's estimate is the mean air temperature plus a quarter of the daily range.
            dSoilTemps(2) = dAvgTemp + 0.25 * (dTMAXM - dTMINM)

            ' The sum is always divided by 3 below, even while some slots still hold 999.9; on the
            ' first day only this slot counts, so the average is a third of it.
            For iV = 0 To 2 'version 2
                If dSoilTemps(iV) <> 999.9 Then
                    dSumTemp = dSumTemp + dSoilTemps(iV)
                End If
            Next iV

            dSnowWeight = 0.0
            dAveThreeDaysTemp = dSumTemp / 3.0
            dSumTemp = 0.0
            If dSnowPack > 0.0 Then
                ' The weight grows with pack depth: a pack of 10 gives exp(2.303 - 2.197) ≈ 1.11
                ' and a weight ≈ 10 / 11.11 ≈ 0.90, so a deep pack keeps soil temperature close to
                ' yesterday's.
                dSnowWeight = dSnowPack / (dSnowPack + Math.Exp(2.303 - (0.2197 * dSnowPack)))
            Else
                dSnowWeight = 0.0
            End If
            dPriorSoilTemp = dSoilTemp
            ' Slot 2 is overwritten with the smoothed value, then shifted down, so tomorrow
            ' averages the last two smoothed values with tomorrow's raw estimate.
            dSoilTemp = dSnowWeight * dPriorSoilTemp + (1.0 - dSnowWeight) * dAveThreeDaysTemp
            dSoilTemps(2) = dSoilTemp

            For iV = 0 To 1 'version 2
                dSoilTemps(iV) = dSoilTemps(iV + 1)
            Next iV

            dSoilRoom = sStn.GetTotalAWC() 'get total awc

            For iV = 0 To sStn.GetLayers() - 1
                dSoilRoom = dSoilRoom - dSMW(iV)
            Next iV
            ' The pack can hold liquid water up to 15% of its depth, measured before today's melt.
            dSnowHold = dSnowPack * 0.15
            dMeltOut = 0.0
            ' No melt and no held water when Tmax is below 0, and a melt at least as large as the
            ' pack empties the pack and its holding room.
            dMelt = objMcKay.GetMcKayValue(CurrentDate.DayOfYear, dAvgTemp) 'McKay snow melt

            If dTMAXM < 0.0 Then
                dMelt = 0.0
                dSnowHold = 0.0
            End If

            If dMelt >= dSnowPack Then
                dMelt = dSnowPack
                dSnowHold = 0.0
                dSnowPack = 0.0
            Else
                dSnowPack = dSnowPack - dMelt
            End If
            ' Example: pack 20 gives a hold of 3; melt 5 leaves a pack of 15. With no liquid
            ' carried over, 5 - 3 = 2 leaves the pack and 3 stays as liquid for tomorrow.
            dSnowWater = dSnowLiquid + dMelt
            If dSnowWater < dSnowHold Then
                dSnowHold = dSnowWater
                dMeltOut = 0.0
            Else
                dMeltOut = dSnowWater - dSnowHold
            End If

            dSnowLiquid = dSnowHold
            If dMeltOut <= 0.0 Then
                dMeltOut = 0.0
            End If

            dDeltaRecharge = dMeltOut
            dSoilRoom = dSoilRoom - dDeltaRecharge
            If dSnowPack <= 0.0 Then
                dSnowPack = 0.0
            End If
            dRunoff = 0.0
            dFrozenRunoff = 0.0
            ' Inflow is rain plus water released from the pack; runoff is computed only when it is
            ' non-zero.
            dInflow = dRain + dMeltOut
            If dInflow <> 0.0 Then
                'frozen soil with melt water: runoff in proportion to the top layer wetness
                If dSoilTemp < 0.0 And dMeltOut > 0 Then
                    ' Example: an inflow of 10 with the top layer at 20 of 40 gives a runoff of 5.
                    dFrozenRunoff = dInflow * (dSMW(0) / dMC(0))
                Else
                    'curve number runoff
                    dWetFactor = 0.0
                    dDryFactor = 0.0
                    dRTI = 100 - vwbObject.dCurve2
                    dPrevWeight = 0.0
                    dCumDepth = 0.0
                    For iSoilLayer = 0 To sStn.GetLayers - 1
                        'depth weight of each layer
                        dCumDepth = dCumDepth + (dDepth(iSoilLayer) / 10.0)
                        ' Cumulative depth is divided back by 10 before weighting. A first layer
                        ' with dDepth 100 gives 1.016 × (1 - exp(-0.924)) ≈ 0.61, and each layer's
                        ' weight is the increase over the layers above.
                        dWeight = (1.016 * (1.0 - Math.Exp(-4.16 * dCumDepth / 45.0)))
                        dDepthWeight(iSoilLayer) = dWeight - dPrevWeight
                        dPrevWeight = dWeight
                    Next iSoilLayer
                    ' For a curve number of 75, RTI is 25, so dCN3 = 75 × exp(0.168) ≈ 88.7. dCN1
                    ' = max(30, 75 - 500 / (25 + exp(0.943))) ≈ 75 - 18.1 ≈ 56.9.
                    dCN3 = vwbObject.dCurve2 * Math.Exp(0.006729 * dRTI)
                    dCN1 = Math.Max(0.4 * vwbObject.dCurve2, vwbObject.dCurve2 - (20.0 * dRTI / (dRTI + Math.Exp(2.533 - (0.0636 * dRTI)))))
                    If vwbObject.dCurve2 > 96.0 Then
                        dCN1 = vwbObject.dCurve2 * (0.02 * vwbObject.dCurve2 - 1.0)
                    End If
                    'make sure Curve numbers aren't out of physical bounds
                    If dCN1 >= 100.0 Then
                        dCN1 = 100.0
                    End If
                    If dCN3 >= 100.0 Then
                        dCN3 = 100.0
                    End If
                    'Measure how wet the soil is by looping through each soil layer
                    For iSoilLayer = 0 To sStn.GetLayers - 1
                        dVolWet(iSoilLayer) = (dSMW(iSoilLayer) + dSMC(iSoilLayer)) / dDepth(iSoilLayer)

                        dWetFactor = dWetFactor + (dVolWet(iSoilLayer) / dKC(iSoilLayer)) * dDepthWeight(iSoilLayer)

                        dDryFactor = dDryFactor + ((dVolWet(iSoilLayer) - dVolWilt(iSoilLayer)) / (dKC(iSoilLayer) - dVolWilt(iSoilLayer))) * dDepthWeight(iSoilLayer)
                    Next iSoilLayer
                    ' A weighted dry factor of 1 or more means the soil is at or above capacity on
                    ' average, so the number moves from the base value toward dCN3 by the wet
                    ' factor; otherwise it moves from dCN1 toward the base value by the dry
                    ' factor.
                    If dDryFactor >= 1.0 Then
                        dCN = vwbObject.dCurve2 + ((dCN3 - vwbObject.dCurve2) * dWetFactor)
                    Else
                        dCN = dCN1 + ((vwbObject.dCurve2 - dCN1) * dDryFactor)
                    End If
                    'A curve number of 0 is nonphysical
                    If dCN = 0.0 Then
                        dCN = 0.99
                    End If
                    ' Example with CN 75: retention 254 × (100/75 - 1) ≈ 84.7 and an initial
                    ' abstraction of 16.9. An inflow of 30 gives an excess of 13.1 and a runoff of
                    ' 13.1² / (30 + 67.7) ≈ 1.75.
                    dRetention = 254.0 * ((100.0 / dCN) - 1.0)
                    dExcess = dInflow - (0.2 * dRetention)
                    If dExcess > 0.0 Then
                        dRunoff = (dExcess ^ 2.0) / (dInflow + (0.8 * dRetention))
                        If dRunoff < 0.0 Then
                            dRunoff = 0.0
                        End If
                    End If
                End If
            End If

            dAET = 0.0
            dDryAET = 0.0
            dSnowEvap = 0.0
            dDrainage = 0.0
            dRemPET = dPET
            ' Only a pack deeper than 10 evaporates, and it takes PET before the soil layers do. A
            ' shallower pack leaves all of PET for the soil.
            If dSnowPack > 10.0 Then
                If dSnowPack > dPET Then
                    dSnowPack = dSnowPack - dPET
                    dSnowEvap = dPET
                    dRemPET = 0.0
                Else
                    dRemPET = dRemPET - dSnowPack
                    dSnowEvap = dSnowPack
                    dSnowPack = 0.0
                End If
            End If

            dETLayer = 0.0
            dDryETLayer = 0.0
            dLayerFract = 0.0
            dDryLayerFract = 0.0

            ' Pass 0 draws today's actual ET from dSMW against the PET left after snow. Pass 1
            ' draws from the shadow store dSMD against full PET; its total dDryAET feeds
            ' dMonthDryAET and so the month's potential loss.
            For iPass = 0 To 1 'two passes over the layers
                ' Layers are visited top down, so an upper layer's root coefficient is already set
                ' when a deeper layer is adjusted in the same pass.
                For iLayer = 0 To sStn.GetLayers() - 1
                    'First calculate the wetness of the soil (% full capacity)
                    dLayerFract = dSMW(iLayer) / dMC(iLayer)

                    If iPass = 1 Then
                        dDryLayerFract = dSMD(iLayer) / dMC(iLayer)
                    End If

                    If dLayerFract > 1.0 Then
                        dLayerFract = 1.0
                    End If

                    If dDryLayerFract > 1.0 Then
                        dDryLayerFract = 1.0
                    End If

                    dRootCoef(iLayer) = vwbObject.dKCoefRoot(iStageCounter, iLayer) 'root coefficient
                    'adjust the coefficient of the deeper layers when the layers above dry out
                    If iStageCounter >= vwbObject.iKAdjustStage - 1 And iLayer <> 0 Then
                        ' Each drier layer above raises this coefficient by its own share. For
                        ' example, 0.3 under a layer with coefficient 0.5 that is half full
                        ' becomes 0.3 + 0.3 × 0.5 × 0.5 = 0.375, and further layers compound on
                        ' that.
                        For iV = 1 To iLayer
                            iL1 = iV - 1
                            If iPass = 0 Then
                                dRootCoef(iLayer) = dRootCoef(iLayer) + dRootCoef(iLayer) * dRootCoef(iL1) * (1.0 - (dSMW(iL1) / dMC(iL1)))
                            Else
                                dRootCoef(iLayer) = dRootCoef(iLayer) + dRootCoef(iLayer) * dRootCoef(iL1) * (1.0 - (dSMD(iL1) / dMC(iL1)))
                            End If
                        Next iV
                    End If

                    ' The wetness fraction is clipped to 1, so the index runs from -1 to 99. A
                    ' fraction of 0.456 reads entry 44, and one below 0.01 gives -1.
                    iZIndex = CInt(Math.Floor(dLayerFract * 100.0)) - 1
                    If iPass = 1 Then
                        iZIndex = CInt(Math.Floor(dDryLayerFract * 100.0)) - 1
                    End If

                    ' When KNTROL is within the layer count, layers deeper than KNTROL use the
                    ' second table. Otherwise the whole profile uses the second table at stage 0
                    ' and the first table at later stages.
                    If iZIndex < 0 Then 'This happens when the soil layer is dry
                        dZValue = 0.0
                    ElseIf vwbObject.KNTROL <= sStn.GetLayers() Then
                        If iLayer > vwbObject.KNTROL - 1 Then
                            dZValue = vwbObject.dZTable2(iZIndex)
                        Else
                            dZValue = vwbObject.dZTable1(iZIndex)
                        End If
                    ElseIf iStageCounter = 0 Then
                        dZValue = vwbObject.dZTable2(iZIndex)
                    Else
                        dZValue = vwbObject.dZTable1(iZIndex)
                    End If

                    ' Layer ET is the wetness × Z × PET × root coefficient, capped at the water in
                    ' the layer. Pass 0 uses the PET left after snow, while the dry pass uses full
                    ' PET.
                    If iPass = 0 Then
                        dETLayer = (dLayerFract * dZValue * dRemPET * dRootCoef(iLayer))
                        If dETLayer > dSMW(iLayer) Then
                            dETLayer = dSMW(iLayer)
                        End If
                        dST(iLayer) = dETLayer
                        dAET = dAET + dST(iLayer)
                    Else
                        dDryETLayer = dDryLayerFract * dZValue * dPET * dRootCoef(iLayer)
                        If dDryETLayer > dSMD(iLayer) Then
                            dDryETLayer = dSMD(iLayer)
                        End If
                        dTL(iLayer) = dDryETLayer
                        dDryAET = dDryAET + dTL(iLayer)
                    End If
                Next iLayer
            Next iPass

            ' Snow evaporation is added after the layer loop, so it counts toward actual ET and
            ' the stress ratio but is not drawn from any layer.
            dAET = dAET + dSnowEvap

            ' Both stores are reduced only after both passes, so the dry pass saw the same
            ' starting state; the per-layer ET arrays are cleared for tomorrow.
            For iLayer = 0 To sStn.GetLayers() - 1
                dSMW(iLayer) = dSMW(iLayer) - dST(iLayer)
                dSMD(iLayer) = dSMD(iLayer) - dTL(iLayer)
                If dSMD(iLayer) < 0.0 Then
                    dSMD(iLayer) = 0.0
                End If
                If dSMW(iLayer) < 0.0 Then
                    dSMW(iLayer) = 0.0
                End If
                dST(iLayer) = 0.0
                dTL(iLayer) = 0.0
            Next iLayer
            '
            'This part recharges water at the surface
            '
            dMW(0) = dInflow - (dRunoff + dFrozenRunoff)
            ' Water entering each layer is what the layer above passed down, starting with the
            ' surface inflow net of runoff.
            For iSoilLayer = 0 To sStn.GetLayers() - 1
                dRoom = dSat(iSoilLayer) * dDepth(iSoilLayer) - (dSMW(iSoilLayer) + dSMC(iSoilLayer))
                ' If it fits below saturation, it is added, and anything above capacity (dKC ×
                ' depth) drains on. For the bottom layer, the capacity is scaled by DRS2.
                If dMW(iSoilLayer) = 0.0 Or dMW(iSoilLayer) <= dRoom Then
                    dSMW(iSoilLayer) = dSMW(iSoilLayer) + dMW(iSoilLayer)
                    dExcessWater = dSMW(iSoilLayer) + dSMC(iSoilLayer) - (dKC(iSoilLayer) * dDepth(iSoilLayer))
                    If iSoilLayer = sStn.GetLayers() - 1 Then
                        dExcessWater = dSMW(iSoilLayer) + dSMC(iSoilLayer) - (vwbObject.DRS2 * dKC(iSoilLayer) * dDepth(iSoilLayer))
                    End If
                    If dExcessWater < 0.0 Then
                        dExcessWater = 0.0
                    End If
                    dSMW(iSoilLayer) = dSMW(iSoilLayer) - dExcessWater
                    dMW(iSoilLayer) = dExcessWater
                Else
                    ' Otherwise the layer is set to its capacity level, and only the inflow it did
                    ' not take is passed on.
                    If dMW(iSoilLayer) > dRoom Then
                        dExcessWater = (dSat(iSoilLayer) - dKC(iSoilLayer)) * dDepth(iSoilLayer)
                        dSMW(iSoilLayer) = ((dSat(iSoilLayer) * dDepth(iSoilLayer))) - dExcessWater - dSMC(iSoilLayer)
                        dMW(iSoilLayer) = dMW(iSoilLayer) - (dRoom - dExcessWater)
                    End If
                End If

                If iSoilLayer < sStn.GetLayers() - 1 Then
                    dMW(iSoilLayer + 1) = dMW(iSoilLayer)
                End If
            Next iSoilLayer
            ' After a For loop the counter is one past its last value, so it is pulled back to the
            ' bottom layer to read that layer's outflow as drainage.
            If iSoilLayer >= sStn.GetLayers() - 1 Then
                iSoilLayer = sStn.GetLayers() - 1
            End If
            dDrainage = dMW(iSoilLayer)
            For iSoilLayer = 0 To sStn.GetLayers() - 1 'Resetting moisture level for the next day
                dMW(iSoilLayer) = 0.0
            Next iSoilLayer
            'Section Dealing with moisture transfer from moist layers to dry layers
            For iSoilLayer = 0 To sStn.GetLayers - 1
                dMoist(iSoilLayer) = (dSMW(iSoilLayer) + dSMC(iSoilLayer)) / dDepth(iSoilLayer)
            Next iSoilLayer
            ' A top layer of dDepth 50 or less is left out of the exchange between neighbouring
            ' layers.
            If dDepth(0) <= 50 Then
                iStartLayer = 1
            Else
                iStartLayer = 0
            End If
            For iSoilLayer = iStartLayer To sStn.GetLayers - 2
                iLayerS = iSoilLayer + 1 'index of next layer below
                dTopLayerRelWet = dSMW(iSoilLayer) / dDepth(iSoilLayer)
                dNextLayerRelWet = dSMW(iLayerS) / dDepth(iLayerS)
                ' Conductivity rises steeply with mean wetness. Relative wetness values of 0.1 and
                ' 0.2 give 0.88 × exp(5.31) ≈ 178, which is capped at 100.
                dConductivity = (0.88 * Math.Exp(35.4 * (dTopLayerRelWet + dNextLayerRelWet) * 0.5))
                If dConductivity > 100.0 Then
                    dConductivity = 100.0
                End If
                dTopLayerDeltaMoist = 10.0 * dConductivity * (dNextLayerRelWet - dTopLayerRelWet) / ((dDepth(iSoilLayer) + dDepth(iLayerS)) * 0.5)
                dTopLayerDeltaMoistDepth = dTopLayerDeltaMoist * 10.0 / dDepth(iSoilLayer)
                ' A positive flux moves water up from the wetter layer below. A transfer that
                ' would push the receiving layer past dSat is cut to fill it to dSat, and one that
                ' would push it only past dKC is cut to fill it to dKC.
                If dTopLayerDeltaMoist > 0.0 Then ' move water from the layer below upwards
                    If (dMoist(iSoilLayer) + dTopLayerDeltaMoistDepth) > dSat(iSoilLayer) Then
                        dTopLayerDeltaMoist = (dSat(iSoilLayer) - dMoist(iSoilLayer)) * (dDepth(iSoilLayer) / 10.0)
                    Else
                        If (dMoist(iSoilLayer) + dTopLayerDeltaMoistDepth) > dKC(iSoilLayer) Then
                            dTopLayerDeltaMoist = (dKC(iSoilLayer) - dMoist(iSoilLayer)) * (dDepth(iSoilLayer) / 10.0)
                        End If
                    End If
                Else
                    If (dMoist(iLayerS) - dTopLayerDeltaMoistDepth) > dSat(iLayerS) Then
                        dTopLayerDeltaMoist = (dMoist(iLayerS) - dSat(iLayerS)) * (dDepth(iLayerS) / 10.0)
                    Else
                        If dMoist(iLayerS) - dTopLayerDeltaMoistDepth > dKC(iLayerS) Then
                            dTopLayerDeltaMoist = (dMoist(iLayerS) - dKC(iLayerS)) * (dDepth(iLayerS) / 10.0)
                        End If
                    End If
                End If
                'finally recalculate the moisture
                dMoist(iSoilLayer) = dMoist(iSoilLayer) + (dTopLayerDeltaMoist / (dDepth(iSoilLayer) / 10.0))
                dMoist(iLayerS) = dMoist(iLayerS) - (dTopLayerDeltaMoist / (dDepth(iLayerS) / 10.0))
                dSMW(iSoilLayer) = dMoist(iSoilLayer) * dDepth(iSoilLayer) - dSMC(iSoilLayer)
                dSMW(iLayerS) = dMoist(iLayerS) * dDepth(iLayerS) - dSMC(iLayerS)
            Next iSoilLayer

            ' Degree-days above 5 are accumulated only after planting and restart each January.
            dNewTemp = (dTMAXM + dTMINM) / 2.0 - 5.0

            If dNewTemp < 0.0 Then
                dNewTemp = 0.0
            End If
            If iPlantDay > 0 Then
                dCumSoilTemp = dCumSoilTemp + dNewTemp
            End If
            ' Stress is the unmet share of PET, floored at 0; it is 0 when PET is 0.
            If dPET = 0.0 Then
                dStress = 0.0
            Else
                dStress = 1.0 - dAET / dPET
                If dStress < 0.0 Then
                    dStress = 0.0
                End If
            End If
            ' Recomputed after all moves; it feeds the next period's potential recharge and the
            ' period's mean soil water.
            dTotalSoilWater = 0.0
            For iV = 0 To sStn.GetLayers() - 1
                dTotalSoilWater = dTotalSoilWater + dSMW(iV)
            Next iV

            dMoistureInput = dRain + dMeltOut

            ' Days before START_YEAR are simulated to complete period 0 but are not written.
            If CurrentDate.Year >= Common.START_YEAR Then 'save daily output
                strLine = CurrentDate.Year & "," & CurrentDate.Month & "," & CurrentDate.Day

                strLine = strLine & "," & dTMAXM.ToString("0.0")
                strLine = strLine & "," & dTMINM.ToString("0.0")
                strLine = strLine & "," & dNewTemp.ToString("0.00")
                strLine = strLine & "," & dSoilTemps(2).ToString("0.00")
                strLine = strLine & "," & sStn.GetSolRad(CurrentDate).ToString("0.00")
                strLine = strLine & "," & dPtday.ToString("0.0")
                strLine = strLine & "," & dSS.ToString("0.00")
                strLine = strLine & "," & dRunoff.ToString("0.00")
                strLine = strLine & "," & dPET.ToString("0.00")
                strLine = strLine & "," & dRemPET.ToString("0.00")
                strLine = strLine & "," & dAET.ToString("0.00")
                strLine = strLine & "," & dRain.ToString("0.00")
                strLine = strLine & "," & dSnow.ToString("0.00")
                strLine = strLine & "," & dSnowPack.ToString("0.00")
                strLine = strLine & "," & dCumSoilTemp.ToString("0.00")
                strLine = strLine & "," & dTotalSoilWater.ToString("0.00")
                ' Share of the station's total available water capacity, in percent.
                strLine = strLine & "," & (100.0 * dTotalSoilWater / sStn.GetTotalAWC()).ToString("0.00")
                strLine = strLine & "," & dSMW(0).ToString("0.00")
                strLine = strLine & "," & dSMW(1).ToString("0.00")
                strLine = strLine & "," & dSMW(2).ToString("0.00")
                strLine = strLine & "," & dSMW(3).ToString("0.00")
                strLine = strLine & "," & dStress.ToString("0.00")

                'Debug Output
                strLine = strLine & "," & iPlantDay
                strLine = strLine & "," & iStageCounter
                strLine = strLine & "," & iEndStage
                strLine = strLine & "," & dMoistureInput.ToString("0.0")
                strLine = strLine & "," & (dPtday - dPET).ToString("0.00")
                swVSMB.WriteLine(strLine)
            End If

            dSumPET = dSumPET + dPET
            dSumMoistInput = dSumMoistInput + dMoistureInput

            dMonthAET(iMonCount) = dMonthAET(iMonCount) + dAET
            dMonthRunoff(iMonCount) = dMonthRunoff(iMonCount) + (dRunoff + dFrozenRunoff)
            ' Potential loss is the dry-pass ET plus the day's bottom drainage.
            dMonthDryAET(iMonCount) = dMonthDryAET(iMonCount) + (dDryAET + dDrainage)
            dSumAW = dSumAW + dTotalSoilWater
            iDayCount = iDayCount + 1

            ' A period closes on its last day, when tomorrow falls in a different period. A run
            ' ending mid-period never stores that last partial period.
            If iCurrentPeriod <> GetPeriods(CurrentDate.AddDays(1), iPeriods) Then 'start a new month or period
                iObsMonth(iMonCount) = iCurrentPeriod
                dMonthAveAW(iMonCount) = dSumAW / iDayCount
                dMonthMoistInput(iMonCount) = dSumMoistInput
                dMonthPt(iMonCount) = dSumPt
                dMonthPET(iMonCount) = dSumPET

                dMonthPotLoss(iMonCount) = dMonthDryAET(iMonCount)
                iObsYear(iMonCount) = CurrentDate.Year

                For iV = 0 To sStn.GetLayers() - 1
                    ' The dry-pass store restarts from the actual soil water at each period
                    ' boundary.
                    dSMD(iV) = dSMW(iV)
                Next iV

                iMonCount = iMonCount + 1
                iDayCount = 0

            End If

            CurrentDate = CurrentDate.AddDays(1)
        Loop While CurrentDate.CompareTo(dEnd) <= 0 'end at the End date

        'We need to find the first period in the output
        For iPer As Integer = 0 To iMonCount - 1
            ' The daily loop starts in period 0, so this is normally the first slot.
            If iObsMonth(iPer) = 0 Then
                iIndexOfbeginMonth = iPer
                Exit For
            End If
        Next iPer

        For iPer As Integer = 0 To iMonCount - 1
            ' Recorded indices are replaced by consecutive months counted from START_YEAR,
            ' assuming twelve periods per year; slot 14 becomes March of START_YEAR + 1.
            iObsMonth(iPer) = iPer Mod MONTHS
            iObsYear(iPer) = Common.START_YEAR + iPer \ MONTHS
        Next iPer

        Dim strParamLine As String
        ' The first line is skipped as a header. Each of the next twelve rows supplies columns 2
        ' to 12, converted implicitly from text to Double, so a short row or a non-numeric field
        ' throws.
        strParamLine = srDbase.ReadLine()
        For iV = 0 To 11
            strParamLine = srDbase.ReadLine()
            dAlpha(iV) = strParamLine.Split(",")(2)
            dBeta(iV) = strParamLine.Split(",")(3)
            dGam(iV) = strParamLine.Split(",")(4)
            dRho(iV) = strParamLine.Split(",")(5)
            dCalAveMoistInput(iV) = strParamLine.Split(",")(6)
            dMoistInputStd(iV) = strParamLine.Split(",")(7)
            dCalAveAbsMoistDepart(iV) = strParamLine.Split(",")(8)
            dCCFactor(iV) = strParamLine.Split(",")(9)
            dKprime(iV) = strParamLine.Split(",")(10)
            dCalAveSM(iV) = strParamLine.Split(",")(11)
            dSMstd(iV) = strParamLine.Split(",")(12)
        Next iV

        Dim mAET As Double, mRecharge As Double, mRunoff As Double, mDryETLoss As Double
        For iV = 0 To iMonCount - 1
            ' Expected moisture input is alpha × PET + beta × recharge + rho × runoff - gamma ×
            ' loss. With 80 + 25 + 14 - 3 = 116 and an actual input of 90, the departure is -26.
            mAET = dAlpha(iObsMonth(iV)) * dMonthPET(iV)
            mRecharge = dBeta(iObsMonth(iV)) * dMonthPotRecharge(iV)
            mRunoff = dRho(iObsMonth(iV)) * dMonthPotRunoff(iV)
            mDryETLoss = dGam(iObsMonth(iV)) * dMonthPotLoss(iV)
            dCafecMoistInput(iV) = mAET + mRecharge + mRunoff - mDryETLoss

            dMonthMoistureDeparture(iV) = dMonthMoistInput(iV) - dCafecMoistInput(iV)
            ' Normalised departure as a percentage of the month's standard deviation: -26 with a
            ' deviation of 20 gives -130. A zero deviation gives an infinite or NaN value, not an
            ' exception.
            dDepartNormMoistInput(iV) = 100.0 * dMonthMoistureDeparture(iV) / dMoistInputStd(iObsMonth(iV))
        Next iV


        strHeader = "StnID,Year,Month"
        For iLayer = 0 To Common.clbPDITitles.Length - 1
            strHeader = strHeader & "," & Common.clbPDIHeaders(iLayer)
        Next
        swPDI.WriteLine(strHeader)

        If bWriteSPEI Then
            swSPEI.WriteLine("Year,Month,P-PE")
        End If

        ' Holds the previous written index, so the change column starts from 0.
        Dim dLastPDI As Double = 0

        For iV = 0 To iMonCount - 1

            ' Periods before the first period-0 slot are skipped. Their index slots stay at the
            ' zero set by the reset, so the recurrence starts from 0.
            If iV >= iIndexOfbeginMonth Then
                ' Departure in millimetres is converted to inches by dividing by 25.4. With K =
                ' 1.2 and a departure of -26, this gives -1.228.
                dCurrentDayDepartIndex = dCCFactor(iObsMonth(iV)) * dMonthMoistureDeparture(iV) / 25.4
                dCurrentDayDepartBMIndex = dDepartNormMoistInput(iV)
                If iV = 0 Then
                    dPDI(iV) = dCurrentDayDepartIndex / 3.0
                    dPDIBM(iV) = dCurrentDayDepartBMIndex / 100.0
                Else
                    ' Each index decays the previous value and adds the new term. From -0.409
                    ' (that is, -1.228 / 3), the same term again gives -0.409 × 0.897 - 0.409 ≈
                    ' -0.776.
                    dPDI(iV) = dPDI(iV - 1) * 0.897 + dCurrentDayDepartIndex / 3.0
                    dPDIBM(iV) = dPDIBM(iV - 1) * 0.732 + dCurrentDayDepartBMIndex / 100.0
                End If
                ' Months are written 1-based.
                strLine = sStn.GetID() & "," & iObsYear(iV) & "," & iObsMonth(iV) + 1
                strLine = strLine & "," & dPDI(iV).ToString("0.00")
                strLine = strLine & "," & dCurrentDayDepartIndex.ToString("0.00")
                strLine = strLine & "," & dMonthPt(iV).ToString("0.0")
                strLine = strLine & "," & dCafecMoistInput(iV).ToString("0.00")
                strLine = strLine & "," & (dPDI(iV) - dLastPDI).ToString("0.00")
                strLine = strLine & "," & dPDIBM(iV).ToString("0.00")
                strLine = strLine & "," & dCurrentDayDepartBMIndex.ToString("0.00")
                strLine = strLine & "," & dMonthMoistInput(iV).ToString("0.0")
                swPDI.WriteLine(strLine)
                If bWriteSPEI Then
                    'For SPI/SPEI Input file
                    swSPEI.WriteLine(iObsYear(iV) & "," & (iObsMonth(iV) + 1) & "," & (dMonthPt(iV) - dMonthPET(iV)).ToString("0.0"))
                End If
                dLastPDI = dPDI(iV)
            End If
        Next iV

        ' Normal end; every stream opened for this station is closed, including the calibration
        ' reader.
        swPDI.Close() 'close output file
        swVSMB.Close()
        If bWriteSPEI Then
            swSPEI.Close()
        End If
        srDbase.Close()

    End Sub
    Public Sub GetMonthYear()

    End Sub
End Class
