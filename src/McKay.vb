''' <summary>
''' McKay snow melt. The table at Common.SNOW_INPUT has a header, then rows "DayOfYear,MeltFactor"
''' in ascending day order; each factor, in mm of water per °C per day, holds from its day of
''' year up to the next row's day.
''' </summary>
Public Class McKay

    Dim iStartDays As New List(Of Integer)
    Dim dMeltFactors As New List(Of Double)

    ''' <summary>
    ''' Returns 0 once the table is read, and -1 without a message when the file is missing.
    ''' </summary>
    Public Function Init() As Integer
        Dim strLines() As String, astrRow() As String
        If Not System.IO.File.Exists(Common.SNOW_INPUT) Then
            Return -1
        End If
        strLines = System.IO.File.ReadAllLines(Common.SNOW_INPUT)
        For L = 1 To strLines.Length - 1 'line 0 is the header
            astrRow = strLines(L).Split(",")
            iStartDays.Add(CInt(astrRow(0)))
            dMeltFactors.Add(CDbl(astrRow(1)))
        Next L
        Return 0
    End Function

    ''' <summary>
    ''' The day's melt in mm of water: the day's factor times the mean temperature above 0 °C.
    ''' Example: factor 2.5 and a mean of 4 °C give 10. Days before the first row melt nothing.
    ''' </summary>
    Public Function GetMcKayValue(ByVal iDayOfYear As Integer, ByVal dAvgTemp As Double) As Double
        Dim dFactor As Double = 0.0
        If dAvgTemp <= 0.0 Then
            Return 0.0
        End If
        For i As Integer = 0 To iStartDays.Count - 1
            If iStartDays(i) <= iDayOfYear Then
                dFactor = dMeltFactors(i)
            End If
        Next
        Return dFactor * dAvgTemp
    End Function

End Class
