' Converts colors between sRGB (channels 0–255), CIE XYZ (Y scaled 0–100, D65 white) and CIE
' L*u*v*, and blends colors in Luv space. Every conversion takes and returns a three-element
' Double array in channel order, and no state is shared between calls. RGBtoLUV and LUVtoRGB
' simply chain through XYZ. blendColors mixes two colors in Luv, converts back and clamps each
' channel to 0–255, since the conversions themselves never clamp.
Namespace Cartography
    Public Class Colors
        ''' <summary>
        ''' Returns a random color code from the basic MW colors. In tables this is often represented as color * 1000 + alpha.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function randomMWColor() As UInteger
            ' Randomize reseeds from the timer on each call. Int(Rnd() * 255) yields 0–254, so 255
            ' is never drawn.
            Randomize()
            Dim r As Integer = Int(Rnd() * 255)
            Dim g As Integer = Int(Rnd() * 255)
            Dim b As Integer = Int(Rnd() * 255)
            ' RGB packs r into the low byte, then g, then b (r + g*256 + b*65536), which is never
            ' negative.
            Dim RGBCode As Integer = RGB(r, g, b)

            Return Convert.ToUInt32(RGBCode)
        End Function

        Public Shared Function LUVtoXYZ(LUV As Double()) As Double()
            Dim L As Double = LUV(0), U As Double = LUV(1), V As Double = LUV(2)
            ' Inverts L = 116·f(Y) − 16, using the cube above the threshold and the linear segment
            ' below it. For example, L = 100 gives Ys = 1, then sY = 100.
            Dim Ys As Double = (L + 16) / 116
            If (Ys ^ 3 > 0.008856) Then
                Ys = Ys ^ 3
            Else
                Ys = (Ys - 16 / 116) / 7.787
            End If

            Dim refX As Double = 95.047
            Dim refY As Double = 100
            Dim refZ As Double = 108.883

            'Derived ref points
            Dim refU As Double = 4 * refX / (refX + 15 * refY + 3 * refZ)
            ' For this white, refU ≈ 0.1978 and refV ≈ 0.4683.
            Dim refV As Double = 9 * refY / (refX + 15 * refY + 3 * refZ)

            ' L of 0 is black, where U and V add nothing (and the divisions are undefined).
            Dim sU As Double = If(L = 0, 0, U / (13 * L)) + refU
            Dim sV As Double = If(L = 0, 0, V / (13 * L)) + refV

            Dim sY As Double = Ys * 100

            ' The denominator reduces to −4·sV, so this is X = 9·Y·u′ / (4·v′).
            Dim sX As Double = -(9 * sY * sU) / ((sU - 4) * sV - sU * sV)
            ' Solves v′ = 9Y / (X + 15Y + 3Z) for Z.
            Dim sZ As Double = (9 * sY - 15 * sV * sY - sV * sX) / (3 * sV)

            Return {sX, sY, sZ}
        End Function

        Public Shared Function XYZtoRGB(XYZ As Double()) As Double()
            ' Input is divided by 100 so that white (Y = 100) maps to linear 1.0 before the sRGB
            ' matrix.
            Dim X As Double = XYZ(0) / 100, Y As Double = XYZ(1) / 100, Z As Double = XYZ(2) / 100
            Dim R As Double = X * 3.2406 + Y * -1.5372 + Z * -0.4986
            Dim G As Double = X * -0.9689 + Y * 1.8758 + Z * 0.0415
            Dim B As Double = X * 0.0557 + Y * -0.204 + Z * 1.057
            ' sRGB gamma encoding, linear below 0.0031308. Out-of-gamut inputs can give results
            ' below 0 or above 255, because nothing clamps here.
            If (R > 0.0031308) Then
                R = 1.055 * (R ^ (1 / 2.4)) - 0.055
            Else
                R = 12.92 * R
            End If
            If (G > 0.0031308) Then
                G = 1.055 * (G ^ (1 / 2.4)) - 0.055
            Else
                G = 12.92 * G
            End If
            If (B > 0.0031308) Then
                B = 1.055 * (B ^ (1 / 2.4)) - 0.055
            Else
                B = 12.92 * B
            End If

            Dim sR As Double = R * 255, sG As Double = G * 255, sB As Double = B * 255

            Return {sR, sG, sB}
        End Function

        Public Shared Function XYZtoLUV(XYZ As Double()) As Double()
            Dim X As Double = XYZ(0), Y As Double = XYZ(1), Z As Double = XYZ(2)
            ' u' and v' chromaticity. All-zero XYZ (black, whose L is 0) would make these 0/0,
            ' so they are taken as 0 there.
            Dim uvDenominator As Double = X + 15 * Y + 3 * Z
            Dim U As Double = If(uvDenominator = 0, 0, 4 * X / uvDenominator)
            Dim V As Double = If(uvDenominator = 0, 0, 9 * Y / uvDenominator)

            Dim Ys As Double = Y / 100
            ' Cube root above the threshold, linear segment below. For white, Y = 100 gives Ys =
            ' 1, L = 100, and since u′ = refU, U = V = 0.
            If (Ys > 0.008856) Then
                Ys = Ys ^ (1 / 3)
            Else
                Ys = 7.787 * Ys + 16 / 116
            End If

            Dim refX As Double = 95.047
            Dim refY As Double = 100
            Dim refZ As Double = 108.883


            'Derived ref points
            Dim refU As Double = 4 * refX / (refX + 15 * refY + 3 * refZ)
            Dim refV As Double = 9 * refY / (refX + 15 * refY + 3 * refZ)

            Dim sL As Double = 116 * Ys - 16
            Dim sU As Double = 13 * sL * (U - refU)
            Dim sV As Double = 13 * sL * (V - refV)

            Return {sL, sU, sV}
        End Function

        Public Shared Function RGBtoXYZ(RGB As Double()) As Double()
            Dim R(2) As Double

            For i As Integer = 0 To 2
                R(i) = RGB(i) / 255

                ' Undoes sRGB gamma before the linear matrix. For example, 255 → 1 → 100, so white
                ' gives X ≈ 95.05, Y = 100, Z ≈ 108.9, matching the reference white.
                If (R(i) > 0.04045) Then
                    R(i) = ((R(i) + 0.055) / 1.055) ^ 2.4
                Else
                    R(i) /= 12.92
                End If

                R(i) *= 100
            Next

            Dim sR As Double = R(0), sG As Double = R(1), sB As Double = R(2)

            Dim X As Double = sR * 0.4124 + sG * 0.3576 + sB * 0.1805
            Dim Y As Double = sR * 0.2126 + sG * 0.7152 + sB * 0.0722
            Dim Z As Double = sR * 0.0193 + sG * 0.1192 + sB * 0.9505

            Return {X, Y, Z}
        End Function

        Public Shared Function RGBtoLUV(RGB As Double()) As Double()
            Return XYZtoLUV(RGBtoXYZ(RGB))
        End Function

        Public Shared Function LUVtoRGB(LUV As Double()) As Double()
            Return XYZtoRGB(LUVtoXYZ(LUV))
        End Function

        Public Shared Function blendColors(color1 As System.Drawing.Color, color2 As System.Drawing.Color, c2prop As Double) As System.Drawing.Color
            ' c2prop = 0 returns color1's values and 1 returns color2's; values outside 0–1
            ' extrapolate.
            Dim c1prop As Double = 1 - c2prop
            Dim c1Array() As Double = RGBtoLUV({color1.R, color1.G, color1.B})
            Dim c2Array() As Double = RGBtoLUV({color2.R, color2.G, color2.B})
            Dim cBlend(2) As Double
            For i As Integer = 0 To 2
                ' Each of L, u, v is mixed linearly by the two proportions.
                cBlend(i) = c1Array(i) * c1prop + c2Array(i) * c2prop
            Next
            Dim blendRGB() As Double = LUVtoRGB(cBlend)
            ' Alpha is mixed linearly in the same proportions, outside the Luv conversion.
            Dim alpha As Double = color1.A * c1prop + color2.A * c2prop
            Dim colorArray() As Double = {alpha, blendRGB(0), blendRGB(1), blendRGB(2)}
            Dim colorVals(3) As Integer
            For i As Integer = 0 To 3
                ' CInt rounds to the nearest integer (halves to even). The clamp catches
                ' out-of-gamut results, and the order alpha, R, G, B matches FromArgb.
                colorVals(i) = CInt(colorArray(i))
                If colorVals(i) < 0 Then colorVals(i) = 0
                If colorVals(i) > 255 Then colorVals(i) = 255
            Next
            Return System.Drawing.Color.FromArgb(colorVals(0), colorVals(1), colorVals(2), colorVals(3))
        End Function

    End Class
End Namespace
