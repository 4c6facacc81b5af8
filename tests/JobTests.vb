Imports Xunit

''' <summary>
''' One test for each job in shared/JOBS.md, through the public calls in the order a caller makes them.
''' </summary>
Public Class JobTests
    ''' <summary>Sets the sky of a prepared site to blocked below Height whole degrees, all round.</summary>
    Friend Shared Sub BlockBelow(Shade As ShadeHorizont, Height As Integer)
        ' Columns 0 to 360 are the 361 azimuth columns SetSkyView accepts, and rows 0 to Height -
        ' 1 are cleared; with Height 20, rows 0..19 read 0 and row 20 and up stay open.
        For Column = 0 To 360
            For Row = 0 To Height - 1
                Shade.SetSkyView(Column, Row, 0)
            Next
        Next
    End Sub

    ''' <summary>A site at latitude 56 with its curves and open sky prepared.</summary>
    Friend Shared Function PreparedSite() As ShadeHorizont
        Dim Shade As New ShadeHorizont
        ' Latitude is set before PrepairSolarCurves and PrePaireSky, the same order Program.Main
        ' uses, so the curves and factors are for 56 degrees.
        Shade.set_Lattitude(56)
        Shade.PrepairSolarCurves(0)
        Shade.PrePaireSky()
        Return Shade
    End Function

    <Fact>
    Public Sub Version_GivesTheVersionText()
        Assert.StartsWith("DLL SolarHorizont version 1.0.1", New ShadeHorizont().Version())
    End Sub

    <Fact>
    Public Sub ViewAsString_Point_DescribesPointZeroAndReportsUnsetSlots()
        Dim Shade As New ShadeHorizont
        Dim Text As String = Shade.ViewAsString_Point(0)
        Assert.StartsWith("Nr=0", Text)
        Assert.Contains("ReflexStart = 0.00", Text)
        Assert.Equal("This point are not set!", Shade.ViewAsString_Point(1))
    End Sub

    <Fact>
    Public Sub Lattitude_IsStoredAndReadBack()
        Dim Shade As New ShadeHorizont
        Assert.Equal(1, Shade.set_Lattitude(56))
        Assert.Equal(56.0, Shade.get_Lattitude())
    End Sub

    <Fact>
    Public Sub SolarCurves_GiveNoonAltitudesOfHighestAndLowestSun()
        Dim Shade As New ShadeHorizont
        Shade.set_Lattitude(56)
        Assert.True(IsNumeric(Shade.PrepairSolarCurves(0)))
        ' Row 0, column 120 is compared to one decimal with 90 - 56 + 23.45 = 57.45, and row 8
        ' with 90 - 56 - 23.45 = 10.55.
        Assert.Equal(90 - 56 + 23.45, Shade.GetSolarCurves(0, 120), 1)
        Assert.Equal(90 - 56 - 23.45, Shade.GetSolarCurves(8, 120), 1)
        Assert.Equal(0.0, Shade.GetSolarCurves(8, 60))
    End Sub

    <Fact>
    Public Sub NrOfDetails_IsStoredAndWalkedByPrePaireSky()
        Dim Shade As New ShadeHorizont
        Assert.Equal(3, Shade.set_NrOfDetails(3))
        Assert.Equal(3, Shade.get_NrOfDetails(0))
        Assert.Equal(5, Shade.SetPartNr(5))
        ' SetPartNr overwrites the count that set_NrOfDetails stored, so the read gives 5, not 3.
        Assert.Equal(5, Shade.get_NrOfDetails(0))
        Assert.Equal("1", Shade.PrePaireSky())
    End Sub

    <Fact>
    Public Sub SkyView_IsSetReadAndRefilledByPrePaireSky()
        Dim Shade As New ShadeHorizont
        Assert.Equal("1", Shade.PrePaireSky())
        ' Clearing row 10 leaves row 11 at 1, so each call changes one cell, and PrePaireSky later
        ' fills it with 1 again.
        Assert.Equal(1.0, Shade.SetSkyView(180, 10, 0))
        Assert.Equal(0.0, Shade.GetSkyView(180, 10))
        Assert.Equal(1.0, Shade.GetSkyView(180, 11))
        Shade.PrePaireSky()
        Assert.Equal(1.0, Shade.GetSkyView(180, 10))
    End Sub

    <Fact>
    Public Sub SolarFactors_AreOneForOpenSkyAndLessWhenBlocked()
        Dim Shade As ShadeHorizont = PreparedSite()
        ' With open sky, every kind, direction and season factor must be 1 to nine decimals before
        ' any blocking.
        Assert.Equal(1.0, Shade.Calculate(12))
        For Kind = 1 To 2
            For Direction = 0 To 4
                For Season = 0 To 2
                    Assert.Equal(1.0, Shade.GetSolarFactors(Kind, Direction, Season), 9)
                Next
            Next
        Next
        ' Blocking below 20 degrees all round must pull both kinds for direction 0, season 0 into
        ' 0.1..0.99.
        BlockBelow(Shade, 20)
        Shade.Calculate(12)
        Assert.InRange(Shade.GetSolarFactors(1, 0, 0), 0.1, 0.99)
        Assert.InRange(Shade.GetSolarFactors(2, 0, 0), 0.1, 0.99)
    End Sub

    <Fact>
    Public Sub Run_DoesAllStepsInOrder()
        Dim Shade As New ShadeHorizont
        Dim Output As New IO.StringWriter
        Dim Before As IO.TextWriter = Console.Out
        Shade.set_Lattitude(56)
        ' Console output is captured so the step names Run prints can be checked, and Finally puts
        ' the old writer back even if Run throws.
        Console.SetOut(Output)
        Try
            Assert.Equal("1", Shade.Run())
        Finally
            Console.SetOut(Before)
        End Try
        ' Carriage returns are removed so the check holds whether WriteLine ends lines with CRLF
        ' or LF.
        Assert.Equal("PrepairSolarCurves" & vbLf & "PrePaireSky" & vbLf & "Calculate" & vbLf, Output.ToString().Replace(vbCr, ""))
        Assert.Equal(90 - 56 + 23.45, Shade.GetSolarCurves(0, 120), 1)
        Assert.Equal(1.0, Shade.GetSolarFactors(1, 0, 0), 9)
    End Sub

    <Fact>
    Public Sub ResetSky_ClearsAndBlocksTheSkyUntilPrePaireSky()
        Dim Shade As ShadeHorizont = PreparedSite()
        Assert.Equal(1.0, Shade.ResetSky())
        ' ResetSky also sets the latitude to 59, replacing the 56 from PreparedSite.
        Assert.Equal(59.0, Shade.get_Lattitude())
        Assert.Equal(0.0, Shade.GetSkyView(180, 45))
        Shade.PrePaireSky()
        Assert.Equal(1.0, Shade.GetSkyView(180, 45))
    End Sub
End Class
