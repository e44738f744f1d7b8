' Usage: dotnet run --project examples/Projections -- <latitude> <longitude>
' Prints the point in UTM, in the Latvian grid and in Poland's CS92.
Module Program
    ''' <summary>
    ''' Expects latitude, then longitude, in decimal degrees. Fewer than two arguments raise
    ''' IndexOutOfRangeException, and non-numeric text raises FormatException.
    ''' </summary>
    Sub Main(args As String())
        ' InvariantCulture keeps the period as the decimal separator on every locale.
        Dim latitude As Double = Double.Parse(args(0), CultureInfo.InvariantCulture)
        Dim longitude As Double = Double.Parse(args(1), CultureInfo.InvariantCulture)

        ' Passing -1 lets the coordinates pick the zone, while the tests show a positive value
        ' forcing that zone.
        Dim utm = ModuleProjections.GPS_GetUTMFromLatLon(latitude, longitude, -1)
        ' F3 prints metres to the millimetre, and Sydney would print as zone 56S.
        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "UTM zone {0}{1}: E {2:F3} N {3:F3}", utm.Zone, If(utm.bLatitudeIsNorth, "N", "S"), utm.Easting, utm.Northing))
        Dim latvia = ModuleProjections.GPS_Get_Latvia_FromLatLon(latitude, longitude)
        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Latvia (EPSG {0}): E {1:F3} N {2:F3}", latvia.Projection, latvia.Easting, latvia.Northing))
        Dim poland = ModuleProjections.GPS_Get_PolandCS92_FromLatLon(latitude, longitude)
        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Poland CS92: E {0:F3} N {1:F3}", poland.Easting, poland.Northing))
    End Sub
End Module
