Imports Xunit

''' <summary>
''' The rules, branches and error paths the jobs rest on.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub GetSolarCurves_ReturnsCodesOutOfRange()
        Dim Shade As New ShadeHorizont
        Assert.Equal(10.0, Shade.GetSolarCurves(9, 0))
        Assert.Equal(20.0, Shade.GetSolarCurves(-1, 0))
        Assert.Equal(30.0, Shade.GetSolarCurves(0, 241))
        Assert.Equal(40.0, Shade.GetSolarCurves(0, -1))
    End Sub

    <Fact>
    Public Sub GetSolarFactors_ReturnsCodesOutOfRange()
        Dim Shade As New ShadeHorizont
        Assert.Equal(10.0, Shade.GetSolarFactors(3, 0, 0))
        Assert.Equal(20.0, Shade.GetSolarFactors(-1, 0, 0))
        Assert.Equal(30.0, Shade.GetSolarFactors(1, 5, 0))
        Assert.Equal(40.0, Shade.GetSolarFactors(1, -1, 0))
        Assert.Equal(50.0, Shade.GetSolarFactors(1, 0, 3))
        Assert.Equal(50.0, Shade.GetSolarFactors(1, 0, 4))
        Assert.Equal(60.0, Shade.GetSolarFactors(1, 0, -1))
    End Sub

    <Fact>
    Public Sub SkyView_IsClampedOnReadAndOpenOutOfRange()
        Dim Shade As New ShadeHorizont
        Shade.SetSkyView(10, 10, 2)
        Assert.Equal(1.0, Shade.GetSkyView(10, 10))
        Shade.SetSkyView(10, 10, -0.5)
        Assert.Equal(0.0, Shade.GetSkyView(10, 10))
        Assert.Equal(1.0, Shade.SetSkyView(361, 0, 0))
        Assert.Equal(1.0, Shade.GetSkyView(361, 0))
        Assert.Equal(1.0, Shade.GetSkyView(-1, 0))
        Assert.Equal(1.0, Shade.GetSkyView(0, 91))
        Assert.Equal(1.0, Shade.GetSkyView(0, -1))
    End Sub

    <Fact>
    Public Sub Calculate_WithNegativeRadiusReturnsZeroAndComputesNothing()
        Dim Shade As ShadeHorizont = JobTests.PreparedSite()
        Assert.Equal(0.0, Shade.Calculate(-1))
        Assert.Equal(0.0, Shade.GetSolarFactors(1, 0, 0))
    End Sub

    <Fact>
    Public Sub SeasonFactors_ComeFromTheWeeksOfHighestAndLowestSun()
        Dim Shade As ShadeHorizont = JobTests.PreparedSite()
        JobTests.BlockBelow(Shade, 20)
        Shade.Calculate(12)
        ' At 56 degrees the summer noon sun clears 20 degrees more often than the year's; the
        ' winter noon sun (about 10.5 degrees) never does.
        Assert.True(Shade.GetSolarFactors(1, 0, 1) > Shade.GetSolarFactors(1, 0, 0) + 0.05)
        Assert.Equal(0.0, Shade.GetSolarFactors(1, 0, 2))
    End Sub

    <Fact>
    Public Sub FacadeFactors_FollowTheSunsSideOfNoonAndTheirHalfOfTheSky()
        Dim Shade As ShadeHorizont = JobTests.PreparedSite()
        ' Block the afternoon half of the sky: columns past noon (180).
        For Column = 181 To 360
            For Row = 0 To 90
                Shade.SetSkyView(Column, Row, 0)
            Next
        Next
        Shade.Calculate(12)
        Assert.Equal(1.0, Shade.GetSolarFactors(1, 2, 0), 9)
        Assert.Equal(0.0, Shade.GetSolarFactors(1, 3, 0), 9)
        Assert.InRange(Shade.GetSolarFactors(1, 1, 0), 0.3, 0.7)
        ' The sky factor of each facade samples its own half of the sky: west (3) sees only
        ' blocked sky but column 180, and north (4) sees only open sky once the south is blocked.
        Assert.InRange(Shade.GetSolarFactors(2, 3, 0), 0.0, 0.05)
        Shade.PrePaireSky()
        For Column = 91 To 269
            For Row = 0 To 90
                Shade.SetSkyView(Column, Row, 0)
            Next
        Next
        Shade.Calculate(12)
        Assert.Equal(1.0, Shade.GetSolarFactors(2, 4, 0), 9)
    End Sub
End Class
