Namespace DownloadHelper
    ''' <summary>
    ''' Holds the coordinate types that ModuleProjections returns. The form itself is never shown,
    ''' so it has no window and no controls.
    ''' </summary>
    Public Class Form1
        Public Structure eCoordinate
            Public Easting As Double
            Public Northing As Double
            Public Zone As Integer
            Public bLatitudeIsNorth As Boolean
            Public Projection As Integer
        End Structure

        Public Structure eGPSCoordinate
            Public Latitude As Double
            Public Longitude As Double
        End Structure
    End Class
End Namespace
