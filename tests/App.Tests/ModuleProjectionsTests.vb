' Reference values: an independent Krüger-series computation, to the millimetre.
Public Class ModuleProjectionsTests
    ''' <summary>
    ''' Allows a difference of one centimetre per coordinate, ten times looser than the millimetre
    ''' reference values.
    ''' </summary>
    Private Const Tolerance As Double = 0.01

    ''' <summary>
    ''' Each row gives latitude, longitude and forced zone (-1 for none), then the expected zone,
    ''' hemisphere, easting and northing. Bergen expects zone 32, where plain six-degree division of
    ''' 185.32° gives 31.
    ''' </summary>
    <Theory>
    <InlineData(52.52, 13.405, -1, 33, True, 391779.259, 5820072.159)>      ' Berlin, north
    <InlineData(-33.8688, 151.2093, -1, 56, False, 334368.634, 6250948.345)> ' Sydney, south: false northing
    <InlineData(60.39, 5.32, -1, 32, True, 297230.22, 6700510.175)>         ' Bergen, in the Norway band
    <InlineData(78.22, 15.65, -1, 33, True, 514813.527, 8683004.153)>       ' Longyearbyen, Svalbard zone
    <InlineData(52.52, 13.405, 32, 32, True, 798812.803, 5827999.9)>        ' Berlin, forced into zone 32
    Public Sub UTMFollowsTheZoneRules(latitude As Double, longitude As Double, forcedZone As Integer, zone As Integer, north As Boolean, easting As Double, northing As Double)
        Dim utm = ModuleProjections.GPS_GetUTMFromLatLon(latitude, longitude, forcedZone)

        Assert.Equal(zone, utm.Zone)
        Assert.Equal(north, utm.bLatitudeIsNorth)
        ' Every UTM row expects Projection -1, unlike the Latvian result's 3059.
        Assert.Equal(-1, utm.Projection)
        Assert.Equal(easting, utm.Easting, Tolerance)
        Assert.Equal(northing, utm.Northing, Tolerance)
    End Sub

    <Fact>
    Public Sub LatvianGridOfRiga()
        Dim latvia = ModuleProjections.GPS_Get_Latvia_FromLatLon(56.9496, 24.1052)

        ' The Latvian result carries 3059, which Program prints as its EPSG code.
        Assert.Equal(3059, latvia.Projection)
        Assert.Equal(506399.312, latvia.Easting, Tolerance)
        Assert.Equal(311780.575, latvia.Northing, Tolerance)
    End Sub

    <Fact>
    Public Sub PolandCS92OfWarsaw()
        Dim poland = ModuleProjections.GPS_Get_PolandCS92_FromLatLon(52.2297, 21.0122)

        ' Only easting and northing are checked for Poland, not the zone or projection fields.
        Assert.Equal(637382.204, poland.Easting, Tolerance)
        Assert.Equal(486757.209, poland.Northing, Tolerance)
    End Sub
End Class
