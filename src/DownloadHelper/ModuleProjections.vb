' Converts between geographic latitude/longitude in degrees and planar grid coordinates using the
' transverse Mercator projection on an ellipsoid given by its semi-major and semi-minor axes. A
' forward routine and an inverse routine take the false easting, false northing, central meridian,
' scale factor and latitude of origin as arguments. Thin wrappers fix those arguments for UTM and
' for the Latvia and PolandCS92 grids, then tag the result with zone, hemisphere or projection
' values. All module-level values are constants, so calls share no state and need no particular
' order. A structure for Helmert transformation coefficients is also declared here.
Namespace DownloadHelper
Module ModuleProjections

    Private Const MathPIdiv180 As Double = Math.PI / 180.0           ' Conversion multiple between degrees and radians
    Private Const MathPIdiv2 As Double = Math.PI / 2.0
    Private Const MathPIdiv4 As Double = Math.PI / 4.0

    ''' <summary>
    ''' rad2deg turns the inverse routine's radian results back into degrees; deg2rad holds the same
    ''' value as MathPIdiv180.
    ''' </summary>
    Private Const rad2deg As Double = 180 / Math.PI
    Private Const deg2rad As Double = Math.PI / 180
    ''' <summary>
    ''' EarthRadius equals the WGS84 semi-major axis, a sphere radius rather than an ellipsoid pair.
    ''' </summary>
    Private Const EarthRadius As Double = 6378137

    ' WGS 84 is accurate everywhere given that equatorial+meridian flattenings are nearly the same, within 22 meters.
    Private Const UTM_Mercator_k0 As Double = 0.9996
    ''' <summary>
    ''' These two axes are Friend and feed every projection call in this module; eSquared derived
    ''' from them is about 0.00669438.
    ''' </summary>
    Friend Const WGS84_a As Double = 6378137.0 ' major
    Friend Const WGS84_b As Double = 6356752.3142 ' minor

    Private Const NAD83_a As Double = 6378137.0 ' major
    ''' <summary>
    ''' NAD83 differs from WGS84 only in the semi-minor axis, by well under a millimetre.
    ''' </summary>
    Private Const NAD83_b As Double = 6356752.314140356 ' minor

    Private Const Airy1830_A As Double = 6377563.396
    Private Const Airy1830_B As Double = 6356256.909          '  https://en.wikipedia.org/wiki/Airy_1830
    Private Const Airy1830_InverseFlattening As Double = 299.3249646

    Private Const Airy1830Modified1849_A As Double = 6377340.189
    Private Const Airy1830Modified1849_B As Double = 6356034.447938534

    Private Const Airy1830Modified1849_InverseFlattening As Double = 299.3249646

    Private Const OSGB36_a As Double = 6377563.396 ' major ellipsoid parameters for OSGB36
    Private Const OSGB36_b As Double = 6356256.909 ' minor
    Private Const OSGB36_F0 As Double = 0.9996012717   ' scale factor on the central meridian

    Private Const Bessel1841_A As Double = 6377397.155
    Private Const Bessel1841_InverseFlattening As Double = 299.1528128
    Private Const Bessel1841_B As Double = 6356078.962818189  ' https://en.wikipedia.org/wiki/Bessel_ellipsoid

    Private Const Hayford1924_A As Double = 6378388
    Private Const Hayford1924_InverseFlattening As Double = 297
    Private Const Hayford1924_B As Double = 6356911.9461279465

    ''' <summary>
    ''' The zone comes from 6-degree longitude bands, then the grid exceptions, then an optional
    ''' forced zone; the point is projected on WGS84 with a 500000 m false easting and scale 0.9996.
    ''' For example, Longitude 10 gives Floor(10/6)=1, so zone 32.
    ''' </summary>
    Friend Function GPS_GetUTMFromLatLon(Latitude As Double, Longitude As Double, iForceUTMZone As Integer) As Form1.eCoordinate
        Dim ccord As Form1.eCoordinate
        Dim Zone As Integer
        Dim CentralMeridian As Double
        Dim bLatitudeIsNorth As Boolean

        bLatitudeIsNorth = False
        If Latitude >= 0.0 Then bLatitudeIsNorth = True

        If Longitude < -180 Then Longitude += 360                   ' make sure longitude is between -180 and 180
        If Longitude > +180 Then Longitude -= 360

        Zone = 31 + CInt(Math.Floor(Longitude / 6.0))
        ' Inside latitudes 56 to 64 and longitudes 3 to 12 the zone is widened to 32, replacing
        ' the zone 31 that the band formula gives for longitudes 3 to 6.
        If Latitude >= 56.0 AndAlso Latitude < 64.0 AndAlso Longitude >= 3.0 AndAlso Longitude < 12.0 Then Zone = 32

        'Special zones for Svalbard
        If Latitude >= 72.0 AndAlso Latitude < 84.0 Then
            ' In the 72 to 84 latitude band only odd zones 31, 33, 35 and 37 are chosen for
            ' longitudes 0 to 42; outside that longitude span the band formula's zone stays.
            If (Longitude >= 0.0 AndAlso Longitude < 9.0) Then Zone = 31
            If (Longitude >= 9.0 AndAlso Longitude < 21.0) Then Zone = 33
            If (Longitude >= 21.0 AndAlso Longitude < 33.0) Then Zone = 35
            If (Longitude >= 33.0 AndAlso Longitude < 42.0) Then Zone = 37
        End If

        ' The override runs after the exceptions, so any value above -1 wins even where a special
        ' zone applied.
        If iForceUTMZone > -1 Then
            Zone = iForceUTMZone
        End If

        ' Central meridian of the zone in degrees: zone 18 gives 17*6-180+3 = -75, zone 32 gives
        ' 9.
        CentralMeridian = ((Zone - 1) * 6) - 180 + 3

        ccord = GPS_GetTransverseMercator_FromLatLon(Latitude, Longitude, 500000.0, 0.0, CentralMeridian, UTM_Mercator_k0, 0.0, WGS84_a, WGS84_b)

        ' Southern points get a 10,000,000 m false northing so northings stay positive;
        ' GPS_GetLatLonFromUTM removes it again when bLatitudeIsNorth is False.
        If Latitude < 0.0 Then ccord.Northing += 10000000.0
        ccord.Zone = Zone
        ccord.bLatitudeIsNorth = bLatitudeIsNorth
        ' UTM results carry Projection -1, while the Latvia wrapper sets 3059 and the Poland
        ' wrapper leaves it unset.
        ccord.Projection = -1
        Return ccord
    End Function

    ''' <summary>
    ''' Inverse of GPS_GetUTMFromLatLon: rebuilds the zone's central meridian and the hemisphere
    ''' false northing, then runs the inverse projection on WGS84 in metres.
    ''' </summary>
    Private Function GPS_GetLatLonFromUTM(Easting As Double, Northing As Double, Zone As Integer, bLatitudeIsNorth As Boolean) As Form1.eGPSCoordinate
        Dim CentralMeridian As Double
        Dim ccord As Form1.eGPSCoordinate
        Dim falseNorthing As Double = 0.0

        If Not bLatitudeIsNorth Then falseNorthing = 10000000.0
        CentralMeridian = ((Zone - 1) * 6) - 180 + 3

        ccord = GPS_GetLatLon_FromTransverseMercator(Easting, Northing, 500000.0, falseNorthing, CentralMeridian, UTM_Mercator_k0, 0.0, WGS84_a, WGS84_b, 1.0)
        Return ccord
    End Function

    ''' <summary>
    ''' Inverse transverse Mercator: finds the footpoint latitude whose meridian arc matches the
    ''' northing, then corrects it and derives the longitude offset with series in D. The result is
    ''' in degrees, with the central meridian added back.
    ''' </summary>
    Private Function GPS_GetLatLon_FromTransverseMercator(Easting As Double, Northing As Double, FalseEasting As Double, FalseNorthing As Double, CentralMeridian As Double, CentralMeridianScaleFactor As Double, LatitudeOfOrigin As Double, Ellipsoid_A As Double, Ellipsoid_B As Double, Optional dUnitFactor As Double = 1.0) As Form1.eGPSCoordinate
        Dim AlongMeridian0 As Double
        Dim AlongMeridian As Double
        Dim MU As Double
        Dim EPSILON As Double
        Dim Phi1 As Double
        Dim C1 As Double
        Dim T1 As Double
        Dim RHO1 As Double
        Dim N1 As Double
        Dim D As Double
        Dim eSquared As Double
        Dim b_on_a As Double
        Dim ePrimeSquared As Double
        Dim LambdaNought As Double
        Dim PhiNought As Double
        Dim PhiRadians As Double
        Dim LambdaRadians As Double
        Dim ccord As Form1.eGPSCoordinate

        ' dUnitFactor converts grid values given in other units to metres before any use; the
        ' default 1.0 skips the multiplication.
        If dUnitFactor <> 1.0 Then
            Easting *= dUnitFactor
            Northing *= dUnitFactor
            FalseEasting *= dUnitFactor
            FalseNorthing *= dUnitFactor
        End If
        LambdaNought = CentralMeridian * MathPIdiv180 ' Units in radians
        PhiNought = LatitudeOfOrigin * MathPIdiv180 ' Units in radians

        '--- b_on_a >  ratio of polar semi-minor to equatorial semi-major = sqrt(1.0-eSquared)
        '--- b = a  * sqrt (1.0 - eSquared)

        b_on_a = Ellipsoid_B / Ellipsoid_A
        eSquared = 1.0 - ((b_on_a) * (b_on_a))

        ' EPSILON is the series parameter (1-b/a)/(1+b/a), since Sqrt(1-eSquared) equals b_on_a.
        EPSILON = (1.0 - Math.Sqrt(1.0 - eSquared)) / (1.0 + Math.Sqrt(1.0 - eSquared))
        ePrimeSquared = (eSquared) / (1.0 - eSquared)

        ' Length of the meridian arc to the LatitudeOfOrigin
        AlongMeridian0 = Ellipsoid_A * ((1.0 - eSquared / 4.0 - 3.0 * eSquared * eSquared / 64.0 - 5.0 * eSquared * eSquared * eSquared / 256.0) * PhiNought - (3.0 * eSquared / 8.0 + 3.0 * eSquared * eSquared / 32.0 + 45.0 * eSquared * eSquared * eSquared / 1024.0) * Math.Sin(2.0 * PhiNought) + (15.0 * eSquared * eSquared / 256.0 + 45.0 * eSquared * eSquared * eSquared / 1024.0) * Math.Sin(4.0 * PhiNought) - (35.0 * eSquared * eSquared * eSquared / 3072.0) * Math.Sin(6.0 * PhiNought))
        ' The grid northing is unscaled by the central meridian factor and added to the arc length
        ' at the latitude of origin, giving the arc length from the equator.
        AlongMeridian = AlongMeridian0 + (Northing - FalseNorthing) / CentralMeridianScaleFactor

        ' MU is the rectifying latitude: the arc length divided by the same leading coefficient
        ' the forward arc series uses.
        MU = AlongMeridian / (Ellipsoid_A * (1.0 - eSquared / 4.0 - 3.0 * eSquared * eSquared / 64.0 - 5.0 * eSquared * eSquared * eSquared / 256.0))
        ' Phi1, the footpoint latitude, is where the projected point would lie if it were on the
        ' central meridian.
        Phi1 = MU + (3.0 * EPSILON / 2.0 - 27.0 * EPSILON * EPSILON * EPSILON / 32.0) * Math.Sin(2.0 * MU) + (21.0 * EPSILON * EPSILON / 16.0 - 55.0 * EPSILON * EPSILON * EPSILON * EPSILON / 32.0) * Math.Sin(4.0 * MU) + (151.0 * EPSILON * EPSILON * EPSILON / 96.0) * Math.Sin(6.0 * MU)

        N1 = Ellipsoid_A / Math.Sqrt(1.0 - eSquared * Math.Sin(Phi1) * Math.Sin(Phi1))
        T1 = Math.Tan(Phi1) * Math.Tan(Phi1)
        C1 = ePrimeSquared * Math.Cos(Phi1) * Math.Cos(Phi1)
        RHO1 = Ellipsoid_A * (1.0 - eSquared) / Math.Pow(1.0 - eSquared * Math.Sin(Phi1) * Math.Sin(Phi1), 1.5)
        ' D is the easting offset from the false easting, in units of the scaled prime-vertical
        ' radius at the footpoint; D is zero on the central meridian, giving Latitude Phi1 and
        ' Longitude CentralMeridian.
        D = (Easting - FalseEasting) / (N1 * CentralMeridianScaleFactor)

        PhiRadians = Phi1 - (N1 * Math.Tan(Phi1) / RHO1) * (D * D / 2.0 - (5.0 + 3.0 * T1 + 10.0 * C1 - 4.0 * C1 * C1 - 9.0 * ePrimeSquared) * D * D * D * D / 24.0 + (61.0 + 90.0 * T1 + 298.0 * C1 + 45.0 * T1 * T1 - 252.0 * ePrimeSquared - 3.0 * C1 * C1) * D * D * D * D * D * D / 720.0)
        'The longitude calculation
        LambdaRadians = (D - (1.0 + 2.0 * T1 + C1) * D * D * D / 6.0 + (5.0 - 2.0 * C1 + 28.0 * T1 - 3.0 * C1 * C1 + 8.0 * ePrimeSquared + 24.0 * T1 * T1) * D * D * D * D * D / 120.0) / Math.Cos(Phi1)

        ccord.Latitude = PhiRadians * rad2deg
        ' LambdaRadians is an offset from the central meridian, so the origin longitude is added
        ' before converting to degrees.
        ccord.Longitude = (LambdaRadians + LambdaNought) * rad2deg
        Return ccord
    End Function

    ''' <summary>
    ''' Forward transverse Mercator: series in A, the longitude offset scaled by cos(latitude), for
    ''' easting and northing, with the northing measured from the latitude of origin.
    ''' </summary>
    Private Function GPS_GetTransverseMercator_FromLatLon(Latitude As Double, Longitude As Double, FalseEasting As Double, FalseNorthing As Double, CentralMeridian As Double, CentralMeridianScaleFactor As Double, LatitudeOfOrigin As Double, Ellipsoid_A As Double, Ellipsoid_B As Double) As Form1.eCoordinate ' UTM if centralMeridianScaleFactor = 0.9996
        Dim ccord As Form1.eCoordinate
        Dim RadLatitude As Double
        Dim RadLongitude As Double
        Dim RadLatitude0 As Double
        Dim RadCentralMeridian As Double
        Dim AlongMeridian As Double
        Dim AlongMeridian0 As Double
        Dim b_on_a As Double
        Dim eSquared As Double
        Dim N As Double
        Dim T As Double
        Dim C As Double
        Dim A As Double
        Dim ePrimeSquared As Double

        b_on_a = Ellipsoid_B / Ellipsoid_A
        eSquared = 1.0 - ((b_on_a) * (b_on_a))

        ' Only one 360 shift is applied, so -190 becomes 170.
        If Longitude < -180 Then Longitude += 360   ' make sure longitude is between -180 and 180
        If Longitude > +180 Then Longitude -= 360

        RadLatitude = Latitude * MathPIdiv180
        RadLongitude = Longitude * MathPIdiv180
        RadCentralMeridian = CentralMeridian * MathPIdiv180
        RadLatitude0 = LatitudeOfOrigin * MathPIdiv180

        ePrimeSquared = (eSquared) / (1.0 - eSquared)

        '* Calculate the UTM values
        '* Precalculate N (The radius of curvature in the prime vertical), T, and C for Coordinates
        N = Ellipsoid_A / Math.Sqrt(1.0 - eSquared * Math.Sin(RadLatitude) * Math.Sin(RadLatitude))
        T = Math.Tan(RadLatitude) * Math.Tan(RadLatitude)
        C = ePrimeSquared * Math.Cos(RadLatitude) * Math.Cos(RadLatitude)
        ' Example: latitude 0, longitude 10, central meridian 9 gives A of about 0.017453, and
        ' with N = a and T = 0 the easting comes to roughly 611,280.
        A = Math.Cos(RadLatitude) * (RadLongitude - RadCentralMeridian)

        '* Precalculate the length of the meridian arc AlongMeridian0 to the LatitudeOfOrigin
        '* And the length of the meridian arc AlongMeridian to the Latitude.
        AlongMeridian = Ellipsoid_A * ((1.0 - eSquared / 4.0 - 3.0 * eSquared * eSquared / 64.0 - 5.0 * eSquared * eSquared * eSquared / 256.0) * RadLatitude - (3.0 * eSquared / 8.0 + 3.0 * eSquared * eSquared / 32.0 + 45.0 * eSquared * eSquared * eSquared / 1024.0) * Math.Sin(2.0 * RadLatitude) + (15.0 * eSquared * eSquared / 256.0 + 45.0 * eSquared * eSquared * eSquared / 1024.0) * Math.Sin(4.0 * RadLatitude) - (35.0 * eSquared * eSquared * eSquared / 3072.0) * Math.Sin(6.0 * RadLatitude))
        ' With LatitudeOfOrigin 0 every term is zero, so AlongMeridian0 is 0 and the northing is
        ' the scaled arc from the equator.
        AlongMeridian0 = Ellipsoid_A * ((1.0 - eSquared / 4.0 - 3.0 * eSquared * eSquared / 64.0 - 5.0 * eSquared * eSquared * eSquared / 256.0) * RadLatitude0 - (3.0 * eSquared / 8.0 + 3.0 * eSquared * eSquared / 32.0 + 45.0 * eSquared * eSquared * eSquared / 1024.0) * Math.Sin(2.0 * RadLatitude0) + (15.0 * eSquared * eSquared / 256.0 + 45.0 * eSquared * eSquared * eSquared / 1024.0) * Math.Sin(4.0 * RadLatitude0) - (35.0 * eSquared * eSquared * eSquared / 3072.0) * Math.Sin(6.0 * RadLatitude0))

        '* Calculate easting (x)
        ccord.Easting = CentralMeridianScaleFactor * N * (A + (1.0 - T + C) * A * A * A / 6.0 + (5.0 - 18.0 * T + T * T + 72.0 * C - 58.0 * ePrimeSquared) * A * A * A * A * A / 120.0) + FalseEasting

        '* Calculate northing (y)
        ccord.Northing = CentralMeridianScaleFactor * (AlongMeridian - AlongMeridian0 + N * Math.Tan(RadLatitude) * (A * A / 2.0 + (5.0 - T + 9.0 * C + 4.0 * C * C) * A * A * A * A / 24.0 + (61.0 - 58.0 * T + T * T + 600.0 * C - 330.0 * ePrimeSquared) * A * A * A * A * A * A / 720.0)) + FalseNorthing

        ' Zone, hemisphere and projection fields are left for the caller to fill.
        Return ccord
    End Function

    Public Function GPS_Get_Latvia_FromLatLon(Latitude As Double, Longitude As Double) As Form1.eCoordinate
        Dim Ccord As Form1.eCoordinate
        ' Transverse Mercator on WGS84 with central meridian 24, scale 0.9996 and a -6,000,000 m
        ' false northing that shrinks northings by that amount.
        Ccord = GPS_GetTransverseMercator_FromLatLon(Latitude, Longitude, 500000.0, -6000000.0, 24.0, UTM_Mercator_k0, 0.0, WGS84_a, WGS84_b)
        Ccord.bLatitudeIsNorth = False
        Ccord.Projection = 3059
        Return Ccord
    End Function
    ''' <summary>
    ''' Uses the same parameters as GPS_Get_Latvia_FromLatLon, so the two calls invert each other.
    ''' </summary>
    Private Function GPS_GetLatLonFrom_Latvia(Easting As Double, Northing As Double) As Form1.eGPSCoordinate
        Dim Ccord As Form1.eGPSCoordinate
        Ccord = GPS_GetLatLon_FromTransverseMercator(Easting, Northing, 500000.0, -6000000.0, 24.0, UTM_Mercator_k0, 0.0, WGS84_a, WGS84_b, 1.0)
        Return Ccord
    End Function

    Public Function GPS_Get_PolandCS92_FromLatLon(Latitude As Double, Longitude As Double) As Form1.eCoordinate
        Dim ccord As Form1.eCoordinate
        ' Central meridian 19, scale 0.9993 and a -5,300,000 m false northing on WGS84.
        ccord = GPS_GetTransverseMercator_FromLatLon(Latitude, Longitude, 500000.0, -5300000.0, 19.0, 0.9993, 0.0, WGS84_a, WGS84_b)
        ccord.bLatitudeIsNorth = False
        Return ccord
    End Function
    Private Function GPS_GetLatLonFrom_PolandCS92(Easting As Double, Northing As Double) As Form1.eGPSCoordinate
        Dim ccord As Form1.eGPSCoordinate
        ' Mirrors GPS_Get_PolandCS92_FromLatLon's parameters for the reverse direction.
        ccord = GPS_GetLatLon_FromTransverseMercator(Easting, Northing, 500000.0, -5300000.0, 19.0, 0.9993, 0.0, WGS84_a, WGS84_b, 1.0)
        Return ccord
    End Function

    ''' <summary>
    ''' Holds the two ellipsoids' axes together with three translations, three rotations and a scale
    ''' for a seven-parameter Helmert transformation.
    ''' </summary>
    Friend Structure eHelmertTransformationCoefficients
        Public a_in As Double
        Public b_in As Double
        Public a_out As Double
        Public b_out As Double

        Public tx As Double
        Public ty As Double
        Public tz As Double
        Public rx As Double
        Public ry As Double
        Public rz As Double
        Public s1 As Double

        ''' <summary>
        ''' The arguments are copied into the fields in declaration order, so swapping two of them
        ''' goes undetected.
        ''' </summary>
        Public Sub New(_a_in As Double, _b_in As Double, _a_out As Double, _b_out As Double, _tx As Double, _ty As Double, _tz As Double, _rx As Double, _ry As Double, _rz As Double, _s1 As Double)
            a_in = _a_in
            b_in = _b_in
            a_out = _a_out
            b_out = _b_out

            tx = _tx
            ty = _ty
            tz = _tz
            rx = _rx
            ry = _ry
            rz = _rz
            s1 = _s1
        End Sub
    End Structure

End Module
End Namespace
