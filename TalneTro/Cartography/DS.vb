' Builds a DotSpatial polygon scheme that colors features by a value field split into numColors
' equal bands over 0–1. Band colors are blended from lowColor to highColor through
' Colors.blendColors. Each band gets a filter expression on the field and a legend label formatted
' by Numbers.numToText. The scheme's existing first category is restyled as the "No Data" entry,
' and the bands are appended after it.
Imports DotSpatial.Data
Imports DotSpatial.Symbology
Imports DotSpatial.Controls
Imports DotSpatial.Topology
Imports TalneTro.Data
Imports TalneTro.Cartography.Colors

Namespace Cartography
    Public Class DS

        Public Shared Function unitGradientScheme(FS As FeatureSet, valueField As String, lowColor As Color, highColor As Color, numColors As Double, outlineColor As Color, outlineWidth As Integer, noDataColor As Color, sigDigits As Integer) As IPolygonScheme
            Dim PS As IPolygonScheme = New PolygonScheme()
            PS.Categories(0).Symbolizer.SetFillColor(noDataColor)
            PS.Categories(0).Symbolizer.SetOutline(outlineColor, outlineWidth)
            PS.Categories(0).LegendText = "No Data"

            Dim catColor As Color
            Dim cat As PolygonCategory
            Dim valFilterLow As Double, valFilterHigh As Double, legendValLow As Double, legendValHigh As Double
            Dim filterString As String, legendText As String, legendValLowText As String, legendValHighText As String
            ' If numColors is below 1, no bands are added and only the no-data category remains.
            For i = 0 To numColors - 1
                ' Proportion i / (numColors - 1) makes the first band exactly lowColor and the
                ' last exactly highColor; a single band is lowColor.
                catColor = blendColors(lowColor, highColor, If(numColors > 1, i / (numColors - 1), 0))
                cat = New PolygonCategory(catColor, outlineColor, outlineWidth)
                ' Equal-width bands: with numColors = 4, band i = 1 covers 0.25 to 0.5.
                valFilterLow = i / numColors
                valFilterHigh = (i + 1) / numColors
                legendValLow = valFilterLow
                legendValHigh = valFilterHigh
                legendValLowText = Numbers.numToText(legendValLow, sigDigits)
                legendValHighText = Numbers.numToText(legendValHigh, sigDigits)
                ' The first band has no lower bound and the last no upper bound, so values outside
                ' 0–1 still land in an end band. With numColors = 1, Case 0 matches first, so the
                ' only filter is "< 1".
                Select Case i
                    Case 0
                        ' Str always writes a period as the decimal separator and puts a leading
                        ' space before non-negative numbers, e.g. " 0.25".
                        filterString = "(" + valueField + " < " + Str(valFilterHigh) + ")"
                    Case numColors - 1
                        filterString = "(" + valueField + " >= " + Str(valFilterLow) + ")"
                    Case Else
                        filterString = "(" + valueField + " >= " + Str(valFilterLow) + ") AND (" + valueField + " < " + Str(valFilterHigh) + ")"
                End Select
                ' End-band labels still show the nominal bounds, such as 0 – 0.25, although their
                ' filters are open-ended.
                legendText = legendValLowText + " - " + legendValHighText
                cat.FilterExpression = filterString
                cat.LegendText = legendText
                PS.AddCategory(cat)
            Next

            Return PS
        End Function

    End Class
End Namespace
