''' <summary>
''' COM-visible with an AutoDual class interface, so every public member is callable by COM clients,
''' including Run, ResetSky and Calculate that are outside IShadeHorizont. The fixed Guid is the
''' identity registered clients bind to. Changing it, or reordering public members, breaks
''' early-bound callers of the dual interface.
''' </summary>
<System.Runtime.InteropServices.Guid("8877a6fc-cbd8-413d-b029-fef15c26ac04"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class ShadeHorizont
    Implements IShadeHorizont
    ''' <summary>
    ''' Calc1 rejects a key other than 1287 only while this is 0. It starts at 1, ResetSky sets it
    ''' back to 1, and nothing in this class sets it to 0.
    ''' </summary>
    Dim UseDLL As Integer = 1

    Dim JulianDay1 As Double = 1                      'Dagens nummer
    Dim NrOfPoint As Integer                          'Antallet af delkurver der indeholder vinkel og solopvarmningskoeficienter=Details solar change
    Dim Decla(9) As Double                            'Deklination for 8 gennemsnits punkter i året den laveste på nr 8
    ''' <summary>
    ''' Index order is (kind, direction, season). Kind 1 sums direct sun and kind 2 the sampled sky.
    ''' Direction 0 is the horizontal surface and 1 to 4 are the facade slots. Season is the day's
    ''' SeasonNr, where 0 means the day lies outside both season windows.
    ''' </summary>
    Dim TotalCounter(3, 5, 3) As Double
    Dim ShadeCounter(3, 5, 3) As Double
    Dim Diff(361, 91) As Double
    ''' <summary>
    ''' Columns 0..3600 (the 360*10 bound HighAngle checks) by rows 0..90. Calc1 reads only rows
    ''' 0..2 and columns 1..3600.
    ''' </summary>
    Dim mHighAngle(3601, 91) As Double
    Dim mLowAngle(3601, 91) As Double
    ''' <summary>
    ''' Column is an azimuth shifted by +180 (0..360) and row is an elevation in whole degrees
    ''' (0..90). A value of 1 is open sky and 0 is fully blocked. SetAllSky starts every cell at 1
    ''' and obstructions subtract from it.
    ''' </summary>
    Dim SkyView(361, 91) As Double

    Dim mAngleLow(256) As Double
    Dim mTopAngleLow(256) As Double
    Dim mBottomAngleLow(256) As Double
    Dim mAngleHigh(256) As Double
    Dim mTopAngleHigh(256) As Double
    Dim mBottomAngleHigh(256) As Double
    Dim mOpacTopAngleLow(256) As Double
    Dim mOpacTopAngleHigh(256) As Double
    Dim mOpacBottomAngleLow(256) As Double
    Dim mOpacBottomAngleHigh(256) As Double
    Dim mAngleLowNzI(256) As Integer
    Dim mAngleLowNz(256) As Double
    Dim mAngleHighNZ(256) As Double
    Dim mAngleHighNZI(256) As Integer
    Dim mstartPoint(256) As Double
    Dim mStopPoint(256) As Double
    Dim mExtern(256) As Double
    Dim mSet(256) As Integer

    Dim myDeclination, myHourAngle As Double
    Dim Decl1 As Double
    Dim Decl2 As Double
    Dim Sin_Declination As Double
    Dim Cos_Declination As Double
    Dim Cos_Latittude As Double
    Dim Sin_Latittude As Double
    Dim Cos_HourAngle As Double
    Dim LattitudeDeg As Double
    Dim Lattitude As Double
    ''' <summary>
    ''' Row is a declination from Decla (0..9) and column is time in tenths of an hour (0..240, with
    ''' 120 at noon). Values are solar altitude in degrees.
    ''' </summary>
    Dim SkyHight(9, 241) As Double '10 declinations x 241 time points (every 0.1 hour)
    ''' <summary>
    ''' Same (kind, direction, season) layout as the counters, but season 0 here is the all-year
    ''' factor and 1 and 2 are the seasonal ones. SetShadingFactors writes only kinds 1 and 2, so
    ''' kind 0 stays 0.
    ''' </summary>
    Dim MShadingFactors(3, 5, 3) As Double

    Dim MinV, MaxV As Double

    Dim Pi As Double = Math.PI
    Dim Season As Boolean = True
    Dim Season_Index As Integer = 0
#Region "Init Class Part"
    Sub New()
        ' Only slot 0 gets an object. Slots 1..999 stay Nothing, which ViewAsString_Point reports
        ' as not set.
        ReDim MPoint(999) 'max 1000 points
        MPoint(0) = New SolarHorizontPoint
    End Sub
    Public Function Version() As String Implements IShadeHorizont.Version
        Version = "DLL SolarHorizont version 1.0.1 date 2023-11-02 13:30:00"
        Return Version
    End Function
    Dim MPoint() As SolarHorizontPoint
    Public Function ViewAsString_Point(PointNr) As String Implements IShadeHorizont.ViewAsString_Point
        Dim Mp As SolarHorizontPoint
        Dim ViewText As String = "Unset!"
        ' PointNr is untyped and used directly as the array index, so a value outside 0..999
        ' raises instead of returning text.
        Mp = MPoint(PointNr)
        If Mp Is Nothing Then
            ViewText = "This point are not set!"
        Else
            ViewText = "Nr=" & Mp.nr & " Season = " & Mp.Season & " Name = " & Mp.Name & vbCrLf
            ViewText = ViewText & "AngleLow=" & Format(Mp.AngleLow, "0.00") & " AngleHigh=" & Format(Mp.AngleHigh, "0.00") & vbCrLf
            ViewText = ViewText & "TopAngleLow=" & Format(Mp.TopAngleLow, "0.00") & " BottomAngleLow=" & Format(Mp.BottomAngleLow, "0.00") & vbCrLf
            ViewText = ViewText & "TopAngleHigh=" & Format(Mp.TopAngleHigh, "0.00") & " BottomAngleHigh=" & Format(Mp.BottomAngleHigh, "0.00") & vbCrLf
            ViewText = ViewText & "OpacTopAngleHigh 0=" & Format(Mp.OpacTopAngleHigh(0), "0.00") & " 1=" & Format(Mp.OpacTopAngleHigh(1), "0.00") & " 2=" & Format(Mp.OpacTopAngleHigh(2), "0.00") & vbCrLf
            ViewText = ViewText & "OpacTopAngleLow 0=" & Format(Mp.OpacTopAngleLow(0), "0.00") & " 1=" & Format(Mp.OpacTopAngleLow(1), "0.00") & " 2=" & Format(Mp.OpacTopAngleLow(2), "0.00") & vbCrLf
            ViewText = ViewText & "OpacBottomAngleHigh 0=" & Format(Mp.OpacBottomAngleHigh(0), "0.00") & " 1=" & Format(Mp.OpacBottomAngleHigh(1), "0.00") & " 2=" & Format(Mp.OpacBottomAngleHigh(2), "0.00") & vbCrLf
            ViewText = ViewText & "OpacBottomAngleLow 0=" & Format(Mp.OpacBottomAngleLow(0), "0.00") & " 1=" & Format(Mp.OpacBottomAngleLow(1), "0.00") & " 2=" & Format(Mp.OpacBottomAngleLow(2), "0.00") & vbCrLf
            ViewText = ViewText & "ReflexStart = " & Format(Mp.ReflexStart, "0.00") & " ReflexStop = " & Format(Mp.ReflexStop, "0.00")
        End If
        Return ViewText
    End Function


    ''' <summary>
    ''' The order matters. PrePaireSky must fill SkyView before Calculate reads it. The altitude
    ''' math in PrepairSolarCurves and Calculate uses the latitude cached by set_Lattitude, which
    ''' Run does not set.
    ''' </summary>
    Public Function Run() As String
        Dim S As String, Key As Int64 = 12
        S = PrepairSolarCurves(Key)
        If IsNumeric(S) = False Then
            MsgBox(S)
        End If
        Console.WriteLine("PrepairSolarCurves")
        S = PrePaireSky()
        If IsNumeric(S) = False Then
            MsgBox(S)
        End If
        Console.WriteLine("PrePaireSky")
        S = Calculate(12)
        If IsNumeric(S) = False Then
            MsgBox(S)
        End If
        Console.WriteLine("Calculate")
        Return S
    End Function
#End Region
#Region "AboutSetup Part"
    Public Function get_NrOfDetails(pVal As Integer) As Integer
        ' pVal is not read; the count comes from NrOfPoint.
        Return NrOfPoint
    End Function
    Public Function set_NrOfDetails(NewAntal As Integer) As Integer
        SetPartNr(NewAntal)
        Return NewAntal
    End Function
    'Sets the number Of parts in a day  =NrOfDetails
    Public Function SetPartNr(Index As Integer) As Integer
        ' No range check here. SetAllSky walks parts 0..NrOfPoint-1, and SetSkyPoint skips any
        ' index above 255.
        NrOfPoint = Index
        Return NrOfPoint
    End Function

#End Region
#Region "Setup Part"
    Public Function PrePaireSky() As String
        Try
            Dim Key As Int64
            ' On success Key holds SkyView(2,2) rounded to a whole number. If SetAllSky returns
            ' its error text, the conversion to Int64 throws and the Catch below returns the
            ' exception text instead.
            Key = SetAllSky()
            Return Key
        Catch ex As Exception
            Return "Error in SolarHorizont.PrePaireSky " & ex.ToString
        End Try
    End Function

    Public Function Calculate(Radius As Double) As Double
        Dim Key As Int64 = 0
        ' Radius only guards against negatives. Otherwise Calc1 always runs with key 1287.
        If Radius < 0 Then Return 0
        Calculate = Calc1(1287)
        Return Calculate
    End Function
    ''' <summary>
    ''' Clears the working arrays and sets LattitudeDeg to 59 without refreshing the cached sine and
    ''' cosine, so call set_Lattitude afterwards. SkyView is left at 0 (fully blocked) until
    ''' PrePaireSky refills it. MShadingFactors, SkyHight, Decla(9) and MPoint keep their values.
    ''' Returns 1 on success and 0 on an exception.
    ''' </summary>
    Public Function ResetSky() As Double
        Dim i1, i2, i3 As Integer
        Dim tValue As Double
        tValue = 0
        Try
            LattitudeDeg = 59
            JulianDay1 = 0  'Dagens nummer
            NrOfPoint = 0 'Antallet af delkurver der indeholder vinkel og solopvarmningskoeficienter=Details solar change
            myDeclination = 0
            i1 = 0
            Do While i1 <= 360
                i2 = 0
                Do While i2 <= 90
                    Diff(i1, i2) = 0
                    SkyView(i1, i2) = 0
                    i2 = i2 + 1
                Loop
                i1 = i1 + 1
            Loop
            myHourAngle = 0
            i1 = 0
            Do While i1 <= 8
                Decla(i1) = 0
                i1 = i1 + 1
            Loop

            ' Clears only kinds 1..2, directions 0..4 and seasons 0..2, the slots Calc1 fills.
            For i1 = 1 To 2
                For i2 = 0 To 4
                    For i3 = 0 To 2
                        TotalCounter(i1, i2, i3) = 0
                        ShadeCounter(i1, i2, i3) = 0
                    Next
                Next
            Next
            For i1 = 0 To 3600
                For i2 = 0 To 90
                    mHighAngle(i1, i2) = 0
                    mLowAngle(i1, i2) = 0
                Next
            Next
            For i1 = 0 To 255
                mAngleLow(i1) = 0                 'Vinkel for en solvindue flade  - Angle low
                mTopAngleLow(i1) = 0              'Vinkel for den øverste kant af solvindue flade  - Angle low
                mBottomAngleLow(i1) = 0           'Vinkel for den nederste  bagkant af solvindue flade- Angle low
                mAngleHigh(i1) = 0                'Vinkel for en solvindue flade  - Angle high
                mTopAngleHigh(i1) = 0             'Vinkel for den øverste kant af solvindue flade  - Angle high
                mBottomAngleHigh(i1) = 0          'Vinkel for den nederste  bagkant af solvindue flade- Angle high
                mOpacTopAngleLow(i1) = 0
                mOpacTopAngleHigh(i1) = 0
                mOpacBottomAngleLow(i1) = 0
                mOpacBottomAngleHigh(i1) = 0
                mAngleLowNzI(i1) = 0              'Vinkel for en solvindue flade
                mAngleLowNz(i1) = 0              'Vinkel for en solvindue flade
                mAngleHighNZ(i1) = 0              'Vinkel for en solvindue flade
                mAngleHighNZI(i1) = 0             'Vinkel for en solvindue flade
                mstartPoint(i1) = 0
                mStopPoint(i1) = 0
                mExtern(i1) = 0
                mSet(i1) = 0
            Next
            UseDLL = 1
            tValue = 1
        Catch ex As Exception
            tValue = 0
        End Try

        Return tValue
    End Function


    Public Function GetSkyView(Index1 As Int32, Index2 As Int32) As Double Implements IShadeHorizont.GetSkyView
        ' Out-of-range indices return 1, meaning open sky. Stored values are clamped to 0..1 on
        ' read only.
        If Index1 > 360 Then Return 1
        If Index1 < 0 Then Return 1
        If Index2 > 90 Then Return 1
        If Index2 < 0 Then Return 1
        GetSkyView = WitdhIn(1, 0, SkyView(Index1, Index2))
        Return GetSkyView
    End Function
    Public Function SetSkyView(Index1 As Int32, Index2 As Int32, value As Double) As Double Implements IShadeHorizont.SetSkyView
        Try
            ' Out-of-range indices are ignored but still return 1, the same as a successful write.
            ' The value is stored unclamped, and Calc1 reads it raw while GetSkyView clamps it.
            If Index1 > 360 Then Return 1
            If Index1 < 0 Then Return 1
            If Index2 > 90 Then Return 1
            If Index2 < 0 Then Return 1
            SkyView(Index1, Index2) = value
            Return 1
        Catch ex As Exception
            SetSkyView = 0
        End Try
        Return SetSkyView
        'This function set the SkyView for the points in air around the building
    End Function
    Public Function GetSolarFactors(Index1 As Int32, Index2 As Int32, Index3 As Int32) As Double Implements IShadeHorizont.GetSolarFactors
        GetSolarFactors = 70
        ' An invalid index returns a separate code per failed test (10, 20, 30, 40, 50, 60)
        ' instead of raising, so callers must check indices themselves. The initial 70 is always
        ' overwritten.
        If Index1 > 2 Then
            GetSolarFactors = 10
            Exit Function
        End If
        If Index1 < 0 Then
            GetSolarFactors = 20
            Exit Function
        End If
        If Index2 > 4 Then
            GetSolarFactors = 30
            Exit Function
        End If
        If Index2 < 0 Then
            GetSolarFactors = 40
            Exit Function
        End If
        If Index3 > 2 Then
            GetSolarFactors = 50
            Exit Function
        End If
        If Index3 < 0 Then
            GetSolarFactors = 60
            Exit Function
        End If
        GetSolarFactors = MShadingFactors(Index1, Index2, Index3)
    End Function

    Public Function GetSolarCurves(Index1 As Int32, Index2 As Int32) As Double Implements IShadeHorizont.GetSolarCurves
        ' Index1 picks a declination row (0..8 accepted) and Index2 a 0.1-hour time step (0..240).
        ' Out-of-range indices return codes 10 to 40.
        If Index1 > 8 Then Return 10
        If Index1 < 0 Then Return 20
        If Index2 > 240 Then Return 30
        If Index2 < 0 Then Return 40
        GetSolarCurves = SkyHight(Index1, Index2)
        Return GetSolarCurves
    End Function

#End Region

#Region "Onproperties_Lattitude"
    Public Function get_Lattitude() As Double
        Return LattitudeDeg
    End Function
    Public Function set_Lattitude(Value As Double) As Integer
        set_Lattitude = 1
        LattitudeDeg = Value
        ' Input is in degrees. The cosine and sine are cached here for CosZenith. Example: 59
        ' gives 1.0297 rad, cos 0.515, sin 0.857.
        Lattitude = LattitudeDeg / 180 * Pi 'Latitude for oplandet i radianer
        Cos_Latittude = Math.Cos(Lattitude)
        Sin_Latittude = Math.Sin(Lattitude)
        Return set_Lattitude
    End Function
#End Region
#Region "Calculate Part"
    Function Calc1(key As Int64) As Double
        'Key = 1287
        Dim AltitudeRad, AltitudeDeg, MAltitude, DiffPart As Double
        ' Walks every day 1..365 and every whole hour 0..23. It sums sun-weighted totals and the
        ' share SkyView leaves open, then SetShadingFactors turns them into factors. SkyView (from
        ' PrePaireSky) and the cached latitude must be set first. Returns 1, or 12 only when the
        ' key is not 1287 and UseDLL is 0.
        If key <> 1287 And UseDLL = 0 Then
            Return 12
        End If
        Dim PointValue As Integer
        Dim HourAngle As Double
        Dim JulianDay As Double
        Dim JulianDay2 As Double
        Dim JulianDay3 As Double
        Dim JDRunner2 As Double
        Dim SkyViewStep As Integer 'Degrees omkring huset den stepgameisk brugt 2,3,4 til at løbe hurtigere igenmen Det fucked up resultatet
        Dim WindowShare(10, 10) '8 vindues kurver
        Dim TimeDeg, GroundAngle, CosToGroundAngle, SineToGroundAngle As Double
        Dim W_Decline As Single
        Dim BestHourDeg As Integer
        Dim BestHourAngle, CosToGroundAngle8, SineToGroundAngle8, AngleHoriOver As Double
        Dim CumCosToGroundAngle, CosAltitude As Double
        Dim ElevationWeight As Single   'halvdelen til kanterne af hvert grad i SkyView
        Dim Index0x, Index1x, Index1, Index2, Index3, Index4 As Integer
        Dim CosSide, SineSide As Integer
        Dim SineAltitude As Double 'Den vinkel solen har skygget et punkt i et skyview
        Dim GroundTemp, RadiTemp, AzimuthHor As Integer
        Dim SeasonNr As Integer
        Dim LowTop, LowBottom, WrapLow, HighTop, HighBottom, DayPositive As Boolean

        Index1x = 1
        For Index0x = 0 To 2
            For Index2 = 0 To 4
                WindowShare(Index2, Index0x) = 0
            Next
            PointValue = 0
            ' Splits columns 1..3600 into 8 blocks of 450 (3600/450 = 8, loop 0..7). Each block
            ' adds to slot 0 and to two of slots 1..4, so each of those slots collects four blocks
            ' (1800 columns). Slot 1 gets blocks 2-5, slot 2 blocks 4-7, slot 3 blocks 0-3, and
            ' slot 4 blocks 0, 1, 6 and 7.
            For Index2 = 0 To 3600 / 450 - 1
                RadiTemp = PointValue + 1
                PointValue = PointValue + 450         'Ang Point ower the day
                Select Case Index2
                    Case 0, 1
                        GroundTemp = 4
                        AzimuthHor = 3
                    Case 2, 3
                        GroundTemp = 3
                        AzimuthHor = 1
                    Case 4, 5
                        GroundTemp = 1
                        AzimuthHor = 2
                    Case 6, 7
                        GroundTemp = 2
                        AzimuthHor = 4
                    Case Else
                        GroundTemp = 1
                        AzimuthHor = 1
                End Select
                For Index1 = RadiTemp To PointValue
                    ' Each column adds its high-minus-low span as a fraction of 90.
                    DiffPart = (mHighAngle(Index1, Index0x) - mLowAngle(Index1, Index0x)) / 90
                    WindowShare(0, Index0x) = WindowShare(0, Index0x) + DiffPart 'Afstanden mellem to sidevinduer
                    WindowShare(GroundTemp, Index0x) = WindowShare(GroundTemp, Index0x) + DiffPart
                    WindowShare(AzimuthHor, Index0x) = WindowShare(AzimuthHor, Index0x) + DiffPart
                Next Index1
            Next
            ' Slots 1..4 become 1 minus their sum over 3600. Slot 0 keeps the raw total.
            For Index2 = 1 To 4               'Decend
                WindowShare(Index2, Index0x) = 1 - (WindowShare(Index2, Index0x) / 3600)
            Next
        Next

        GroundAngle = 0               'GroundAnge to Viewe
        CosToGroundAngle = Math.Cos(GroundAngle)
        SineToGroundAngle = Math.Sin(GroundAngle)
        For Index1 = 0 To 2
            For Index2 = 0 To 4
                For Index0x = 0 To 2
                    TotalCounter(Index1, Index2, Index0x) = 0
                    ShadeCounter(Index1, Index2, Index0x) = 0
                Next
            Next
        Next
        JulianDay = 1   'Dagens nummer
        ' The season windows centre on the days of highest (MaxV) and lowest (MinV) noon sun
        ' that PrepairSolarCurves found.
        JulianDay2 = MaxV
        JulianDay3 = MinV

        For Index1 = 1 To 365 Step JulianDay 'Daglængten varierer fra 4 til 20 Timer
            LowTop = Index1 <= JulianDay3 + 18
            LowBottom = Index1 >= JulianDay3 - 17
            WrapLow = Index1 <= JulianDay3 + 18 - 365
            HighTop = Index1 <= JulianDay2 + 18
            HighBottom = Index1 >= JulianDay2 - 17
            DayPositive = Index1 > 0
            ' And binds tighter than Or here. SeasonNr is 2 for days from 17 before to 18 after
            ' JulianDay3 (a 36-day window), including the wrap past day 365. For example,
            ' JulianDay3 = 355 covers days 338..365 and 1..8. Otherwise it is 1 inside the same
            ' window around JulianDay2, else 0. Window 2 wins where the two overlap.
            If LowTop And LowBottom Or WrapLow And DayPositive Then
                SeasonNr = 2                           'This is the dorminant day that mirrored
            ElseIf Index1 <= JulianDay2 + 18 And Index1 >= JulianDay2 - 17 Then
                SeasonNr = 1
            Else
                SeasonNr = 0
            End If
            ' Declination in radians for this day.
            W_Decline = Func_Declination(Index1)   'Deklinationsvinklen for solen svinger mellem +- en vinkel for abledolen =23.45 grader
            TimeDeg = 1 'TimeStep afstanden mellem hver tidspunkt

            ' With a step of 1 the hours run 0..23; 23.75 only bounds the loop.
            For JDRunner2 = 0 To 23.75 Step TimeDeg 'Ur tal Under dagen

                ' Hour angle in degrees, negative before noon. Hour 9 gives -45 and SkyView column
                ' 135, and noon maps to column 180. Hours 0..23 map to columns 0..345.
                HourAngle = (JDRunner2 - 12) * 15
                BestHourDeg = CInt(HourAngle + 180)

                BestHourAngle = HourAngle / 180 * Pi
                AltitudeRad = Altitude(W_Decline, BestHourAngle) 'Solens Altitude som winkel i Radianer
                AltitudeDeg = AltitudeRad / Pi * 180
                MAltitude = Math.Max(0, AltitudeDeg)
                CosAltitude = Math.Cos(AltitudeRad)
                ' Equals sin(altitude), the weight of direct sun on a horizontal surface.
                SineAltitude = Math.Cos(Pi / 2 - AltitudeRad)
                SkyViewStep = 3
                ' Hours with the sun at or below the horizon add nothing to any total.
                If AltitudeRad > 0 Then
                    '' Ene stråling med vinget af SkyView der er 0 grader fra syd=Horizontal

                    TotalCounter(1, 0, SeasonNr) = TotalCounter(1, 0, SeasonNr) + SineAltitude
                    ' Row is the altitude floored to whole degrees and never below 0.
                    ' ShadeCounter/TotalCounter is then the sun-weighted open share at the sun's
                    ' cell.
                    ShadeCounter(1, 0, SeasonNr) = ShadeCounter(1, 0, SeasonNr) + SkyView(BestHourDeg, Int(MAltitude)) * SineAltitude
                    ''Vinkel til falde flade
                    For Index3 = -180 To 180 Step SkyViewStep ' GradientAngle hvert gradent for sig
                        For Index4 = 0 To 90 Step SkyViewStep
                            ' Sky cells are sampled every 3 degrees, weighted from 1 at the
                            ' horizon to 2 at the zenith, and scaled by this hour's sin(altitude).
                            ' A full circle is 121 azimuths by 31 elevations, with a weight sum of
                            ' 121*46.5 = 5626.5 per unit of sin(altitude).
                            ElevationWeight = 1 + Index4 / 90
                            '0 og 180 grader viser sydsiden
                            TotalCounter(2, 0, SeasonNr) = TotalCounter(2, 0, SeasonNr) + SineAltitude * ElevationWeight
                            ShadeCounter(2, 0, SeasonNr) = ShadeCounter(2, 0, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                        Next Index4
                    Next Index3
                    ' Slot 1 samples columns 90..270.
                    For Index3 = -90 To 90 Step SkyViewStep
                        For Index4 = 0 To 90 Step SkyViewStep
                            ElevationWeight = 1 + Index4 / 90
                            TotalCounter(2, 1, SeasonNr) = TotalCounter(2, 1, SeasonNr) + SineAltitude * ElevationWeight
                            ShadeCounter(2, 1, SeasonNr) = ShadeCounter(2, 1, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                        Next Index4
                    Next Index3
                    ' Slot 2 samples columns 0..180.
                    For Index3 = -180 To 0 Step SkyViewStep
                        For Index4 = 0 To 90 Step SkyViewStep
                            ElevationWeight = 1 + Index4 / 90
                            TotalCounter(2, 2, SeasonNr) = TotalCounter(2, 2, SeasonNr) + SineAltitude * ElevationWeight
                            ShadeCounter(2, 2, SeasonNr) = ShadeCounter(2, 2, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                        Next Index4
                    Next Index3
                    ' Slot 3 samples columns 180..360, here and again below; the repeat leaves its
                    ' ratio as it is.
                    For Index3 = 0 To 180 Step SkyViewStep
                        For Index4 = 0 To 90 Step SkyViewStep
                            ElevationWeight = 1 + Index4 / 90
                            TotalCounter(2, 3, SeasonNr) = TotalCounter(2, 3, SeasonNr) + SineAltitude * ElevationWeight
                            ShadeCounter(2, 3, SeasonNr) = ShadeCounter(2, 3, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                        Next Index4
                    Next Index3
                    ' Slot 4 samples columns 0..90 here and 270..360 below.
                    For Index3 = -180 To -90 Step SkyViewStep
                        For Index4 = 0 To 90 Step SkyViewStep
                            ElevationWeight = 1 + Index4 / 90
                            TotalCounter(2, 4, SeasonNr) = TotalCounter(2, 4, SeasonNr) + SineAltitude * ElevationWeight
                            ShadeCounter(2, 4, SeasonNr) = ShadeCounter(2, 4, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                        Next Index4
                    Next Index3
                    For Index3 = 0 To 180 Step SkyViewStep
                        For Index4 = 0 To 90 Step SkyViewStep
                            ElevationWeight = 1 + Index4 / 90
                            TotalCounter(2, 3, SeasonNr) = TotalCounter(2, 3, SeasonNr) + SineAltitude * ElevationWeight
                            ShadeCounter(2, 3, SeasonNr) = ShadeCounter(2, 3, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                        Next Index4
                    Next Index3
                    For Index3 = 90 To 180 Step SkyViewStep
                        For Index4 = 0 To 90 Step SkyViewStep
                            ElevationWeight = 1 + Index4 / 90
                            TotalCounter(2, 4, SeasonNr) = TotalCounter(2, 4, SeasonNr) + SineAltitude * ElevationWeight
                            ShadeCounter(2, 4, SeasonNr) = ShadeCounter(2, 4, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                        Next Index4
                    Next Index3

                    ' Splits the hour into two facade weights. The cos-side weight
                    ' |cos(BestHourDeg+90)| equals |sin(HourAngle)| and goes to slot 2 before noon
                    ' and slot 3 after. The sine-side weight |cos(HourAngle)| goes to slot 1
                    ' within 90 degrees of noon and to slot 4 beyond. Example: hour 4 (-120) adds
                    ' 0.866 to slot 2 and 0.5 to slot 4.
                    If HourAngle >= -180 And HourAngle < -90 Then
                        CosSide = 2
                        CosToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg + 90) / 180 * Pi))
                        SineSide = 4
                        SineToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg - 180) / 180 * Pi))
                    ElseIf HourAngle >= -90 And HourAngle < 0 Then
                        CosSide = 2
                        CosToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg + 90) / 180 * Pi))
                        SineSide = 1
                        SineToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg) / 180 * Pi))
                    ElseIf HourAngle >= 0 And HourAngle < 90 Then
                        CosSide = 3
                        CosToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg + 90) / 180 * Pi))
                        SineSide = 1
                        SineToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg) / 180 * Pi))
                    ElseIf HourAngle >= 90 And HourAngle <= 180 Then
                        CosSide = 3
                        CosToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg + 90) / 180 * Pi))
                        SineSide = 4
                        SineToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg - 180) / 180 * Pi))
                    Else
                        CosSide = 3
                        SineSide = 4
                    End If
                    AngleHoriOver = CosAltitude * CosToGroundAngle8
                    CumCosToGroundAngle = CosAltitude * SineToGroundAngle8
                    If AltitudeRad > 0 Then
                        ''For lodret vægge
                        If CosSide > 0 Then
                            ' Facade weights use the same sky cell as the horizontal total: the
                            ' sun's column at the floored altitude.
                            TotalCounter(1, CosSide, SeasonNr) = TotalCounter(1, CosSide, SeasonNr) + CosToGroundAngle8
                            ShadeCounter(1, CosSide, SeasonNr) = ShadeCounter(1, CosSide, SeasonNr) + CosToGroundAngle8 * SkyView(BestHourDeg, Int(MAltitude))
                        End If
                        If SineSide > 0 Then
                            TotalCounter(1, SineSide, SeasonNr) = TotalCounter(1, SineSide, SeasonNr) + SineToGroundAngle8
                            ShadeCounter(1, SineSide, SeasonNr) = ShadeCounter(1, SineSide, SeasonNr) + SineToGroundAngle8 * SkyView(BestHourDeg, Int(MAltitude))
                        End If
                    End If
                End If
            Next JDRunner2
        Next Index1

        ' Must follow the loops, because it converts the totals just summed into MShadingFactors.
        SetShadingFactors()

        Calc1 = 1
    End Function
    Private Function Calc1x(key As Int64) As String
        Dim AltitudeRad, AltitudeDeg, MAltitude, DiffPart As Double
        Try
            Dim T1 As Integer = DateTimeOffset.UtcNow.Millisecond
            Dim T2 As Integer = DateTimeOffset.UtcNow.Second

            If key <> 1287 And UseDLL = 0 Then
                Return "Wrong key!"
            End If
            Dim PointValue As Integer
            Dim HourAngle As Double
            Dim JulianDay As Double
            Dim JulianDay2 As Double
            Dim JDRunner2 As Double
            Dim SkyViewStep As Integer
            Dim TimeDeg, GroundAngle, CosToGroundAngle, SineToGroundAngle As Double
            Dim BestHourDeg As Integer
            Dim BestHourAngle, CosToGroundAngle8, SineToGroundAngle8, AngleHoriOver As Double
            Dim CumCosToGroundAngle, CosAltitude As Double
            Dim SumTime As Double
            Dim ElevationWeight As Double   'halvdelen til kanterne af hvert grad i SkyView
            Dim Index0x, Index1, Index2, Index3, Index4 As Integer
            Dim CosSide, SineSide As Integer
            Dim SineAltitude As Double 'Den vinkel solen har skygget et punkt i et skyview
            Dim GroundTemp, RadiTemp, AzimuthHor As Integer
            Dim SeasonNr As Integer
            Dim MinTop, MinBottom, MaxTop, MaxBottom As Double
            Dim Check1, Check2, Check3, Check4, LowRange, WrapRange, WinterDay, SummerDay As Boolean
            Dim FirstTime, LastTime As Single

            JulianDay1 = 1 'Dagens nummer
            For Index0x = 0 To 2
                For Index2 = 0 To 4
                    Diff(Index2, Index0x) = 0
                    PointValue = 0
                Next
                For Index2 = 0 To 3600 / 450 - 1
                    RadiTemp = PointValue + 1
                    PointValue = PointValue + 450         'Ang Point ower the day
                    Select Case Index2
                        Case 0, 1
                            GroundTemp = 4
                            AzimuthHor = 3
                        Case 2, 3
                            GroundTemp = 3
                            AzimuthHor = 1
                        Case 4, 5
                            GroundTemp = 1
                            AzimuthHor = 2
                        Case 6, 7
                            GroundTemp = 2
                            AzimuthHor = 4
                        Case Else
                            GroundTemp = 1
                            AzimuthHor = 1
                    End Select
                Next
                For Index1 = RadiTemp To PointValue
                    DiffPart = (mHighAngle(Index1, Index0x) - mLowAngle(Index1, Index0x)) / 90
                    Diff(0, Index0x) = Diff(0, Index0x) + DiffPart 'Afstanden mellem to sidevinduer
                    Diff(GroundTemp, Index0x) = Diff(GroundTemp, Index0x) + DiffPart
                    Diff(AzimuthHor, Index0x) = Diff(AzimuthHor, Index0x) + DiffPart
                Next Index1
                For Index2 = 1 To 4               'Decend
                    Diff(Index2, Index0x) = 1 - Diff(Index2, Index0x) / 3600
                Next
            Next

            GroundAngle = 0               'GroundAnge to Viewe
            CosToGroundAngle = Math.Cos(GroundAngle)
            SineToGroundAngle = Math.Sin(GroundAngle)
            For Index1 = 0 To 2
                For Index2 = 0 To 4
                    For Index0x = 0 To 2
                        TotalCounter(Index1, Index2, Index0x) = 0
                        ShadeCounter(Index1, Index2, Index0x) = 0
                    Next
                Next
            Next
            JulianDay = 1   'Dagens nummer
            SumTime = 0
            MinTop = 0
            MinBottom = 0
            MaxTop = 0
            MaxBottom = 0

            For Index1 = 1 To 365 Step JulianDay 'Daglængten varierer fra 4 til 20 Timer
                MinTop = MinV + 18
                MinBottom = MinV - 17
                Check1 = Index1 <= MinTop
                Check2 = Index1 >= MinBottom
                Check3 = Index1 <= MinTop - 365
                Check4 = Index1 > 0
                LowRange = Check1 And Check2
                WrapRange = Check3 And Check4
                WinterDay = LowRange Or WrapRange
                MaxTop = MaxV + 18
                MaxBottom = MaxV - 17
                Check3 = Index1 <= MaxTop
                Check4 = Index1 >= MaxBottom
                SummerDay = Check3 And Check4
                If WinterDay Then
                    SeasonNr = 2                           'This is the dorminant day that mirrored
                ElseIf SummerDay Then
                    SeasonNr = 1
                Else
                    SeasonNr = 0
                End If
                JulianDay2 = Index1
                Decl1 = Func_Declination(JulianDay2)   'Deklinationsvinklen for solen svinger mellem +- en vinkel for abledolen =23.45 grader
                TimeDeg = 1 'TimeStep afstanden mellem hver tidspunkt

                For JDRunner2 = 0 To 23.75 Step TimeDeg 'Ur tal Under dagen

                    HourAngle = (JDRunner2 - 12) * 15
                    BestHourDeg = CInt(HourAngle + 180)

                    BestHourAngle = HourAngle / 180 * Pi
                    AltitudeRad = Altitude(Decl1, BestHourAngle) 'Solens Altitude som winkel i Radianer
                    AltitudeDeg = AltitudeRad / Pi * 180
                    MAltitude = Math.Max(0, AltitudeDeg)
                    CosAltitude = Math.Cos(AltitudeRad)
                    SineAltitude = Math.Cos(Pi / 2 - AltitudeRad)
                    SkyViewStep = 3
                    If AltitudeRad > 0 Then
                        '' Ene stråling med vinget af SkyView der er 0 grader fra syd=Horizontal

                        TotalCounter(1, 0, SeasonNr) = TotalCounter(1, 0, SeasonNr) + SineAltitude
                        ShadeCounter(1, 0, SeasonNr) = ShadeCounter(1, 0, SeasonNr) + SkyView(BestHourDeg, CInt(MAltitude)) * SineAltitude
                        ''Vinkel til falde flade
                        For Index3 = -180 To 180 Step SkyViewStep ' GradientAngle hvert gradent for sig
                            For Index4 = 0 To 90 Step SkyViewStep
                                ElevationWeight = 1 + Index4 / 90
                                '0 og 180 grader viser sydsiden
                                TotalCounter(2, 0, SeasonNr) = TotalCounter(2, 0, SeasonNr) + SineAltitude * ElevationWeight
                                ShadeCounter(2, 0, SeasonNr) = ShadeCounter(2, 0, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                            Next Index4
                        Next Index3
                        For Index3 = -90 To 90 Step SkyViewStep
                            For Index4 = 0 To 90 Step SkyViewStep
                                ElevationWeight = 1 + Index4 / 90
                                TotalCounter(2, 1, SeasonNr) = TotalCounter(2, 1, SeasonNr) + SineAltitude * ElevationWeight
                                ShadeCounter(2, 1, SeasonNr) = ShadeCounter(2, 1, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                            Next Index4
                        Next Index3
                        For Index3 = -180 To 0 Step SkyViewStep
                            For Index4 = 0 To 90 Step SkyViewStep
                                ElevationWeight = 1 + Index4 / 90
                                TotalCounter(2, 2, SeasonNr) = TotalCounter(2, 2, SeasonNr) + SineAltitude * ElevationWeight
                                ShadeCounter(2, 2, SeasonNr) = ShadeCounter(2, 2, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                            Next Index4
                        Next Index3
                        For Index3 = 0 To 180 Step SkyViewStep
                            For Index4 = 0 To 90 Step SkyViewStep
                                ElevationWeight = 1 + Index4 / 90
                                TotalCounter(2, 3, SeasonNr) = TotalCounter(2, 3, SeasonNr) + SineAltitude * ElevationWeight
                                ShadeCounter(2, 3, SeasonNr) = ShadeCounter(2, 3, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                            Next Index4
                        Next Index3
                        For Index3 = -180 To -90 Step SkyViewStep
                            For Index4 = 0 To 90 Step SkyViewStep
                                ElevationWeight = 1 + Index4 / 90
                                TotalCounter(2, 4, SeasonNr) = TotalCounter(2, 4, SeasonNr) + SineAltitude * ElevationWeight
                                ShadeCounter(2, 4, SeasonNr) = ShadeCounter(2, 4, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                            Next Index4
                        Next Index3
                        For Index3 = 0 To 180 Step SkyViewStep
                            For Index4 = 0 To 90 Step SkyViewStep
                                ElevationWeight = 1 + Index4 / 90
                                TotalCounter(2, 3, SeasonNr) = TotalCounter(2, 3, SeasonNr) + SineAltitude * ElevationWeight
                                ShadeCounter(2, 3, SeasonNr) = ShadeCounter(2, 3, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                            Next Index4
                        Next Index3
                        For Index3 = 90 To 180 Step SkyViewStep
                            For Index4 = 0 To 90 Step SkyViewStep
                                ElevationWeight = 1 + Index4 / 90
                                TotalCounter(2, 4, SeasonNr) = TotalCounter(2, 4, SeasonNr) + SineAltitude * ElevationWeight
                                ShadeCounter(2, 4, SeasonNr) = ShadeCounter(2, 4, SeasonNr) + SkyView(Index3 + 180, Index4) * ElevationWeight * SineAltitude
                            Next Index4
                        Next Index3

                        If HourAngle >= -180 And HourAngle < -90 Then
                            CosSide = 2
                            CosToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg + 90) / 180 * Pi))
                            SineSide = 4
                            SineToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg - 180) / 180 * Pi))
                        ElseIf HourAngle >= -90 And HourAngle < 0 Then
                            CosSide = 2
                            CosToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg + 90) / 180 * Pi))
                            SineSide = 1
                            SineToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg) / 180 * Pi))
                        ElseIf HourAngle >= 0 And HourAngle < 90 Then
                            CosSide = 3
                            CosToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg + 90) / 180 * Pi))
                            SineSide = 1
                            SineToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg) / 180 * Pi))
                        ElseIf HourAngle >= 90 And HourAngle <= 180 Then
                            CosSide = 3
                            CosToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg + 90) / 180 * Pi))
                            SineSide = 4
                            SineToGroundAngle8 = Math.Abs(Math.Cos((BestHourDeg - 180) / 180 * Pi))
                        Else
                            CosSide = 3
                            SineSide = 4
                        End If

                        AngleHoriOver = CosAltitude * CosToGroundAngle8
                        CumCosToGroundAngle = CosAltitude * SineToGroundAngle8

                        If CosSide > 0 Then
                            TotalCounter(1, CosSide, SeasonNr) = TotalCounter(1, CosSide, SeasonNr) + CosToGroundAngle8
                            ShadeCounter(1, CosSide, SeasonNr) = ShadeCounter(1, CosSide, SeasonNr) + CosToGroundAngle8 * SkyView(BestHourDeg, CInt(MAltitude))
                        End If

                        If SineSide > 0 Then
                            TotalCounter(1, SineSide, SeasonNr) = TotalCounter(1, SineSide, SeasonNr) + SineToGroundAngle8
                            ShadeCounter(1, SineSide, SeasonNr) = ShadeCounter(1, SineSide, SeasonNr) + SineToGroundAngle8 * SkyView(BestHourDeg, CInt(MAltitude))
                        End If
                    End If
                Next JDRunner2
            Next Index1
            SetShadingFactors()

            Dim T3 As Integer = DateTimeOffset.UtcNow.Millisecond
            Dim T4 As Integer = DateTimeOffset.UtcNow.Second
            If T4 < T2 Then
                FirstTime = T2 * 1000 + T1
                LastTime = (60 + T4) * 1000 + T3
            Else
                FirstTime = T2 * 1000 + T1
                LastTime = T4 * 1000 + T3
            End If
            Return CLng(LastTime - FirstTime)
        Catch ex As Exception
            Return "error in ShadeHorizont.Calc1 " & ex.ToString
        End Try
    End Function


    Private Function Func_Declination(JulianDay As Double) As Double
        Dim DeclinationDeg As Double
        Dim DayAngle As Double
        ' Declination is 23.45 * sin(360*(284+n)/365) degrees, returned in radians. Day 172 gives
        ' about +23.45 and day 355 about -23.45.
        DayAngle = RadiansOf(360 * (284 + JulianDay) / 365)
        DeclinationDeg = 23.45 * Math.Sin(DayAngle)
        Func_Declination = RadiansOf(DeclinationDeg)
    End Function
    ''' <summary>
    ''' Returns the sine of solar altitude (cosine of zenith) for a declination and hour angle in
    ''' radians, using the latitude cached by set_Lattitude. As a side effect it overwrites
    ''' Sin_Declination, Cos_Declination and Cos_HourAngle.
    ''' </summary>
    Private Function CosZenith(Declinatio As Double, HourAngl As Double) As Double
        Sin_Declination = Math.Sin(Declinatio) 'the Sun are on the north only in the summer
        Cos_Declination = Math.Cos(Declinatio) ' The same all the year
        Cos_HourAngle = Math.Cos(HourAngl)
        ' cos of solar Altitude  
        CosZenith = Cos_Latittude * Cos_Declination * Cos_HourAngle + Sin_Declination * Sin_Latittude
    End Function
    Private Function RoundDown(ByVal variable) As Integer
        Return Int(variable)
    End Function

    Private Function IntLow(ByVal variable As Double) As Integer
        ' Rounds down as Int(x): 2.3 gives 2, -2.3 gives -3, and whole numbers are unchanged.
        Return RoundDown(variable)
    End Function
    Private Function Altitude(ByVal Declinatio As Double, ByVal HourAngl As Double) As Double
        ' Result is in radians and negative when the sun is below the horizon.
        Altitude = Math.Asin(CosZenith(Declinatio, HourAngl))
        Return Altitude
    End Function
    Private Function AltitudeSpec(Decl As Double, Time As Double) As Double

        Dim danglx1, danglx2, timeAngle As Double
        ' The hour angle is symmetric around noon, so Time 15 and Time 9 both give 45 degrees. The
        ' result is clamped to 0..90.
        timeAngle = Math.Abs(Time - 12) * 15 ' 180 = winkle til måling af woinkle given i 24 timer fra 0-24
        danglx2 = timeAngle * Pi / 180
        danglx1 = Altitude(Decl, danglx2) / Pi * 180  'Winkle Der er afstand til horizont
        Return WitdhIn(90, 0, danglx1)
    End Function


#Region "Create Element Sky and Ground"
    '========================================================================
    'Oprettelses afdelingen kopiser alle løkker og funktioner for at beregne Altitude og Deklination
    'Oprettelsen af forslag til indspilning foreslås at i første omgang at der koepieres ind.
    'Skal understøttes af julian dage og deklinations vinkel. Altitude og kontanter dagligt.
    'En klynge af 4 vinges lange værdier  anvendes til at tage julian datoen 0,0.25,0.5,0.75,1 og hold sig til halvåret
    'Og derefter kører med den gren. Spejlingen holdes ude af dette (Det er uden dette med at ramme flere kommastederne
    'Som indledes med en forskydning af alle vinkler med forskatsen  960 og "Rest of division" så der ikke mangler cifre til at genskabe
    'Halv året
    'Retningerne vægtes efter at være beregnet til en solvindue i syd, sydvest og syd øst.
    '========================================================================
    ' Shadekvist methode af kurver og flader
    Private Function HighAngle(ByVal Index1 As Integer, Index2 As Integer) As Double
        ' Out-of-range indices return 1.
        If Index1 > 360 * 10 Then Return 1
        If Index1 < 0 Then Return 1
        If Index2 > 90 Then Return 1
        If Index2 < 0 Then Return 1
        HighAngle = mHighAngle(Index1, Index2)
        Return HighAngle
    End Function
    Private Function LowAngle(ByVal Index1 As Integer, Index2 As Integer) As Double
        If Index1 > 360 * 10 Then Return 1
        If Index1 < 0 Then Return 1
        If Index2 > 90 Then Return 1
        If Index2 < 0 Then Return 1
        LowAngle = mLowAngle(Index1, Index2)
        Return LowAngle
    End Function

    Private Function DegreeOf(ByVal Radians As Double) As Double
        DegreeOf = Radians / Pi * 180
        Return DegreeOf
    End Function

    Private Function RadiansOf(ByVal Degrees As Double) As Double
        RadiansOf = Degrees * Pi / 180
        Return RadiansOf
    End Function
    Private Function WitdhIn(maxv As Double, minv As Double, value As Double) As Double
        ' Argument order is max, min, value. Returns min below the range and max above it.
        If value < minv Then Return minv
        If value > maxv Then Return maxv
        WitdhIn = value
        Return WitdhIn
    End Function
    'Deklination = Inclination= Hældning af lysets indfaldsvinkel af lys mellem -23.45- + 23.45
    'GetDeklination of the first index 0
    Private Function GetDeclination(Index As Integer) As Double
        ' -1 and -2 return Decl1 and Decl2, and 0..8 return Decla. Anything else, including 9,
        ' returns 1.
        If Index > 8 Then Return 1
        If Index < -2 Then Return 1
        If Index = -1 Then Return Decl1
        If Index = -2 Then Return Decl2
        GetDeclination = Decla(Index)
    End Function

    Private Function arcsin(ByVal Value As Double) As Double
        Select Case Value
            ' Value 1 is caught first because 1 - Value*Value would be 0. -1 falls through to the
            ' formula, where division by zero gives -Infinity and Atan returns -Pi/2. Values
            ' beyond ±1 clamp to ±Pi/2.
            Case 1
                arcsin = Pi / 2
            Case Is > 1
                arcsin = Pi / 2
            Case Is < -1
                arcsin = -Pi / 2
            Case Else
                arcsin = Math.Atan(Value / Math.Sqrt(-Value * Value + 1))
        End Select
        Return arcsin
    End Function

    Private Function NoNegAngle(ByVal InAngle As Double, ByVal MinV As Double, MaxV As Double) As Double
        Dim Temp As Double = InAngle
        ' Wraps by whole turns of 360. With 0..360 as used here, 380 becomes 20, -10 becomes 350,
        ' and both 0 and 360 stay as they are.
        If Temp > MaxV Then
            Do
                Temp = Temp - 360
                If Temp <= MaxV Then Exit Do
            Loop
        End If
        If Temp < MinV Then
            Do
                Temp = Temp + 360
                If Temp >= MinV Then Exit Do
            Loop
        End If
        NoNegAngle = Temp
        Return NoNegAngle
    End Function
    Private Sub SetShadingFactors()
        Dim TempTotalv, TempShadev As Double
        Dim SkyWeight As Double

        ' Kind 1 is the direct factor: all-year in slot 0 and per season in slots 1 and 2. A
        ' season without sun samples takes the all-year value, and no samples at all gives 1.
        ' Counter season 0 (days outside both windows) only enters the all-year sum.
        For Index2 = 0 To 4           'winterwinkel
            TempTotalv = TotalCounter(1, Index2, 0) + TotalCounter(1, Index2, 1) + TotalCounter(1, Index2, 2)
            TempShadev = ShadeCounter(1, Index2, 0) + ShadeCounter(1, Index2, 1) + ShadeCounter(1, Index2, 2)
            If TempTotalv > 0 Then MShadingFactors(1, Index2, 0) = TempShadev / TempTotalv Else MShadingFactors(1, Index2, 0) = 1
            If TotalCounter(1, Index2, 1) > 0 Then MShadingFactors(1, Index2, 1) = ShadeCounter(1, Index2, 1) / TotalCounter(1, Index2, 1) Else MShadingFactors(1, Index2, 1) = MShadingFactors(1, Index2, 0)
            If TotalCounter(1, Index2, 2) > 0 Then MShadingFactors(1, Index2, 2) = ShadeCounter(1, Index2, 2) / TotalCounter(1, Index2, 2) Else MShadingFactors(1, Index2, 2) = MShadingFactors(1, Index2, 0)
            ' Kind 2 blends 0.8 of the sky ratio with 0.2 of the same season's direct factor; sky
            ' 0.5 and direct 0.9 give 0.58. Kind 1 must be written first in each pass because kind
            ' 2 reads it.
            SkyWeight = 0.8
            TempTotalv = TotalCounter(2, Index2, 0) + TotalCounter(2, Index2, 1) + TotalCounter(2, Index2, 2)
            TempShadev = ShadeCounter(2, Index2, 0) + ShadeCounter(2, Index2, 1) + ShadeCounter(2, Index2, 2)
            If TempTotalv > 0 Then MShadingFactors(2, Index2, 0) = (TempShadev / TempTotalv * SkyWeight) + MShadingFactors(1, Index2, 0) * (1 - SkyWeight) Else MShadingFactors(2, Index2, 0) = 1
            If TotalCounter(2, Index2, 1) > 0 Then MShadingFactors(2, Index2, 1) = (ShadeCounter(2, Index2, 1) / TotalCounter(2, Index2, 1) * SkyWeight) + MShadingFactors(1, Index2, 1) * (1 - SkyWeight) Else MShadingFactors(2, Index2, 1) = MShadingFactors(2, Index2, 0)
            If TotalCounter(2, Index2, 2) > 0 Then MShadingFactors(2, Index2, 2) = (ShadeCounter(2, Index2, 2) / TotalCounter(2, Index2, 2) * SkyWeight) + MShadingFactors(1, Index2, 2) * (1 - SkyWeight) Else MShadingFactors(2, Index2, 2) = MShadingFactors(2, Index2, 0)
        Next
    End Sub

    Private Function SetPartSimp(Index As Integer, Angle As Double) As Integer
        ' Full-circle band from the ground up to Angle. Azimuth -180..180 maps to columns 0..360,
        ' and opacity fades from 1 at the bottom to 0 at the top edge.
        If Index < 0 Or Index > 255 Then Return 0
        mAngleLow(Index) = -180             'Vinkel for en solvindue flade
        mTopAngleLow(Index) = WitdhIn(90, 0, Angle)
        mBottomAngleLow(Index) = 0
        mAngleHigh(Index) = 180             'Vinkel for en solvindue flade
        mTopAngleHigh(Index) = mTopAngleLow(Index)
        mBottomAngleHigh(Index) = 0
        mOpacTopAngleLow(Index) = 0
        mOpacTopAngleHigh(Index) = 0
        mOpacBottomAngleLow(Index) = 1
        mOpacBottomAngleHigh(Index) = 1
        mstartPoint(Index) = 0
        mStopPoint(Index) = 0
        mExtern(Index) = 0
        mAngleLowNz(Index) = NoNegAngle(mAngleLow(Index) + 180, 0, 360) 'Vinkel for en solvindue flade
        mAngleLowNzI(Index) = Int(mAngleLowNz(Index)) 'Vinkel for en solvindue flade
        mAngleHighNZ(Index) = NoNegAngle(mAngleHigh(Index) + 180, 0, 360) 'Vinkel for en solvindue flade
        mAngleHighNZI(Index) = Int(mAngleHighNZ(Index)) 'Vinkel for en solvindue flade
        mSet(Index) = 1
        Return 1
    End Function

    ''' <summary>
    ''' Stores one obstruction. Azimuths are clamped to -180..180, elevations to 0..90 and opacities
    ''' to 0..1. Nothing reaches SkyView until SetAllSky runs.
    ''' </summary>
    Private Function SetPart(Index As Integer, AngleLow As Double, TopAngleLow As Double, BottomAngleLow As Double,
                                                AngleHigh As Double, TopAngleHigh As Double, BottomAngleHigh As Double,
                                                OpacTopAngleLow As Double, OpacTopAngleHigh As Double,
                                                OpacBottomAngleLow As Double, OpacBottomAngleHigh As Double) As Double
        '===*********************************************************************************************************************************
        '' When areas are set their openings are used to calculate the shading area by the process partKeyd,
        ' Open directions are only North, East, South and West. with a direction in the horizon
        '=******************************************************************
        'Page list and senfe elements part
        'This program are not use any thing with mouse position or widows. It is only to make the basic elements
        '========================================================================
        'Oprettelses afdelingen kopiser alle løkker og funktioner for at beregne Altitude og Deklination
        'Oprettelsen af forslag til indspilning foreslås at i første omgang at der koepieres ind.
        'Skal understøttes af julian dage og deklinations vinkel. Altitude og kontanter dagligt.
        'En klynge af 4 vinges lange værdier  anvendes til at tage julian datoen 0,0.25,0.5,0.75,1 og hold sig til halvåret
        'Og derefter kører med den gren. Spejlingen holdes ude af dette (Det er uden dette med at ramme flere kommastederne
        'Som indledes med en forskydning af alle vinkler med forskatsen  960 og "Rest of division" så der ikke mangler cifre til at genskabe
        'Halv året
        'Retningerne vægtes efter at være beregnet til en solvindue i syd, sydvest og syd øst.
        '========================================================================
        If Index < 0 And Index > 255 Then Return 0
        mAngleLow(Index) = WitdhIn(180, -180, AngleLow)
        mTopAngleLow(Index) = WitdhIn(90, 0, TopAngleLow)
        mBottomAngleLow(Index) = WitdhIn(90, 0, BottomAngleLow)
        mAngleHigh(Index) = WitdhIn(180, -180, AngleHigh)
        mTopAngleHigh(Index) = WitdhIn(90, 0, TopAngleHigh)
        mBottomAngleHigh(Index) = WitdhIn(90, 0, BottomAngleHigh)
        mOpacTopAngleLow(Index) = WitdhIn(1, 0, OpacTopAngleLow)
        mOpacTopAngleHigh(Index) = WitdhIn(1, 0, OpacTopAngleHigh)
        mOpacBottomAngleLow(Index) = WitdhIn(1, 0, OpacBottomAngleLow)
        mOpacBottomAngleHigh(Index) = WitdhIn(1, 0, OpacBottomAngleHigh)
        mstartPoint(Index) = 0
        mStopPoint(Index) = 0
        mExtern(Index) = 0
        ' Column position comes from the argument as passed: add 180, then wrap into 0..360. So
        ' -45.5 gives 134.5, and integer column 134.
        mAngleLowNz(Index) = NoNegAngle(AngleLow + 180, 0, 360) 'Vinkel for en solvindue flade
        mAngleLowNzI(Index) = Int(mAngleLowNz(Index)) 'Vinkel for en solvindue flade
        mAngleHighNZ(Index) = NoNegAngle(AngleHigh + 180, 0, 360) 'Vinkel for en solvindue flade
        mAngleHighNZI(Index) = Int(mAngleHighNZ(Index)) 'Vinkel for en solvindue flade
        mSet(Index) = 1
        Return 1
    End Function


    ''' <summary>
    ''' Sets only the low edge; the high edge keeps whatever an earlier call stored.
    ''' </summary>
    Private Function SetPartA(Index As Integer, AngleLow As Double, TopAngleLow As Double, BottomAngleLow As Double) As Integer
        '===*********************************************************************************************************************************
        '' When areas are set their openings are used to calculate the shading area by the process partKeyd,
        ' Open directions are only North, East, South and West. with a direction in the horizon
        '=******************************************************************
        'Page list and senfe elements part
        'This program are not use any thing with mouse position or widows. It is only to make the basic elements
        '========================================================================
        'Oprettelses afdelingen kopiser alle løkker og funktioner for at beregne Altitude og Deklination
        'Oprettelsen af forslag til indspilning foreslås at i første omgang at der koepieres ind.
        'Skal understøttes af julian dage og deklinations vinkel. Altitude og kontanter dagligt.
        'En klynge af 4 vinges lange værdier  anvendes til at tage julian datoen 0,0.25,0.5,0.75,1 og hold sig til halvåret
        'Og derefter kører med den gren. Spejlingen holdes ude af dette (Det er uden dette med at ramme flere kommastederne
        'Som indledes med en forskydning af alle vinkler med forskatsen  960 og "Rest of division" så der ikke mangler cifre til at genskabe
        'Halv året
        'Retningerne vægtes efter at være beregnet til en solvindue i syd, sydvest og syd øst.
        '========================================================================
        If Index < 0 And Index > 255 Then Return 0
        mAngleLow(Index) = WitdhIn(180, -180, AngleLow)
        mTopAngleLow(Index) = WitdhIn(90, 0, TopAngleLow)
        mBottomAngleLow(Index) = WitdhIn(90, 0, BottomAngleLow)
        mstartPoint(Index) = 0
        mStopPoint(Index) = 0
        mExtern(Index) = 0
        mAngleLowNz(Index) = NoNegAngle(AngleLow + 180, 0, 360) 'Vinkel for en solvindue flade
        mAngleLowNzI(Index) = Int(mAngleLowNz(Index)) 'Vinkel for en solvindue flade
        mSet(Index) = 1
        Return 1
    End Function

    ''' <summary>
    ''' Sets only the high edge. Indexa is rounded to a whole index by CInt, so 2.5 gives 2.
    ''' </summary>
    Private Function SetPart_AngleHigh(Indexa As Double, AngleHigh As Double) As Double
        '===*********************************************************************************************************************************
        '' When areas are set their openings are used to calculate the shading area by the process partKeyd,
        ' Open directions are only North, East, South and West. with a direction in the horizon
        '=******************************************************************
        'Page list and senfe elements part
        'This program are not use any thing with mouse position or widows. It is only to make the basic elements
        '========================================================================
        'Oprettelses afdelingen kopiser alle løkker og funktioner for at beregne Altitude og Deklination
        'Oprettelsen af forslag til indspilning foreslås at i første omgang at der koepieres ind.
        'Skal understøttes af julian dage og deklinations vinkel. Altitude og kontanter dagligt.
        'En klynge af 4 vinges lange værdier  anvendes til at tage julian datoen 0,0.25,0.5,0.75,1 og hold sig til halvåret
        'Og derefter kører med den gren. Spejlingen holdes ude af dette (Det er uden dette med at ramme flere kommastederne
        'Som indledes med en forskydning af alle vinkler med forskatsen  960 og "Rest of division" så der ikke mangler cifre til at genskabe
        'Halv året
        'Retningerne vægtes efter at være beregnet til en solvindue i syd, sydvest og syd øst.
        '========================================================================
        Dim Index As Integer = CInt(Indexa)
        If Index < 0 And Index > 255 Then Return 0
        mAngleHigh(Index) = WitdhIn(180, -180, AngleHigh)
        mstartPoint(Index) = 0
        mStopPoint(Index) = 0
        mExtern(Index) = 0

        mAngleHighNZ(Index) = NoNegAngle(AngleHigh + 180, 0, 360) 'Vinkel for en solvindue flade
        mAngleHighNZI(Index) = Int(mAngleHighNZ(Index)) 'Vinkel for en solvindue flade
        mSet(Index) = 1
        Return 1
    End Function
    '============================================================================================
    'Rullelinjen for en armfloden vinkelkurver og vandret bestemmelse af skylinjen
    Private Function SetSkyPoint(Index As Integer) As Integer
        ' Projects part Index onto the SkyView columns from its low to its high azimuth. A
        ' fractional end column is applied with its covered fraction as weight, and whole columns
        ' in between with weight 1 at their centre. Example: low 10.3 and high 20.6 give column 10
        ' at 0.7, column 20 at 0.6, and columns 11..19 in full. A part whose ends share a whole
        ' column changes nothing and returns 1. Returns 0 when no whole column lies between the
        ' ends.
        Dim Temp As Double
        Dim NewTemp As Integer, tPart As Double
        Dim mFirstVref As Double
        Dim FirstV As Double
        Dim tIndex As Integer
        If Index < 0 Or Index > 255 Then Return 0

        If mAngleLowNzI(Index) <> mAngleHighNZI(Index) Then 'Two points between low and high There are an empty
            'Begin and flm values + 1

            If mAngleLowNzI(Index) < mAngleLowNz(Index) Then
                tPart = 1.0 - mAngleLowNz(Index) + mAngleLowNzI(Index)
                Temp = (mAngleLowNz(Index) + mAngleLowNzI(Index)) / 2
                NewTemp = SetSkyLine(Index, mAngleLowNzI(Index), Temp, tPart)
                mFirstVref = mAngleLowNzI(Index) + 1
            Else
                mFirstVref = mAngleLowNzI(Index)
            End If

            If mAngleHighNZI(Index) < mAngleHighNZ(Index) Then
                tPart = mAngleHighNZ(Index) - mAngleHighNZI(Index)
                Temp = (mAngleHighNZ(Index) + mAngleHighNZI(Index)) / 2
                NewTemp = SetSkyLine(Index, mAngleHighNZI(Index), Temp, tPart)
                FirstV = mAngleHighNZI(Index) - 1
            Else
                FirstV = mAngleHighNZI(Index)
            End If
            If mFirstVref <= FirstV Then
                For tIndex = mFirstVref To FirstV
                    NewTemp = SetSkyLine(Index, tIndex, tIndex + 0.5, 1)
                Next
                Return 1
            Else
                Return 0
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Linear interpolation of Y at X, clamped to YLow below XLow and YHigh above XHigh; a
    ''' zero-width span gives the mean. Cases are tested in order, so with XLow above XHigh any X
    ''' not below XLow returns YHigh. Example: X 15 between 10 and 20, with Y 0 and 30, gives 15.
    ''' </summary>
    Private Function LineRegression(X As Double, XLow As Double, XHigh As Double, YLow As Double, YHigh As Double) As Double
        Dim MYValue As Double
        Select Case True
            Case Math.Abs(YLow - YHigh) < 0.00000000000000000001
                MYValue = YLow
            Case X < XLow + 0.00000000000000000001
                MYValue = YLow
            Case X > XHigh - 0.00000000000000000001
                MYValue = YHigh
            Case Math.Abs(XHigh - XLow) < 0.00000000000000000001
                MYValue = (YLow + YHigh) / 2
            Case XLow < XHigh
                MYValue = YLow + (X - XLow) / (XHigh - XLow) * (YHigh - YLow)
            Case Else
                MYValue = YLow + (X - XLow) / (XHigh - XLow) * (YHigh - YLow)
        End Select
        Return MYValue
    End Function
    Private Function SetAllSky() As String
        Dim Index1, Index2 As Integer
        Try

            ' Every cell goes back to 1 before the parts subtract their shade, so repeated calls
            ' do not accumulate.
            For Index1 = 0 To 360                                ' setup av tafla sky
                For Index2 = 0 To 90
                    SkyView(Index1, Index2) = 1
                Next
            Next
            For Index1 = 0 To NrOfPoint - 1
                SetSkyPoint(Index1)
            Next
            ' SkyView(2,2) is returned as text; on an exception the error text is returned
            ' instead.
            Return SkyView(2, 2)
        Catch ex As Exception
            Return "Error in SolarHorizont.SetAllSky " & ex.ToString
        End Try
    End Function

    Private Function SetSkyLine(Index As Integer, GroundAngle As Integer, Point As Double, Part As Double) As Integer
        Dim tOpacTopAngleHigh, tOpacBottomAngleHigh As Double
        Dim tBottomLineIntHigh, tTopLineIntHigh As Integer 'Reel roof angle at the given point
        Dim tBottomLineHigh, tTopLineHigh As Double 'Reel roof angle at the given point
        Dim tToTop As Double
        Dim tIndex As Integer
        Dim TopPart, tTempPart As Integer
        ' Darkens one column between the part's bottom and top elevation lines, both interpolated
        ' at Point along the azimuth span. Each reduction is Part times the opacity interpolated
        ' at the cell centre. Cells are clamped to 0..1, so overlapping parts add up until a cell
        ' reaches 0.
        tTopLineHigh = WitdhIn(90, 0, LineRegression(Point, mAngleLowNz(Index), mAngleHighNZ(Index), mTopAngleLow(Index), mTopAngleHigh(Index)))
        ' IntLow rounds down, so each line's cell is the whole degree at or below it.
        tTopLineIntHigh = IntLow(tTopLineHigh)
        tBottomLineHigh = WitdhIn(90, 0, LineRegression(Point, mAngleLowNz(Index), mAngleHighNZ(Index), mBottomAngleLow(Index), mBottomAngleHigh(Index)))
        tBottomLineIntHigh = IntLow(tBottomLineHigh) 'Set rest of reel second at the point
        tOpacTopAngleHigh = LineRegression(Point, mAngleLowNz(Index), mAngleHighNZ(Index), mOpacTopAngleLow(Index), mOpacTopAngleHigh(Index))
        tOpacBottomAngleHigh = LineRegression(Point, mAngleLowNz(Index), mAngleHighNZ(Index), mOpacBottomAngleLow(Index), mOpacBottomAngleHigh(Index))
        Select Case True
            ' When bottom and top round down to the same whole degree, nothing is changed and 0 is
            ' returned.
            Case tBottomLineIntHigh = tTopLineIntHigh
                Return 0
            Case tBottomLineIntHigh < tBottomLineHigh 'Top min tBottomint
                tToTop = WitdhIn(1, 0, tOpacBottomAngleHigh * Part * (1.0 - tBottomLineHigh + tBottomLineIntHigh))
                SkyView(GroundAngle, tBottomLineIntHigh) = WitdhIn(1, 0, SkyView(GroundAngle, tBottomLineIntHigh) - tToTop)
                tTempPart = tBottomLineIntHigh + 1
            Case Else
                tTempPart = tBottomLineIntHigh
        End Select
        Select Case True
            Case tBottomLineIntHigh = tTopLineIntHigh
                Return 0
            Case tTopLineIntHigh < tTopLineHigh 'Top min tBottomint
                tToTop = WitdhIn(1, 0, tOpacTopAngleHigh * Part * (tTopLineHigh - tTopLineIntHigh))
                SkyView(GroundAngle, tTopLineIntHigh) = WitdhIn(1, 0, SkyView(GroundAngle, tTopLineIntHigh) - tToTop)
                TopPart = tTopLineIntHigh - 1
            Case Else
                TopPart = tTopLineIntHigh
        End Select

        If tTempPart <= TopPart Then
            For tIndex = tTempPart To TopPart
                tToTop = WitdhIn(1, 0, LineRegression(tIndex + 0.5, tBottomLineHigh, tTopLineHigh, tOpacBottomAngleHigh, tOpacTopAngleHigh) * Part)
                SkyView(GroundAngle, tIndex) = WitdhIn(1, 0, SkyView(GroundAngle, tIndex) - tToTop)
            Next
        End If
        Return 1
    End Function
    Private Function TestA(ByVal TV As Double) As Double
        TestA = SkyHight(TV, 120)
    End Function
