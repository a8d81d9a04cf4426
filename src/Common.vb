' Collects "loser" stations by month and writes them to a dated CSV file, and holds the shared
' paths, run settings and column label arrays for the rest of the program. RecordLoserStation
' fills the module-level dictLoserStation, and WriteLoserStations later sorts it and writes it out
' under MODEL_PATH. The last processing date comes from the command line as soon as the module is
' first used.
Imports System.IO

Public Module Common

    ''' <summary>
    ''' Not assigned here; WriteLoserStations uses it as the output folder, so it must be set before
    ''' that call.
    ''' </summary>
    Public MODEL_PATH As String
    Public MODEL_INPUT As String
    Public MODEL_OUTPUT As String
    Public SPEI_INPUT_PATH As String
    Public SNOW_INPUT As String
    Public Const START_YEAR = 2018
    Public INFO_FILE As String


    ''' <summary>
    ''' Index 0 holds the program path, so indexes 1 and 2 are the first two arguments after it.
    ''' </summary>
    Private strArgs() As String = System.Environment.GetCommandLineArgs()

    ''' <summary>
    ''' Read when the module initializes, so the program needs at least two arguments and a second
    ''' one that Convert.ToDateTime can parse, or the first use of the module fails.
    ''' </summary>
    Public dtLastDayOfProcessing As Date = Convert.ToDateTime(strArgs(2))
    Public strLastDayofProcessing As String = strArgs(1)


    ''' <summary>
    ''' Appends an "ID,K'" text entry to the month's list; the same station can be added more than
    ''' once.
    ''' </summary>
    Public Sub RecordLoserStation(ByVal stn As Station, ByVal iMonth As Integer, ByVal dKprime As Double)
        Dim strKprime As String
        ' This is true for both positive and negative infinity, so both are written as "Infinity";
        ' other values keep two decimals, e.g. 1.236 becomes "1.24".
        If Double.IsInfinity(dKprime) Then
            strKprime = "Infinity"
        Else
            strKprime = dKprime.ToString("0.00")
        End If
        ' The first entry for a month creates its list.
        If dictLoserStation.ContainsKey(iMonth) Then
            dictLoserStation(iMonth).Add(stn.GetID() & "," & strKprime)
        Else
            dictLoserStation.Add(iMonth, New List(Of String))
            dictLoserStation(iMonth).Add(stn.GetID() & "," & strKprime)
        End If
    End Sub

    ''' <summary>
    ''' The file name is built from sDaily and the mode; any existing file with that name is
    ''' replaced.
    ''' </summary>
    Public Sub WriteLoserStations(ByVal sDaily As Date, ByVal bMonthlyMode As Boolean)
        Dim strMode As String
        Dim iCount As Integer = 0
        Dim strPath As String = MODEL_PATH
        Dim strLoserFile As String
        Dim writer As StreamWriter
        Dim li As New List(Of Integer)
        ' Adds a trailing slash so the file name can be appended directly.
        If Not strPath.EndsWith("/") Then
            strPath = strPath & "/"
        End If
        If Not Directory.Exists(strPath) Then
            Directory.CreateDirectory(strPath)
        End If
        If bMonthlyMode Then
            strMode = "Monthly"
        Else
            strMode = "Daily"
        End If
        ' For example, 5 March 2018 in monthly mode gives "LoserStns20180305(Monthly).csv".
        strLoserFile = strPath & "LoserStns" & sDaily.Year & sDaily.Month.ToString("00") & sDaily.Day.ToString("00") & "(" & strMode & ").csv"
        If File.Exists(strLoserFile) Then
            File.Delete(strLoserFile)
        End If
        writer = New StreamWriter(New FileStream(strLoserFile, FileMode.Create))
        Call writer.WriteLine("Month,Station,K_prime")
        ' Dictionary order is not guaranteed, so the month keys are copied and sorted ascending
        ' before writing.
        li.AddRange(dictLoserStation.Keys)
        li.Sort()
        For Each iMonth As Integer In li
            ' Sorts the stored list in place as text, so the sorted order stays after the call.
            dictLoserStation(iMonth).Sort()
            iCount = 0
            For Each strStnAndKprime As String In dictLoserStation(iMonth)
                ' Only the first row of each month shows the two-digit month; later rows leave
                ' that cell blank.
                If iCount = 0 Then
                    Call writer.Write(iMonth.ToString("00") & "," & strStnAndKprime & vbCrLf)
                Else
                    Call writer.WriteLine("  ," & strStnAndKprime)
                End If
                iCount += 1
            Next
        Next
        Call writer.Close()
        ' This only clears the local key list; dictLoserStation keeps its entries, so a later call
        ' writes them again.
        li.Clear()
    End Sub

    ''' <summary>
    ''' Titles and headers pair by index, e.g. "Palmer-Z" with "MoistAnomInd", and both arrays hold
    ''' 8 entries.
    ''' </summary>
    Public clbPDITitles() As String = {"PDI", "Palmer-Z", "Precip", "CafecWaterIn", "DeltaPDI", "Bhalme-Mooley PDI", "Bhalme-Mooley Z", "Water In"}
    Public clbPDIHeaders() As String = {"PDI", "MoistAnomInd", "Precip", "CafecWaterIn", "DeltaPDI", "BM_PDI", "BM_MoistAnomInd", "WaterIn"}

    ''' <summary>
    ''' This array and clbVSMBHeaders hold 27 entries each that pair by position, e.g. "Soil
    ''' Moisture mm" with "TotMoist".
    ''' </summary>
    Public clbVSMBTitles() As String = {"Max Temp",
                                        "Min Temp",
                                        "Growing Degree Day Base5",
                                        "Soil Temp",
                                        "Solar Radiation",
                                        "Precipitation",
                                        "Snow Water Equivalent",
                                        "Runoff",
                                        "Computed PET",
                                        "Adjusted PET",
                                        "AET",
                                        "Rain",
                                        "Snow",
                                        "Snow Cover",
                                        "Effective Growing Degree Day",
                                        "Soil Moisture mm",
                                        "Soil Percent Capacity",
                                        "SM(L1) mm",
                                        "SM(L2) mm",
                                        "SM(L3) mm",
                                        "SM(L4) mm",
                                        "Stress Index",
                                        "Seeding Date",
                                        "Crop Stage",
                                        "Harvest Date",
                                        "Water In",
                                        "P-PE"}

    Public clbVSMBHeaders() As String = {"MaxT",
                                         "MinT",
                                         "GDD5",
                                         "SoilTemp",
                                         "SolRad",
                                         "P",
                                         "SWE",
                                         "RunOff",
                                         "CPET",
                                         "APET",
                                         "AET",
                                         "Rain",
                                         "Snow",
                                         "Snow Cover",
                                         "EGDD5",
                                         "TotMoist",
                                         "SoilPercC",
                                         "SM(1) mm",
                                         "SM(2) mm",
                                         "SM(3) mm",
                                         "SM(4) mm",
                                         "StressIndex",
                                         "SeedingDate",
                                         "CropStage",
                                         "HarvestDate",
                                         "WaterIn",
                                         "P-PE"}

    ''' <summary>
    ''' Keyed by month number; each value is the list of "ID,K'" strings that RecordLoserStation
    ''' built.
    ''' </summary>
    Public dictLoserStation As New Dictionary(Of Integer, List(Of String))
 

End Module
