''' <summary>
''' Holds fixed model coefficients that the constructor fills in once through SetArrayValues. These
''' are two snow coefficients, root-zone coefficients per growth stage for four soil layers, and two
''' 100-entry lookup tables computed from a cutoff and three shape constants.
''' </summary>
Public Class VWBMOD
    Const MAX_LAYERS As Integer = 4
    Public KSNO As Integer = 701
    Public KNTROL As Integer = 7
    Public dCurve2 As Double = 80
    Public DRS2 As Double = 0.8

    Public iTotalStages As Integer = 5
    Public iKAdjustStage As Integer = 3
    Public iYearlyStages As Integer = 5

    Public dZTable1(99) As Double
    Public dZTable2(99) As Double

    Public dSnowCoef(1) As Double
    Public dPermWilt(MAX_LAYERS - 1) As Double
    Public dLayerBottom(MAX_LAYERS - 1) As Double
    ''' <summary>
    ''' This table and dDates are sized from iTotalStages when the object is built, so changing that
    ''' field later does not resize them.
    ''' </summary>
    Public dKCoefRoot(iTotalStages - 1, MAX_LAYERS - 1) As Double

    Public dDates(iTotalStages) As Date
    Private iSoilLayers As Integer

    Public Sub New()
        SetArrayValues()
    End Sub

    Private Sub SetArrayValues()
        SetSoilMoistCoefs()
        SetCOEFS()
        SetTableValues()
    End Sub

    Private Sub SetSoilMoistCoefs()
        dSnowCoef(0) = 0.7
        dSnowCoef(1) = 0.7
    End Sub

    Private Sub SetCOEFS()
        ' Rows are stages 0–4 and columns are layers 0–3. Within each stage the coefficient falls
        ' with depth, and stages 3 and 4 are identical.
        dKCoefRoot(0, 0) = 0.5
        dKCoefRoot(0, 1) = 0.05
        dKCoefRoot(0, 2) = 0.01
        dKCoefRoot(0, 3) = 0.01

        dKCoefRoot(1, 0) = 0.55
        dKCoefRoot(1, 1) = 0.1
        dKCoefRoot(1, 2) = 0.02
        dKCoefRoot(1, 3) = 0.01

        dKCoefRoot(2, 0) = 0.75
        dKCoefRoot(2, 1) = 0.2
        dKCoefRoot(2, 2) = 0.1
        dKCoefRoot(2, 3) = 0.05

        dKCoefRoot(3, 0) = 0.8
        dKCoefRoot(3, 1) = 0.25
        dKCoefRoot(3, 2) = 0.15
        dKCoefRoot(3, 3) = 0.05

        dKCoefRoot(4, 0) = 0.8
        dKCoefRoot(4, 1) = 0.25
        dKCoefRoot(4, 2) = 0.15
        dKCoefRoot(4, 3) = 0.05
    End Sub

    Private Sub SetTableValues()
        Dim I As Integer

        Dim CUTOFF As Double = 1.58 ' cutoff
        Dim C110 As Double = 0.27 ' b1
        Dim C111 As Double = 0.9 ' b2
        Dim C112 As Double = 0.3 ' d1

        Dim TMIN As Double
        Dim TMAX As Double
        Dim DENOM As Double
        Dim EXPON As Double
        Dim ANE36 As Double
        Dim TT As Double
        Dim ANE38 As Double
        Dim XNMAT As Double

        If C110 > 0 Or C111 > 0 Then
            TMIN = C111
            TMAX = C110

            For I = 0 To 99
                TT = (I + 1) / 100
                If (TT >= CUTOFF) Then
                    TMAX = 0
                    TMIN = 1
                End If

                DENOM = TT / CUTOFF
                EXPON = TMAX

                ANE36 = (DENOM ^ EXPON)
                ANE36 = (ANE36 * TMIN) / TT

                DENOM = (CUTOFF - TT) / CUTOFF
                EXPON = TMIN
                ANE38 = (DENOM ^ EXPON) * TMAX / CUTOFF
                ANE36 = ANE36 + ANE38
                XNMAT = TMAX * EXPON * C112
                DENOM = TT / CUTOFF
                EXPON = XNMAT
                ANE36 = (DENOM ^ EXPON) * ANE36
                ' For I = 99 the two bracket terms are 0.795 and 0.069, which sum to 0.865.
                ' Multiplying by 0.967 from the outer power gives about 0.836.
                dZTable1(I) = ANE36
            Next
        End If

        ' The second table repeats the same computation with its own cutoff and constants.
        CUTOFF = 1.47
        C110 = 0.66
        C111 = 0.95
        C112 = 0.3

        If C110 > 0 Or C111 > 0 Then
            TMIN = C111
            TMAX = C110
            For I = 0 To 99
                TT = (I + 1) / 100
                If (TT >= CUTOFF) Then
                    TMAX = 0
                    TMIN = 1
                End If

                DENOM = TT / CUTOFF
                EXPON = TMAX

                ANE36 = (DENOM ^ EXPON)  '!called f1
                ANE36 = (ANE36 * TMIN) / TT ' !called f1

                DENOM = (CUTOFF - TT) / CUTOFF '!called f2
                EXPON = TMIN '!called f2
                ANE38 = (DENOM ^ EXPON) * TMAX / CUTOFF '!called f2
                ANE36 = ANE36 + ANE38 '!called f3  'ANE36 = combination of f1 and f2
                XNMAT = TMAX * EXPON * C112
                DENOM = TT / CUTOFF '!called f6
                EXPON = XNMAT

                ANE36 = (DENOM ^ EXPON) * ANE36
                dZTable2(I) = ANE36
            Next I
        End If
    End Sub

End Class
