''' <summary>
''' Checks CoordinateSolver directly and through MainForm's controls. Computation takes latitude,
''' longitude, bearing and distance and returns "lon,lat" text, which AssertPoint splits and
''' compares within a tolerance in degrees. getcoordslist takes longitude first, and comparing its
''' whole text shows when inputs yield to the defaults and the flags.
''' </summary>
Public Class SolverTests

    ' Checks the longitude and latitude of a "lon,lat" point.
    Private Shared Sub AssertPoint(lon As Double, lat As Double, text As String, tolerance As Double)
        Dim parts = text.Split(","c)
        Assert.Equal(lon, Val(parts(0)), tolerance)
        Assert.Equal(lat, Val(parts(1)), tolerance)
    End Sub

    <Fact>
    Public Sub WindowShowsTheSectorOutline()
        Using form As New MainForm
            form.Show()
            ' Radius and Downtilt stay blank, so Val reads them as 0.
            For Each field In {"Longitude=120", "Latitude=30", "Height=30", "Azimuth=10", "Beamwidth=60", "End height=5", "Default radius=500"}
                Dim pair = field.Split("="c)
                form.Controls(pair(0)).Text = pair(1)
            Next
            CType(form.Controls("Compute"), Button).PerformClick()
            ' Each space-separated point is a Computation point plus the end height.
            Dim points = form.Controls("Result").Text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(51, points.Length)
            Assert.All(points, Sub(p) Assert.EndsWith(",5", p))
            ' The blank radius takes the default of 500 m; the first point lies at azimuth 10 - 60/2.
            Assert.Equal(points(0), New CoordinateSolver().Computation(30, 120, -20, 500) & ",5")
        End Using
    End Sub

    <Fact>
    Public Sub ComputationMatchesTheGeodesic()
        AssertPoint(121.992856622, 38.862834275, New CoordinateSolver().Computation(30, 120, 10, 1000000), 0.000001)
    End Sub

    <Fact>
    Public Sub EquatorEastAndWestFollowTheEquator()
        Dim solver As New CoordinateSolver
        ' 1000 / 6378245 radians is about 0.008983°, the arc expected for a due east or west step
        ' on the equator.
        Dim shift = 1000 / 6378245.0 * 180 / Math.PI
        AssertPoint(100 + shift, 0, solver.Computation(0, 100, 90, 1000), 0.000000001)
        AssertPoint(100 - shift, 0, solver.Computation(0, 100, 270, 1000), 0.000000001)
        ' Other bearings from the equator take the general formula.
        AssertPoint(96.905069788, -8.49367615, solver.Computation(0, 100, 200, 1000000), 0.000001)
    End Sub

    <Fact>
    Public Sub ZeroTakesTheDefaultAndAFlagForcesIt()
        Dim solver As New CoordinateSolver With {.hh0 = 30, .rr0 = 500, .bb0 = 60, .hhee0 = 5}
        Dim expected = solver.getcoordslist(120, 30, 30, 500, 10, 60, 0, 5)
        ' Zeros in height, radius, beamwidth and end height must match the explicit defaults.
        Assert.Equal(expected, solver.getcoordslist(120, 30, 0, 0, 10, 0, 0, 0))
        Assert.NotEqual(expected, solver.getcoordslist(120, 30, 50, 900, 10, 90, 0, 9))
        ' With all four flags set, nonzero inputs must yield to the defaults too.
        solver.flag_a = True : solver.flag_r = True : solver.flag_b = True : solver.flag_endhigh = True
        Assert.Equal(expected, solver.getcoordslist(120, 30, 50, 900, 10, 90, 0, 9))
    End Sub

    <Fact>
    Public Sub FlagBKeepsAFullCircle()
        Dim solver As New CoordinateSolver With {.rr0 = 500, .bb0 = 60}
        Dim circle = solver.getcoordslist(120, 30, 30, 0, 10, 360, 0, 5)
        solver.flag_b = True
        ' flag_b must leave a 360° beamwidth alone instead of swapping in bb0.
        Assert.Equal(circle, solver.getcoordslist(120, 30, 30, 0, 10, 360, 0, 5))
    End Sub

    <Fact>
    Public Sub DowntiltMakesTheRadiusHeightOverTan()
        Dim solver As New CoordinateSolver With {.rr0 = 500}
        ' 30 / tan(6°) ≈ 285.4, so a 6° downtilt at height 30 must replace the 900 radius exactly.
        Dim radius = 30 / Math.Tan(6 * 3.1415926535898 / 180)
        Assert.Equal(solver.getcoordslist(120, 30, 30, radius, 10, 60, 0, 5), solver.getcoordslist(120, 30, 30, 900, 10, 60, 6, 5))
    End Sub
End Class
