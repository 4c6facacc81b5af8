''' <summary>
''' The members ShadeHorizont implements for its COM callers, in the order the class declares them.
''' Run, ResetSky and Calculate are public on the class but outside this interface.
''' </summary>
Public Interface IShadeHorizont
    Function Version() As String
    Function ViewAsString_Point(PointNr) As String
    Function GetSkyView(Index1 As Int32, Index2 As Int32) As Double
    Function SetSkyView(Index1 As Int32, Index2 As Int32, value As Double) As Double
    Function GetSolarFactors(Index1 As Int32, Index2 As Int32, Index3 As Int32) As Double
    Function GetSolarCurves(Index1 As Int32, Index2 As Int32) As Double
    Function PrepairSolarCurves(P As Double) As String
End Interface