#End Region
#Region "On Property Values Simulation ProgID = ""HorizontClassLibrary.Shader"""
    '' get_Value_SolarFacktor
    Private Function get_SolarFacktor(Index1 As Long, Index2 As Long, Index3 As Long) As Double
        ' CInt throws OverflowException for values outside Int32.
        get_SolarFacktor = GetSolarFactors(CInt(Index1), CInt(Index2), CInt(Index3))
    End Function
    '' Resets Ikle der putter på Reset Noter den returnere et tValue samtidig med at den kalder beregninger
    Private Function put_Reset(newVal As Long) As Long
        put_Reset = ResetSky()
    End Function
    Private Function SetNrOfDetails(NrOfPoint) As Long  ' Ikke den er ikke skrevet ind
        Return NrOfPoint
    End Function
    Private Function put_SetNrOfDetails(newVal As Long) As Long
        put_SetNrOfDetails = SetPartNr(newVal)

    End Function
    '' Sets the NrOfDetails Noter den er ikke skrevet ind
    '' put_Detail getDetail Computes the shading area by the values given for the detailed point
    Private Function put_Detail(Index As Long, AngelLow As Double, TopAngelLow As Double, BottomAngelLow As Double,
                                     AngelHigh As Double, TopAngelHigh As Double, BottomAngelHigh As Double,
                                     OpacTopAngelLow As Double, OpacTopAngelHigh As Double,
                                     OpacBottomAngelLow As Double, OpacBottomAngelHigh As Double, newVal As Long) As Long
        Dim Result As Double = SetPart(Index, AngelLow, TopAngelLow, BottomAngelLow, AngelHigh, TopAngelHigh, BottomAngelHigh,
                            OpacTopAngelLow, OpacTopAngelHigh, OpacBottomAngelLow, OpacBottomAngelHigh)
        ' Returns 1 whatever SetPart returned.
        put_Detail = 1
    End Function
    Private Function put_PrepSolarCurves(P As Long, newVal As Long) As Long
        'Orlogskuverne er i feks 360 grader
        put_PrepSolarCurves = PrepairSolarCurves(P)
    End Function
    Private Function get_Calculate(Radius As Double) As Long
        ' Kalkulations pogrammet
        get_Calculate = 0
    End Function
