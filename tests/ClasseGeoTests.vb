''' <summary>
''' xUnit tests for ClasseGeo covering Mercator projection, its inverse, planar distance, angle
''' conversion, degree-minute text, and reading projection parameters from a .prj file. Each
''' projection test calls SetMercator before projecting, because the projection parameters live in
''' the shared geo instance. Expected values are worked numbers, so they pin down the exact rounding
''' and formatting.
''' </summary>
Public Class ClasseGeoTests

    ''' <summary>
    ''' xUnit builds a new test-class instance for every test, so each test starts with a fresh,
    ''' unconfigured geo.
    ''' </summary>
    Private ReadOnly geo As New ClasseGeo

    ' The first row keeps true scale at the equator, the second scales at latitude 30.
    <Theory>
    <InlineData(0.0, 0.0, 0.0, 0.0, 9.0, 1001875.42, 5591295.92)>
    <InlineData(500000.0, 100.0, 30.0, 9.0, 10.0, 596486.28, 4846361.34)>
    Public Sub GeoToMercatorProjectsInMetres(fe As Double, fn As Double, trueScale As Double, meridian As Double, lon As Double, x As Double, y As Double)
        Dim px, py As Double
        geo.SetMercator(fe, fn, trueScale, meridian, 1)
        geo.GeoToMercator(45, lon, px, py)
        Assert.Equal(x, px, 2)
        Assert.Equal(y, py, 2)

        Dim p = geo.GeoToMercator(New ClasseGeo.GeoPoint With {.Latitude = 45, .Longitude = lon})
        ' The GeoPoint overload returns whole metres, matching the double result rounded to the
        ' nearest integer.
        Assert.Equal(CInt(Math.Round(x)), p.X)
        Assert.Equal(CInt(Math.Round(y)), p.Y)
    End Sub

    <Fact>
    Public Sub GeoToMercatorPointOutsideIntegerRangeThrows()
        ' A false easting of 3e9 is beyond Int32's maximum of about 2.147e9, so converting the
        ' projected point to integers overflows.
        geo.SetMercator(3000000000.0, 0, 0, 0, 1)
        Assert.Throws(Of OverflowException)(Sub() geo.GeoToMercator(New ClasseGeo.GeoPoint))
    End Sub

    <Fact>
    Public Sub MercatorToGeoReturnsProjectedPoint()
        Dim x, y, lat, lon As Double
        geo.SetMercator(500000, 100, 30, 9, 1)
        geo.GeoToMercator(45, 10, x, y)
        ' The inverse must recover the original latitude and longitude to six decimals.
        geo.MercatorToGeo(x, y, lat, lon)
        Assert.Equal(45.0, lat, 6)
        Assert.Equal(10.0, lon, 6)
    End Sub

    <Fact>
    Public Sub RangeMeasuresOnProjectedPlane()
        geo.SetMercator(0, 0, 0, 0, 1)
        Dim a As New ClasseGeo.GeoPoint
        Dim b As New ClasseGeo.GeoPoint With {.Longitude = 1}
        ' The first theory row gives 1001875.42 m for 9°, which is about 111319.49 m per degree;
        ' the exact equality shows the distance comes back in whole metres.
        Assert.Equal(111319.0, geo.Range(a, b))
        ' A 3-4-5 triangle checks the plain Euclidean distance.
        Assert.Equal(5, geo.Range(0, 0, 3, 4))
    End Sub

    <Fact>
    Public Sub AnglesConvertAndWrapNautical()
        Assert.Equal(Math.PI, geo.Radianti(180), 12)
        Assert.Equal(180.0, geo.Gradi(Math.PI), 12)
        Assert.Equal(90.0, geo.GradiNautici(0.0), 12)
        ' Nautical bearing is 90 minus the math angle: π/2 gives 0, which is reported as 360. In
        ' the float overload, 180 gives -90, which wraps to 270.
        Assert.Equal(360.0, geo.GradiNautici(Math.PI / 2), 12)
        Assert.Equal(90.0, geo.GradiNautici(0.0F), 12)
        Assert.Equal(270.0, geo.GradiNautici(180.0F), 12)
    End Sub

    <Fact>
    Public Sub DDMMToDDReadsDegreesAndMinutes()
        ' 4530.5 means 45 degrees plus 30.5/60 = 45.508333; the sign applies to the whole value,
        ' and empty text gives 0.
        Assert.Equal(45.508333, geo.DDMMToDD("4530.5"), 6)
        Assert.Equal(-45.508333, geo.DDMMToDD("-4530.5"), 6)
        Assert.Equal(0.0, geo.DDMMToDD(""))
    End Sub

    <Theory>
    <InlineData(45.5083333, False, True, False, "45°30.499'")>
    <InlineData(-45.5083333, True, False, False, "-4530.499")>
    <InlineData(-45.5083333, False, False, False, "4530.499")>
    <InlineData(45.5083333, False, False, True, "04530.499")>
    Public Sub DDToDDMMWritesChosenForm(degrees As Double, segno As Boolean, apici As Boolean, leadingZero As Boolean, expected As String)
        ' 0.5083333 × 60 = 30.499998 minutes, written as 30.499, so minutes are cut to three
        ' decimals rather than rounded.
        Assert.Equal(expected, geo.DDToDDMM(degrees, segno, apici, leadingZero))
    End Sub

    <Fact>
    Public Sub ReadPRJReadsParametersBesideFile()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Try
            File.WriteAllText(Path.Combine(folder, "chart.prj"),
                "PROJCS[""Mercator"",PROJECTION[""Mercator_1SP""],PARAMETER[""false_easting"",500000],PARAMETER[""central_meridian"",9],PARAMETER[""standard_parallel_1"",30],UNIT[""Meter"",1]]" & vbLf &
                "PARAMETER[""false_northing"",100]")
            Dim p = geo.ReadPRJ(Path.Combine(folder, "chart.shp"))
            Assert.Equal(9.0, p.CentralMeridian)
            Assert.Equal(30.0, p.StandardParallel)
            Assert.Equal(500000.0, p.FalseEasting)
            ' The false_northing value on the second line is not read, so it stays 0.
            Assert.Equal(0.0, p.FalseNorthing)
            Assert.Throws(Of FileNotFoundException)(Sub() geo.ReadPRJ(Path.Combine(folder, "none.shp")))

            ' Values are written with a dot whatever the reader's culture.
            Dim culture = Globalization.CultureInfo.CurrentCulture
            ' it-IT uses a comma as its decimal separator.
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("it-IT")
            Try
                File.WriteAllText(Path.Combine(folder, "dot.prj"), "PARAMETER[""central_meridian"",9.5]")
                Assert.Equal(9.5, geo.ReadPRJ(Path.Combine(folder, "dot.shp")).CentralMeridian)
            Finally
                ' Restoring the culture keeps later tests on this thread unaffected.
                Globalization.CultureInfo.CurrentCulture = culture
            End Try
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
