' Converts System.Drawing colors to and from three value types (HSL, HSV and HCL). It also offers
' lightness, hue, saturation, alpha, blend, invert and grayscale adjustments, WCAG contrast
' measures and hex text conversion. The structures only store components that their constructors
' have already bounded, and the numeric conversions are delegated to ColorMath. MakeReadable
' builds on the rest of the module: it measures the contrast of text composited onto the
' background, then shifts HSL lightness in fixed steps, first one way and then the other. As a
' last resort it tries black and white.
Imports System.Runtime.CompilerServices

' Structs

Public Structure HslColor
    ''' <summary>
    ''' Matiz  0 .. 360 °
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly H As Double
    ''' <summary>
    ''' Saturação 0 .. 1
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly S As Double
    ''' <summary>
    ''' Luminosidade 0 .. 1
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly L As Double

    ''' <summary>
    ''' Every HslColor goes through this constructor, including those built by Lighten, Darken,
    ''' RotateHue and Saturate. Those callers can therefore pass a hue beyond 360 or a negative one
    ''' and still get a usable value.
    ''' </summary>
    Public Sub New(hue As Double, sat As Double, light As Double)
        Me.H = ColorMath.NormalizeHue(hue)
        Me.S = ColorMath.Clamp01(sat)
        Me.L = ColorMath.Clamp01(light)
    End Sub
    Public Overrides Function ToString() As String
        Return $"HSL(H={H:0.##}°, S={S:0.###}, L={L:0.###})"
    End Function
End Structure

Public Structure HsvColor
    ''' <summary>
    ''' Matiz 0 .. 360 °
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly H As Double
    ''' <summary>
    ''' Saturação 0 .. 1
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly S As Double
    ''' <summary>
    ''' Valor (Brilho) 0 .. 1
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly V As Double

    Public Sub New(hue As Double, sat As Double, value As Double)
        Me.H = ColorMath.NormalizeHue(hue)
        Me.S = ColorMath.Clamp01(sat)
        Me.V = ColorMath.Clamp01(value)
    End Sub
    Public Overrides Function ToString() As String
        Return $"HSV(H={H:0.##}°, S={S:0.###}, V={V:0.###})"
    End Function
End Structure

Public Structure HclColor
    ''' <summary>
    ''' Matiz 0 .. 360 °
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly H As Double
    ''' <summary>
    ''' Croma  0 .. 1 (>1 para cores muito vivas podem aparecer)
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly C As Double
    ''' <summary>
    ''' Luminosidade  0 .. 100  (escala perceptual CIELAB)
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly L As Double

    ''' <summary>
    ''' Chroma is floored at zero but has no upper bound. Lightness is held to the 0..100 scale
    ''' rather than the 0..1 scale used by HslColor and HsvColor.
    ''' </summary>
    Public Sub New(hue As Double, chroma As Double, lightness As Double)
        Me.H = ColorMath.NormalizeHue(hue)
        Me.C = Math.Max(0.0, chroma)
        Me.L = Math.Max(0.0, Math.Min(100.0, lightness))
    End Sub
    Public Overrides Function ToString() As String
        Return $"HCL(H={H:0.##}°, C={C:0.###}, L={L:0.###})"
    End Function
End Structure

Public Module SuperColors

    ' Conversões do espaço padrão RGB (System.Drawing.Color) para HSL, HSV e HCL

    <Runtime.CompilerServices.Extension()>
    Public Function ToHSL(c As Color) As HslColor
        Dim hue, sat, light As Double
        ColorMath.RgbToHsl(c, hue, sat, light)
        Return New HslColor(hue, sat, light)
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function ToHSV(c As Color) As HsvColor
        Dim hue, sat, val As Double
        ColorMath.RgbToHsv(c, hue, sat, val)
        Return New HsvColor(hue, sat, val)
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function ToHCL(c As Color) As HclColor
        ' The tuple comes back in L, C, H order, while the HclColor constructor takes hue, chroma,
        ' lightness, so the items are passed in reverse.
        Dim lch = ColorMath.RgbToLch(c)   ' L 0..100, C, H 0..360
        Return New HclColor(lch.Item3, lch.Item2, lch.Item1)
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function FromHSL(hsl As HslColor, Optional alpha As Integer? = Nothing) As Color
        ' With no alpha given, the result is fully opaque (255) rather than keeping any alpha from
        ' an earlier color.
        Dim a = If(alpha.HasValue, ColorMath.ClampByte(alpha.Value), 255)
        Dim rgb = ColorMath.HslToRgb(hsl.H, hsl.S, hsl.L)
        Return Color.FromArgb(a, rgb.R, rgb.G, rgb.B)
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function FromHSV(hsv As HsvColor, Optional alpha As Integer? = Nothing) As Color
        Dim a = If(alpha.HasValue, ColorMath.ClampByte(alpha.Value), 255)
        Dim rgb = ColorMath.HsvToRgb(hsv.H, hsv.S, hsv.V)
        Return Color.FromArgb(a, rgb.R, rgb.G, rgb.B)
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function FromHCL(hcl As HclColor, Optional alpha As Integer? = Nothing) As Color
        Dim a = If(alpha.HasValue, ColorMath.ClampByte(alpha.Value), 255)
        Dim rgb = ColorMath.LchToRgb(hcl.L, hcl.C, hcl.H)
        Return Color.FromArgb(a, rgb.R, rgb.G, rgb.B)
    End Function

    ' Ajustes perceptuais

    <Runtime.CompilerServices.Extension()>
    Public Function Adjust(c As Color, percent As Double) As Color

        ' Maps percent onto lightness along one scale: 0 gives white, 50 leaves the color
        ' unchanged and 100 gives black. Hue and saturation are reused exactly as RgbToHsl
        ' returned them.
        Dim hue, sat, light As Double
        ColorMath.RgbToHsl(c, hue, sat, light)

        ' Example with light 0.4: percent 25 gives t 0.25 and u 0.5, so newLight is 0.4 + 0.6 *
        ' 0.5 = 0.7. Percent 75 gives u 0.5 and newLight 0.2. Percent outside 0..100 pushes
        ' newLight past the ends, which the Clamp01 below absorbs.
        Dim t As Double = percent / 100.0
        Dim newLight As Double
        If (t < 0.5) Then
            Dim u As Double = t / 0.5
            newLight = light + (1.0 - light) * (1.0 - u)
        ElseIf (t > 0.5) Then
            Dim u As Double = (t - 0.5) / 0.5
            newLight = light * (1.0 - u)
        Else
            newLight = light
        End If

        Dim rgb = ColorMath.HslToRgb(hue, sat, ColorMath.Clamp01(newLight))
        Return Color.FromArgb(c.A, rgb.R, rgb.G, rgb.B)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Lighten(c As Color, amount As Double) As Color
        Dim hsl = ToHSL(c)
        ' Moves lightness that fraction of the way toward 1. With L 0.4 and amount 0.5 the new L
        ' is 0.7, and amount is clamped so the result never passes white.
        Dim newL = hsl.L + (1.0 - hsl.L) * ColorMath.Clamp01(amount)
        Return FromHSL(New HslColor(hsl.H, hsl.S, newL), c.A)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Darken(c As Color, amount As Double) As Color
        Dim hsl = ToHSL(c)
        ' Scales lightness down by the fraction. With L 0.4 and amount 0.5 the new L is 0.2, and
        ' amount 1 always gives L 0.
        Dim newL = hsl.L * (1.0 - ColorMath.Clamp01(amount))
        Return FromHSL(New HslColor(hsl.H, hsl.S, newL), c.A)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function RotateHue(c As Color, degrees As Double) As Color
        Dim hsl = ToHSL(c)
        ' The sum may leave 0..360, and the HslColor constructor brings it back into range.
        Return FromHSL(New HslColor(hsl.H + degrees, hsl.S, hsl.L), c.A)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Saturate(c As Color, amount As Double) As Color
        Dim hsl = ToHSL(c)
        ' Adds amount directly, so a negative amount lowers saturation; the total is clamped to
        ' 0..1.
        Dim newS = ColorMath.Clamp01(hsl.S + amount)
        Return FromHSL(New HslColor(hsl.H, newS, hsl.L), c.A)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Desaturate(c As Color, amount As Double) As Color
        ' The sign of amount is discarded, so both 0.2 and -0.2 lower saturation by 0.2.
        Return Saturate(c, -Math.Abs(amount))
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function WithAlpha(c As Color, alpha As Integer) As Color
        Return Color.FromArgb(ColorMath.ClampByte(alpha), c.R, c.G, c.B)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Blend(c As Color, other As Color, t As Double) As Color
        ' Linear interpolation per channel, alpha included. t 0 returns c's channels and t 1
        ' returns other's. Example: R 0 to 255 at t 0.5 gives 127.5, which CInt rounds to 128.
        Dim u As Double = ColorMath.Clamp01(t)
        Dim a As Integer = CInt(c.A + (CInt(other.A) - c.A) * u)
        Dim r As Integer = CInt(c.R + (CInt(other.R) - c.R) * u)
        Dim g As Integer = CInt(c.G + (CInt(other.G) - c.G) * u)
        Dim b As Integer = CInt(c.B + (CInt(other.B) - c.B) * u)
        Return Color.FromArgb(ColorMath.ClampByte(a), ColorMath.ClampByte(r), ColorMath.ClampByte(g), ColorMath.ClampByte(b))
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Invert(c As Color) As Color
        Return Color.FromArgb(c.A, 255 - c.R, 255 - c.G, 255 - c.B)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToGrayscale(c As Color) As Color
        ' Weights the 0..255 channel values directly with the 0.2126/0.7152/0.0722 luminance
        ' coefficients. They sum to 1, so white stays 255 and black stays 0; alpha is kept.
        Dim y As Integer = CInt(0.2126 * c.R + 0.7152 * c.G + 0.0722 * c.B)
        Dim v = ColorMath.ClampByte(y)
        Return Color.FromArgb(c.A, v, v, v)
    End Function

    ' Acessibilidade (WCAG)

    <Runtime.CompilerServices.Extension()>
    Public Function RelativeLuminance(c As Color) As Double
        Return ColorMath.RelativeLuminance(c)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ContrastRatio(c As Color, other As Color) As Double
        Dim l1 = RelativeLuminance(c)
        Dim l2 = RelativeLuminance(other)
        Dim lighter = Math.Max(l1, l2)
        Dim darker = Math.Min(l1, l2)
        ' The ratio is symmetric because the lighter luminance is always on top. It runs from 1
        ' (equal luminance) to 21 for black against white: 1.05 / 0.05.
        Return (lighter + 0.05) / (darker + 0.05)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function BestForeground(background As Color,
                               Optional dark As Color? = Nothing,
                               Optional light As Color? = Nothing) As Color

        Dim d = If(dark.HasValue, dark.Value, Color.Black)
        Dim l = If(light.HasValue, light.Value, Color.White)

        Dim crDark = ContrastRatio(background, d)
        Dim crLight = ContrastRatio(background, l)

        ' A tie favours the dark candidate.
        Return If(crDark >= crLight, d, l)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToHex(c As Color, Optional includeAlpha As Boolean = False) As String
        ' Each byte is written as two uppercase hex digits, so the output is always 7 or 9
        ' characters including the leading #.
        If includeAlpha Then
            Return String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", c.A, c.R, c.G, c.B)
        Else
            Return String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
        End If
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function FromHex(hex As String) As Color

        If hex Is Nothing Then Throw New ArgumentNullException(NameOf(hex))
        ' Surrounding whitespace and a single leading # are optional. Any non-hex digit makes the
        ' parse calls throw.
        Dim s = hex.Trim()
        If s.StartsWith("#") Then s = s.Substring(1)

        ' Each digit is doubled, so F0A becomes FF, 00, AA. Both short and six-digit forms yield
        ' alpha 255.
        If s.Length = 3 Then
            ' expande #RGB para #RRGGBB
            Dim r = Convert.ToInt32(New String(s(0), 2), 16)
            Dim g = Convert.ToInt32(New String(s(1), 2), 16)
            Dim b = Convert.ToInt32(New String(s(2), 2), 16)
            Return Color.FromArgb(255, r, g, b)
        ElseIf s.Length = 6 Then
            Dim r = Integer.Parse(s.Substring(0, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
            Dim g = Integer.Parse(s.Substring(2, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
            Dim b = Integer.Parse(s.Substring(4, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
            Return Color.FromArgb(255, r, g, b)
        ElseIf s.Length = 8 Then
            ' The eight-digit form puts alpha first (AARRGGBB), not last.
            Dim a = Integer.Parse(s.Substring(0, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
            Dim r = Integer.Parse(s.Substring(2, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
            Dim g = Integer.Parse(s.Substring(4, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
            Dim b = Integer.Parse(s.Substring(6, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
            Return Color.FromArgb(a, r, g, b)
        Else
            Throw New FormatException("Invalid hex color. Expected RGB(3), RRGGBB(6), or AARRGGBB(8) hex digits.")
        End If
    End Function


    ''' <summary>
    ''' Gera, a partir de uma cor de texto e uma cor de fundo, uma cor de
    ''' texto cujo contraste é igual ou superior ao padrão da especificação
    ''' WCAG guidelines para o target.
    ''' <para>O padrão é o 4,5:1 do nível<c> AA </c>para textos normais.</para>
    ''' <para>Use 3.0:1 para texto grande (bold ≥14 pt ou ≥ 18 pt regular), e
    ''' 7.0:1 para o AAA.</para>.
    ''' <para>
    ''' Texto parceialmente transparente é composto sobre o fundo por padrão.
    ''' </para>
    ''' </summary>
    ''' <param name="textColor">Cor inicial do texto.</param>
    ''' <param name="background">A cor de fundo.</param>
    ''' <param name="minContrast">Contraste minimo.</param>
    ''' <param name="maxIterations">Número máximo de iterações em cada sentido.</param>
    ''' <returns>Cor legível (original ou ajustada), com o mesmo matiz e saturão do original.</returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function MakeReadable(textColor As Color, background As Color, Optional minContrast As Double = 4.5, Optional maxIterations As Integer = 48) As Color

        ' A ratio below 1 cannot occur, and at least one iteration keeps stepL finite.
        If minContrast < 1.0 Then minContrast = 1.0
        If maxIterations < 1 Then maxIterations = 1

        Dim textAlpha As Integer = textColor.A
        ' Contrast is judged on what is actually seen. Translucent text is first composited over
        ' the background, but the color returned keeps the text's own alpha.
        Dim effectiveText = If(textAlpha = 255, textColor, CompositeOver(background, textColor))

        ' If no step improves the contrast, the original text color is the one returned.
        Dim bestColor = textColor
        Dim bestContrast = ContrastRatio(effectiveText, background)
        If bestContrast >= minContrast Then Return textColor

        ' Estratégia: manter matiz e saturação, ajustar só a luminosidade (L) na direção
        ' que mais aumenta o contraste, com varredura linear em cada sentido.
        Dim baseHsl = ToHSL(textColor)
        Dim bgLum = RelativeLuminance(background)
        Dim textLum = RelativeLuminance(effectiveText)
        ' Against a brighter background the first sweep darkens (-1), otherwise it lightens (+1).
        ' With maxIterations 48 each step moves L by 1/48, enough to cover the whole 0..1 range.
        Dim preferDarken As Integer = If(bgLum > textLum, -1, +1)
        Dim stepL As Double = 1.0 / maxIterations

        ' bestColor and bestContrast are passed ByRef. The reverse sweep therefore starts from,
        ' and can only improve on, the best value the first sweep found.
        ImproveByShiftingLightness(baseHsl, textAlpha, background, minContrast, maxIterations, stepL, preferDarken, bestColor, bestContrast)
        If bestContrast < minContrast Then
            ImproveByShiftingLightness(baseHsl, textAlpha, background, minContrast, maxIterations, stepL, -preferDarken, bestColor, bestContrast)
        End If

        ' Último recurso (retoma preto/branco puros) se ainda não atingiu o minimo
        If bestContrast < minContrast Then
            ' The black and white fallbacks keep the text's alpha, so they are composited just
            ' like the sweep candidates.
            Dim bl = Color.FromArgb(textAlpha, Color.Black)
            Dim wh = Color.FromArgb(textAlpha, Color.White)
            Dim blEff = If(textAlpha = 255, bl, CompositeOver(background, bl))
            Dim whEff = If(textAlpha = 255, wh, CompositeOver(background, wh))
            Dim crBl = ContrastRatio(blEff, background)
            Dim crWh = ContrastRatio(whEff, background)

            ' Black wins ties with white. Either one replaces the current best only when it
            ' strictly improves on it, so the result can still fall short of minContrast.
            If crBl >= crWh AndAlso crBl > bestContrast Then
                bestColor = bl : bestContrast = crBl
            ElseIf crWh > bestContrast Then
                bestColor = wh : bestContrast = crWh
            End If
        End If

        Return bestColor
    End Function

    ''' <summary> Varre L na <paramref name="direction"/> dada e guarda
    ''' o melhor resultado que satisfaça o contraste </summary>
    ''' <param name="baseHsl"></param>
    ''' <param name="alpha"></param>
    ''' <param name="background"></param>
    ''' <param name="minContrast"></param>
    ''' <param name="maxIterations"></param>
    ''' <param name="stepSize"></param>
    ''' <param name="direction"></param>
    ''' <param name="best"></param>
    ''' <param name="bestContrast"></param>
    Private Sub ImproveByShiftingLightness(baseHsl As HslColor, alpha As Integer, background As Color,
                            minContrast As Double, maxIterations As Integer, stepSize As Double,
                            direction As Integer, ByRef best As Color, ByRef bestContrast As Double)
        ' Every candidate is measured from the base lightness, not from the previous candidate, so
        ' step i lies exactly i * stepSize away.
        For i = 1 To maxIterations
            Dim newL = ColorMath.Clamp01(baseHsl.L + CDbl(direction * i) * stepSize)
            Dim candidate = FromHSL(New HslColor(baseHsl.H, baseHsl.S, newL), alpha)
            Dim candidateEff = If(alpha = 255, candidate, CompositeOver(background, candidate))
            Dim cr = ContrastRatio(candidateEff, background)

            ' Only a strict improvement is kept. The sweep stops at the first step that both
            ' improves and meets minContrast, which is the smallest lightness shift found in this
            ' direction.
            If cr > bestContrast Then
                best = candidate
                bestContrast = cr
                If bestContrast >= minContrast Then Return ' basta atingir o minimo
            End If

            ' Once L is clamped at 0 or 1, later steps would produce the same candidate, so the
            ' sweep ends.
            If newL <= 0 OrElse newL >= 1 Then Return ' encostou no limite, não adianta continuar
        Next
    End Sub

    ''' <summary>
    ''' Standard "over" compositing onto an opaque result; the background's own alpha is ignored.
    ''' Example: foreground R 255 at alpha 128 over background R 0 gives 255 * 128/255 = 128.
    ''' </summary>
    Private Function CompositeOver(background As Color, foreground As Color) As Color
        Dim a As Double = foreground.A / 255.0
        Dim r As Integer = CInt(background.R + (CInt(foreground.R) - background.R) * a)
        Dim g As Integer = CInt(background.G + (CInt(foreground.G) - background.G) * a)
        Dim b As Integer = CInt(background.B + (CInt(foreground.B) - background.B) * a)
        r = ColorMath.ClampByte(r)
        g = ColorMath.ClampByte(g)
        b = ColorMath.ClampByte(b)
        Return Color.FromArgb(255, r, g, b)
    End Function

End Module
