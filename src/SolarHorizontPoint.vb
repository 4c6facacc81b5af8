''' <summary>
''' One horizon point as ViewAsString_Point describes it: number, season and name, the low and high
''' azimuth edges with their elevations, the opacities at the edges (slots 0..2) and the reflex span.
''' </summary>
Public Class SolarHorizontPoint
    Public nr As Integer
    Public Season As Integer
    Public Name As String
    Public AngleLow As Double
    Public AngleHigh As Double
    Public TopAngleLow As Double
    Public BottomAngleLow As Double
    Public TopAngleHigh As Double
    Public BottomAngleHigh As Double
    Public ReflexStart As Double
    Public ReflexStop As Double
    Public OpacTopAngleHigh(2) As Double
    Public OpacTopAngleLow(2) As Double
    Public OpacBottomAngleHigh(2) As Double
    Public OpacBottomAngleLow(2) As Double
End Class
