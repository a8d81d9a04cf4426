' Runs the model over 21 forecast members. Main builds the folder paths from the program's
' location and the last processing day, fixes the thread culture and calls Worker. Worker clears
' the output folders and maps days to periods. ReadInfo then builds a station table with one
' column per member, and ReadData fills each member's column in parallel. A second parallel pass
' runs the PDI steps per member and station, and WriteLoserStations runs last. The count 21
' appears in several loops and array bounds, which must change together.
Imports System.IO

Module modFront
    Const MAX_DAYS As Integer = 366
    ''' <summary>
    ''' The first index is the info-file row after the header, and the second is the member from 0
    ''' to 20. Each cell holds its own Station object.
    ''' </summary>
    Private sStn(,) As Station
    Private iPeriodArray(365) As Integer
    Public iHoldPeriodEndDoYs(11) As Integer
    ''' <summary>
    ''' True makes GetPeriodIndex use calendar months as periods. False makes it use the periods
    ''' ending at iHoldPeriodEndDoYs.
    ''' </summary>
    Private bMonthlyModel As Boolean = True
    Sub Main()
        MODEL_PATH = ""
        Console.WriteLine(MODEL_PATH)
        ' MODEL_PATH becomes the absolute parent of the executable's own folder, ending in a
        ' separator that later concatenations rely on. Paths join with "/", which Windows accepts
        ' as well.
        MODEL_PATH = Path.GetDirectoryName(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)) + "/"
        ' Input and output folders are named after strLastDayofProcessing, so each processing day
        ' reads and writes its own set of files.
        MODEL_INPUT = MODEL_PATH + "MonthlyForecasts/" + strLastDayofProcessing + "Forecast"
        MODEL_OUTPUT = MODEL_PATH + "Indices/PDI/" + strLastDayofProcessing
        SPEI_INPUT_PATH = MODEL_OUTPUT + "/SPEI Input/"

        SNOW_INPUT = MODEL_PATH + "Misc/NAISSnowMeltTable.csv"
        INFO_FILE = "/Misc/PDI_Location_List.csv"
        Console.WriteLine("Reading from: " + MODEL_INPUT)
        Console.WriteLine("Writing to: " + MODEL_OUTPUT)
        Console.WriteLine("File List: " + INFO_FILE)

        ' The data files write numbers with a point, so every thread reads and writes them in the
        ' invariant culture, whatever the machine's own.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Globalization.CultureInfo.InvariantCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Worker()
    End Sub

    Sub Worker()
        If Not Directory.Exists(MODEL_OUTPUT) Then
            Directory.CreateDirectory(MODEL_OUTPUT)
        Else
            For Each f As String In Directory.GetFiles(MODEL_OUTPUT)
                File.Delete(f)
            Next
        End If
        For Each f As String In Directory.GetFiles(MODEL_OUTPUT)
            File.Delete(f)
        Next
        If Not Directory.Exists(SPEI_INPUT_PATH) Then
            Directory.CreateDirectory(SPEI_INPUT_PATH)
        End If
        For Each f As String In Directory.GetFiles(SPEI_INPUT_PATH)
            File.Delete(f)
        Next
        DefinePeriods()

        If ReadInfo() <> 0 Then
            Console.WriteLine("Error at ReadInfo()")
        Else
            'allow for multi-threading based on number of desired forecasts
            Parallel.For(0, 21, Sub(Mem)
                                    If ReadData(Mem) <> 0 Then
                                        Console.WriteLine("Error at ReadData()")
                                    End If
                                End Sub)

            Dim po(20) As PDI
            'gathers the output for all stations within each ensemble member and calculates PDI for each member
            Parallel.For(0, 21, Sub(Mem)
                                    ' sStn.Length counts every cell, so dividing by 21 gives the
                                    ' station count. For example, 50 stations make 1050 cells, and
                                    ' St runs from 0 to 49.
                                    For St As Integer = 0 To CInt(sStn.Length / 21) - 1
                                        po(Mem) = New PDI
                                        po(Mem).PrepOutput(Mem)
                                        If po(Mem).Init = 0 Then
                                            If sStn(St, Mem).GetHasData Then
                                                Console.WriteLine("Processing " & sStn(St, Mem).GetID & " On Member " & Mem)
                                                po(Mem).FINGRDNEW(Mem, sStn(St, Mem), dtLastDayOfProcessing, True, New Integer() {})
                                            End If
                                        End If
                                    Next
                                End Sub)
            WriteLoserStations(dtLastDayOfProcessing, bMonthlyModel)
        End If
    End Sub

    Private Sub DefinePeriods()
        ' The first period ends after 31 minus the days left in the processing month. On the 20th
        ' of a 30-day month it ends on day 31 - 10 = 21. Each following period i adds the length
        ' of month i + 1 of that year, so period 1 adds February.
        iHoldPeriodEndDoYs(0) = 31 - (DateTime.DaysInMonth(dtLastDayOfProcessing.Year, dtLastDayOfProcessing.Month) - dtLastDayOfProcessing.Day)

        For i = 1 To 11
            iHoldPeriodEndDoYs(i) = iHoldPeriodEndDoYs(i - 1) + DateTime.DaysInMonth(dtLastDayOfProcessing.Year, i + 1)
        Next i

        For i = 0 To 365
            iPeriodArray(i) = GetPeriodIndex(i + 1)
        Next i

    End Sub

    ''' <summary>
    ''' In monthly mode, iDoY counted from January 1 of the processing year gives the zero-based
    ''' month. In a non-leap year, day 366 rolls into the next January and returns 0. Otherwise the
    ''' day falls in the first period whose end it does not pass, and days past the last end also
    ''' return 0.
    ''' </summary>
    Private Function GetPeriodIndex(iDoY As Integer) As Integer
        If bMonthlyModel Then
            Dim dtDate As New Date(dtLastDayOfProcessing.Year, 1, 1)
            dtDate = dtDate.AddDays(iDoY - 1)
            Return dtDate.Month - 1
        Else
            If iDoY <= iHoldPeriodEndDoYs(0) Then
                Return 0
            End If
            For i = 1 To 11
                If iDoY > iHoldPeriodEndDoYs(i - 1) And iDoY <= iHoldPeriodEndDoYs(i) Then
                    Return i
                End If
            Next i
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Loads one member's daily data. The info file supplies the station IDs, each file is read
    ''' from MODEL_INPUT/member/ID.csv, and every line after the header goes to SetDataDay. Stations
    ''' are matched by position, so the info file must keep the row order ReadInfo saw. On success
    ''' the function ends without Return and therefore yields 0.
    ''' </summary>
    Private Function ReadData(Member As Integer) As Integer
        Dim strLine As String
        Dim strPath As String
        Dim strInfoFilePath As String
        Dim strDataFilePaths(,) As String

        Dim strFiles() As String
        Dim sr As StreamReader
        'read in data
        strInfoFilePath = MODEL_PATH & "/" & INFO_FILE
        strPath = MODEL_INPUT
        If Not Directory.Exists(strPath) Then
            MsgBox("Station data input folder could not be found.", vbCritical)
            Return -1
        Else
            strFiles = File.ReadAllLines(strInfoFilePath)
            ReDim strDataFilePaths(strFiles.Length - 1, 20)

            For L = 1 To strFiles.Length - 1
                strDataFilePaths(L - 1, Member) = MODEL_INPUT & "/" & Member & "/" & strFiles(L).Split(",")(0) & ".csv"
            Next L
            For L = 0 To strFiles.Length - 2
                Console.WriteLine("Reading Data: " + sStn(L, Member).GetID)
                sr = New StreamReader(New FileStream(strDataFilePaths(L, Member), FileMode.Open))
                strLine = sr.ReadLine() 'header
                While sr.Peek >= 0
                    strLine = sr.ReadLine
                    sStn(L, Member).SetDataDay(strLine)
                End While
                sr.Close()
            Next L
        End If
    End Function
    ''' <summary>
    ''' Older flat layout. Each file in MODEL_INPUT is matched to a member-0 station by an ID cut
    ''' from its name, and files with no match are skipped. Every line goes to SetDataDay, with no
    ''' header skipped.
    ''' </summary>
    Private Function ReadDataOld() As Integer
        Dim strLine As String
        Dim strPath As String
        Dim strFiles() As String
        Dim intStn As Integer
        Dim sr As StreamReader
        'read in data
        strPath = MODEL_INPUT
        If Not Directory.Exists(strPath) Then
            MsgBox("Station data input folder could not be found.", vbCritical)
            Return -1
        End If
        strFiles = Directory.GetFiles(strPath)
        For L = 0 To strFiles.Length - 1
            ' The ID is the seven characters just before a four-character ending. A name ending in
            ' A123456.csv yields A123456.
            intStn = GetStnIndex(strFiles(L).Substring(strFiles(L).Length - 11, 7))
            If intStn >= 0 Then
                If strFiles.Length > 1 Then
                    Console.WriteLine("Reading Data: " + sStn(intStn, 0).GetID)
                End If
                sr = New StreamReader(New FileStream(strFiles(L), FileMode.Open))
                While sr.Peek >= 0
                    strLine = sr.ReadLine
                    sStn(intStn, 0).SetDataDay(strLine)
                End While
                sr.Close()
            End If
        Next L
        Return 0
    End Function

    Private Function GetStationCount(ByVal strInfoFile As String) As Integer
        Dim sr As StreamReader
        Dim strLine As String
        Dim intLines As Integer = 0
        sr = New StreamReader(New FileStream(strInfoFile, FileMode.Open))
        While sr.Peek >= 0
            strLine = sr.ReadLine
            intLines += 1
        End While
        sr.Close()
        ' One line is the header, so a header plus 50 station rows gives 50.
        GetStationCount = intLines - 1
    End Function

    ''' <summary>
    ''' Reads the info file once per member, so each member gets separate Station objects for the
    ''' same stations. The columns are ID, name, longitude, latitude and total capacity. An optional
    ''' layer count can follow, then that many capacities and then that many depths.
    ''' </summary>
    Private Function ReadInfo() As Integer
        Dim sr As StreamReader
        Dim strLine As String, astrln() As String
        Dim strInfoFile As String
        Dim stn As Station, aintLayerDepths() As Integer, aintLayerCaps() As Integer
        Dim intLayers As Integer, intStart As Integer, intStop As Integer
        Dim intOfs As Integer, intStn As Integer
        'read in information file
        strInfoFile = MODEL_PATH & INFO_FILE
        If Not File.Exists(strInfoFile) Then
            MsgBox("Could not find required station information input file in the specified location.", vbCritical)
            Return -1
        End If
        ReDim sStn(GetStationCount(strInfoFile) - 1, 20)
        For E = 0 To 20
            intStn = 0
            sr = New StreamReader(New FileStream(strInfoFile, FileMode.Open))
            strLine = sr.ReadLine 'header info - do nothing
            While sr.Peek >= 0
                strLine = sr.ReadLine
                astrln = strLine.Split(",")
                stn = New Station(astrln(0))
                stn.SetInfo(astrln(1), CDbl(astrln(3)), CDbl(astrln(2)))
                If astrln.Length > 5 Then
                    'variable number of layers per station, water holding capacity and length
                    intLayers = CInt(astrln(5))
                    ReDim aintLayerDepths(intLayers - 1)
                    ReDim aintLayerCaps(intLayers - 1)
                    intStart = 6
                    ' With 3 layers, the capacities come from columns 6–8 and the depths from
                    ' columns 9–11.
                    intStop = intStart + intLayers - 1
                    intOfs = 0
                    For i As Integer = intStart To intStop
                        aintLayerCaps(intOfs) = CInt(astrln(i))
                        intOfs += 1
                    Next
                    intStart = intStop + 1
                    intStop = intStart + intLayers - 1
                    intOfs = 0
                    For i As Integer = intStart To intStop
                        aintLayerDepths(intOfs) = CInt(astrln(i))
                        intOfs += 1
                    Next
                Else
                    ' One capacity with a zero depth makes SetLayers split the total into four
                    ' equal layers.
                    ReDim aintLayerDepths(0)
                    ReDim aintLayerCaps(0)
                    '4 equal-size soil layers and fixed capacity
                    aintLayerCaps(0) = CInt(astrln(4))
                End If
                Call stn.SetLayers(aintLayerDepths, aintLayerCaps)
                sStn(intStn, E) = stn
                sStn(intStn, E).SetPositionInQueue(intStn)
                intStn += 1
            End While
            sr.Close()
        Next E
        Return 0
    End Function

    Private Function GetStnIndex(ByVal strID As String) As Integer
        For L = 0 To sStn.GetUpperBound(0)
            ' Searches member 0 only. An empty ID ends the search and returns not found.
            If sStn(L, 0).GetID.Equals("") Then
                Return -1
            ElseIf sStn(L, 0).GetID.Equals(strID) Then
                Return L
            End If
        Next L
        Return -1
    End Function

End Module
