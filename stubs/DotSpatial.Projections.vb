' Stands in for DotSpatial.Projections, which no registry serves: a projection is the Esri
' well-known text of a .prj file, kept as it is, with its name, its kind and its linear unit read
' from that text. Nothing here reprojects.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace DotSpatial.Projections

    Public Class LinearUnit
        Public Property Name As String
        ''' <summary>
        ''' Metres in one unit.
        ''' </summary>
        Public Property Meters As Double
    End Class

    Public Class ProjectionInfo
        Private ReadOnly pEsri As String

        Friend Sub New(esriString As String)
            pEsri = If(esriString, "").Trim()
            Dim nameMatch = Regex.Match(pEsri, "^\w+\[\s*""([^""]*)""")
            If nameMatch.Success Then Name = nameMatch.Groups(1).Value
            ' The last UNIT of the text is the coordinate system's own: the linear unit of a
            ' projected system, the angular unit of a geographic one.
            Dim units = Regex.Matches(pEsri, "UNIT\[\s*""([^""]*)""\s*,\s*([-+0-9.eE]+)", RegexOptions.IgnoreCase)
            Unit = New LinearUnit With {.Name = "Meter", .Meters = 1}
            If units.Count > 0 Then
                Dim u = units(units.Count - 1)
                Unit.Name = u.Groups(1).Value
                Unit.Meters = Double.Parse(u.Groups(2).Value, CultureInfo.InvariantCulture)
                ' An angle unit is given in radians; along the equator of the GRS 1980 ellipsoid
                ' it spans that many radii.
                If IsLatLon Then Unit.Meters *= 6378137.0
            End If
        End Sub

        Public Property Name As String

        Public ReadOnly Property IsLatLon As Boolean
            Get
                Return pEsri.StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property Unit As LinearUnit

        ''' <summary>
        ''' The unit's name in the plural ("Meters", "Feet"): every caller asks for a quantity of 2,
        ''' so quantity is not read.
        ''' </summary>
        Public Function GetUnitText(quantity As Double) As String
            If Unit.Name.StartsWith("Foot") Then Return "Feet" & Unit.Name.Substring(4)
            Return Unit.Name & "s"
        End Function

        Public Function ToEsriString() As String
            Return pEsri
        End Function
    End Class

    Public Class KnownCoordinateSystems
        Public Class Projected
            Public Class UtmNad1983
                Public Shared ReadOnly Property NAD1983UTMZone10N As ProjectionInfo
                    Get
                        Return New ProjectionInfo("PROJCS[""NAD_1983_UTM_Zone_10N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-123.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
                    End Get
                End Property
            End Class
        End Class
    End Class

End Namespace
