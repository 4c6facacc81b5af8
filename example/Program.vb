''' <summary>
''' Does a COM client's part: a site at the latitude of the first argument, the sky blocked all
''' round below the height in whole degrees of the second, and the shading factors it gives.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim Shade As New ShadeHorizont
        Dim Column, Row, Kind, Season, Direction As Integer
        Dim Line As String
        Console.WriteLine(Shade.Version())
        Shade.set_Lattitude(CDbl(args(0)))
        Shade.PrepairSolarCurves(0)
        Shade.PrePaireSky()
        For Column = 0 To 360
            For Row = 0 To CInt(args(1)) - 1
                Shade.SetSkyView(Column, Row, 0)
            Next
        Next
        Shade.Calculate(12)
        Console.WriteLine("kind season  horizontal  facade 1  facade 2  facade 3  facade 4")
        For Kind = 1 To 2
            For Season = 0 To 2
                Line = Kind & "    " & Season & "     "
                For Direction = 0 To 4
                    Line = Line & Format(Shade.GetSolarFactors(Kind, Direction, Season), "0.0000").PadLeft(10)
                Next
                Console.WriteLine(Line)
            Next
        Next
    End Sub
End Module
