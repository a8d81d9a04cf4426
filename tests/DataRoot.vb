Imports System.IO
Imports System.Text

''' <summary>
''' Builds a small data root in a temp folder, with two stations (one AWC, one with four layers),
''' 21 members of daily data from 1 Jan 2018 and calibration files, and runs the built exe in it
''' under mono.
''' </summary>
Public Class DataRoot

    Public Shared ReadOnly StationIDs() As String = {"1000001", "1000002"}
    Public ReadOnly Root As String
    Public ReadOnly Label As String
    Public ReadOnly LastDay As Date
    Public Output As New StringBuilder

    ''' <summary>
    ''' January and February are cold and snowy; from March the days are warm, with rain every
    ''' fifth day.
    ''' </summary>
    Public Sub New(ByVal dtLastDay As Date)
        LastDay = dtLastDay
        Label = dtLastDay.ToString("yyyyMMdd")
        Root = Path.Combine(Path.GetTempPath(), "pdi-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "Misc"))
        File.WriteAllText(Path.Combine(Root, "Misc", "PDI_Location_List.csv"),
                          "ID,Name,Lon,Lat,AWC" & vbLf &
                          "1000001,Alpha,-100.5,50.2,150" & vbLf &
                          "1000002,Beta,-101.0,51.0,x,4,40,50,60,70,20,30,30,40" & vbLf)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Misc", "NAISSnowMeltTable.csv"),
                  Path.Combine(Root, "Misc", "NAISSnowMeltTable.csv"))
        For iMember = 0 To 20
            Dim strCal As String = Path.Combine(Root, "Misc", "PDICal", iMember.ToString())
            Dim strData As String = Path.Combine(Root, "MonthlyForecasts", Label & "Forecast", iMember.ToString())
            Directory.CreateDirectory(strCal)
            Directory.CreateDirectory(strData)
            For Each strID As String In StationIDs
                Dim sbCal As New StringBuilder("Month,Station,Alpha,Beta,Gamma,Rho,AveMoistInput,MoistInputStd,AveAbsMoistDepart,K,Kprime,AveSM,SMstd" & vbLf)
                For iMonth = 1 To 12
                    sbCal.Append(iMonth & "," & strID & ",0.8,0.5,0,0.2,50,30,20," & (1.0 + iMonth / 10) & ",1.0,100,20" & vbLf)
                Next
                File.WriteAllText(Path.Combine(strCal, strID & ".csv"), sbCal.ToString())
                Dim sbData As New StringBuilder("Date,Precip,Tmax,Tmin" & vbLf)
                Dim dtDay As New Date(2018, 1, 1)
                While dtDay <= dtLastDay
                    If dtDay.Month <= 2 Then
                        sbData.Append(dtDay.ToString("yyyy-MM-dd") & ",2.0," & (-5 - iMember / 10) & ",-12.0" & vbLf)
                    Else
                        sbData.Append(dtDay.ToString("yyyy-MM-dd") & "," & If(dtDay.Day Mod 5 = 0, "4.0", "0.0") & ",10.0,2.0" & vbLf)
                    End If
                    dtDay = dtDay.AddDays(1)
                End While
                File.WriteAllText(Path.Combine(strData, strID & ".csv"), sbData.ToString())
            Next
        Next
    End Sub

    ''' <summary>
    ''' Copies the exe into Root/Program and starts it there, under the given locale if one is
    ''' named; returns its exit code. Mono may wait up to a minute at exit for its thread pool, so
    ''' the timeout is long.
    ''' </summary>
    Public Function Run(Optional ByVal strLocale As String = Nothing) As Integer
        Dim strProgram As String = Path.Combine(Root, "Program")
        Directory.CreateDirectory(strProgram)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EnsembleForecastPDI.exe"),
                  Path.Combine(strProgram, "EnsembleForecastPDI.exe"))
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(strProgram, "EnsembleForecastPDI.exe") & """ " & Label & " " & LastDay.ToString("yyyy-MM-dd"))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.WorkingDirectory = Root
        If strLocale IsNot Nothing Then
            psi.EnvironmentVariables("LC_ALL") = strLocale
        End If
        Using proc As Process = Process.Start(psi)
            Dim collect As DataReceivedEventHandler = Sub(s, e)
                                                          SyncLock Output
                                                              Output.AppendLine(e.Data)
                                                          End SyncLock
                                                      End Sub
            AddHandler proc.OutputDataReceived, collect
            AddHandler proc.ErrorDataReceived, collect
            proc.BeginOutputReadLine()
            proc.BeginErrorReadLine()
            If Not proc.WaitForExit(300000) Then
                proc.Kill()
                Throw New TimeoutException("The run did not end within five minutes." & vbLf & Output.ToString())
            End If
            proc.WaitForExit()
            Return proc.ExitCode
        End Using
    End Function

    Public Function OutputFile(ByVal iMember As Integer, ByVal strName As String) As String
        Return Path.Combine(Root, "Indices", "PDI", Label, iMember.ToString(), strName)
    End Function

    Public Function SPEIFile(ByVal iMember As Integer, ByVal strID As String) As String
        Return Path.Combine(Root, "Indices", "PDI", Label, "SPEI Input", iMember.ToString(), strID & ".csv")
    End Function

    Public Function LoserFile() As String
        Return Path.Combine(Root, "LoserStns" & Label & "(Monthly).csv")
    End Function

End Class