#Region "Prepaire the solar containing curves hvert 0,25 time et punkt"
    ''' <summary>
    ''' Finds the days of highest and lowest noon sun for the cached latitude, builds Decla(0..8),
    ''' then fills SkyHight in 0.1-hour steps. P is not read. Returns the elapsed milliseconds as
    ''' text, or error text.
    ''' </summary>
    Public Function PrepairSolarCurves(P As Double) As String Implements IShadeHorizont.PrepairSolarCurves ' 360 grader *0,25 =1440 kuverver lavet på basis af tidsceller
        Try
            ' Timing reads only the second and millisecond fields and assumes the run takes under
            ' a minute. One wrap past the minute adds 60 s, so a start at 58.900 and an end at
            ' 1.100 give 2200 ms.
            Dim T1 As Integer = DateTimeOffset.UtcNow.Millisecond
            Dim T2 As Integer = DateTimeOffset.UtcNow.Second

            Dim RunIndex As Integer = 0 'jorunnen til Loopende
            Dim JulianDay As Double = 0
            Dim MD1 As Double = 0
            Dim MDeclination As Double = 0
            Dim MD2 As Double = 0
            Dim MDeklination1 As Double = 10000
            For RunIndex = 0 To 365
                JulianDay = RunIndex                                 'Deklininationen bliver målt fra -12 nu 179 eller som man nu vil
                Decl1 = Func_Declination(JulianDay)
                ' Noon altitude (hour angle 0) for each day 0..365.
                MD1 = Altitude(Decl1, 0)
                ' MD2 starts at 0, so only days with the noon sun above the horizon can set the
                ' maximum, and ties keep the earliest day. MDeklination1 starts at 10000, so the
                ' first day always sets the minimum.
                If MD1 > MD2 Then
                    MD2 = MD1
                    MDeclination = JulianDay
                End If
                If MD1 < MDeklination1 Then
                    MDeklination1 = MD1
                    MinV = JulianDay
                End If
            Next
            ' MDeclination holds the day of the highest noon sun here and is reused below as a
            ' start day.
            Decl1 = Func_Declination(MDeclination)
            Decl2 = Func_Declination(MinV)
            MaxV = MDeclination
            MDeclination = 182.5
            ' Eight steps of 22.8125 days cover half a year: 182.5 + 8*22.8125 = 365. So Decla(1)
            ' is day 205.3125 and Decla(8) is day 365 before being overwritten.
            For RunIndex = 1 To 8
                Decla(RunIndex) = Func_Declination(MDeclination + 22.8125 * RunIndex)
            Next
            ' Row 0 is the highest-noon declination and row 8 the lowest; rows 1..7 are the
            ' half-year steps. Decla(9) is not assigned here.
            Decla(0) = Decl1
            Decla(8) = Decl2
            Dim DayAngle As Double
            DayAngle = Pi
            ' Column 0 is midnight (hour angle Pi) and is not clamped, so it can be negative.
            For RunIndex = 0 To 9
                SkyHight(RunIndex, 0) = DegreeOf(Altitude(Decla(RunIndex), DayAngle))
            Next RunIndex
            Dim Index1 As Integer = 0
            For Index1 = 1 To 240
                ' Hour angle from the column is |i/10 - 12| * 15 degrees: column 60 (6:00) gives
                ' 90 and column 120 gives 0. Values are clamped to 0..90.
                DayAngle = RadiansOf(Math.Abs(Index1 / 10 - 12) * 15)
                For RunIndex = 0 To 9
                    SkyHight(RunIndex, Index1) = WitdhIn(90, 0, DegreeOf(Altitude(Decla(RunIndex), DayAngle)))
                Next RunIndex
            Next
            Dim FirstTime, LastTime As Single
            Dim T3 As Integer = DateTimeOffset.UtcNow.Millisecond
            Dim T4 As Integer = DateTimeOffset.UtcNow.Second
            If T4 < T2 Then
                FirstTime = T2 * 1000 + T1
                LastTime = (60 + T4) * 1000 + T3
            Else
                FirstTime = T2 * 1000 + T1
                LastTime = T4 * 1000 + T3
            End If
            Return CLng(LastTime - FirstTime)
        Catch ex As Exception
            Return "Error in SolarHorizont.PrepairSolarCurves " & ex.ToString
        End Try
    End Function
#End Region
#End Region
#End Region
End Class
