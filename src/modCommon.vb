Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles

''' <summary>
''' Groups the helpers that custom-drawn controls call from their paint code. Colour maths feeds the
''' button and glass renderers, and the timing functions feed the lerp and easing functions that
''' drive animations. All timing goes through TickCount, which starts one shared Stopwatch on first
''' use, so every time value is milliseconds since that first call and Scalar_GetTimePosition needs
''' a start time read from the same clock. The glass routines share GetPath and GetPath_Inner, so
''' outlines built once can be passed to the back, fore, frame and focus passes, which DrawGlass
''' runs in that order so later passes paint over earlier ones. Control capture walks a control tree
''' back to front and hands RichTextBox controls to a native EM_FORMATRANGE render.
''' </summary>
Public Module modCommon

    ''' <summary>
    ''' WM_USER is the first message number reserved for control-specific messages; EM_FORMATRANGE
    ''' is built from it and is sent only by Control_DrawToBitmap to lay rich text out into a device
    ''' context.
    ''' </summary>
    Private Const WM_USER As Integer = 1024
    Private Const EM_FORMATRANGE As Integer = WM_USER + 57
    ''' <summary>
    ''' Sent with False to stop a window repainting and with True to allow it again; SuspendDrawing
    ''' and ResumeDrawing are the only senders, and a window left at False stays frozen until the
    ''' matching resume.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = 11

    ''' <summary>
    ''' Shared clock behind every timing helper. It stays Nothing until TickCount first runs, then
    ''' keeps running for the life of the process because nothing in the module stops or resets it.
    ''' </summary>
    Private _Stopwatch As Stopwatch
    ''' <summary>
    ''' Stopwatch ticks per millisecond, kept as a Single and set once beside _Stopwatch; TickCount
    ''' divides ElapsedTicks by it, so a Frequency of 10,000,000 gives 10,000 and 25,000,000 elapsed
    ''' ticks read as 2,500 ms.
    ''' </summary>
    Private _StopwatchModifier As Single

#Region "Colors"

    ''' <summary>
    ''' Blends each channel linearly: Ratio 0 returns Color1's channels, 1 returns Color2's, and
    ''' black to white at 0.5 gives 127.5, which CInt rounds to even as 128. With LerpAlpha False
    ''' the alpha is Color1's unchanged. Ratio is not clamped, so a value outside 0 to 1 can push a
    ''' channel outside 0 to 255, and Color.FromArgb then throws ArgumentException.
    ''' </summary>
    Public Function Color_Lerp(Color1 As Color, Color2 As Color, Ratio As Single, Optional LerpAlpha As Boolean = True) As Color
        Return Color.FromArgb(CInt(IIf(LerpAlpha, Color1.A * (1 - Ratio) + Color2.A * Ratio, Color1.A)), CInt(Color1.R * (1 - Ratio) + Color2.R * Ratio), CInt(Color1.G * (1 - Ratio) + Color2.G * Ratio), CInt(Color1.B * (1 - Ratio) + Color2.B * Ratio))
    End Function

    ''' <summary>
    ''' Additive light blend: Color2's channels are weighted by its own alpha and by Scale, added to
    ''' Color1 and capped at 255, while Color1's alpha is kept. Example: Color1 (100,100,100) plus
    ''' red 200 at alpha 128 with Scale 1 adds 200 × 128/255 ≈ 100.4 to red, giving (200,100,100).
    ''' </summary>
    Public Function Color_Add(Color1 As Color, Color2 As Color, Optional Scale As Single = 1) As Color
        Dim Result As Color
        ' A fully transparent Color2 or a Scale of zero or less returns Color1 as is, so Scale can
        ' never darken; every added term is then non-negative, which is why only the upper bound
        ' needs clamping.
        If Color2.A > 0 AndAlso Scale > 0 Then
            Result = Color.FromArgb(Color1.A, CInt(Math.Min(Color1.R + Color2.R * (Color2.A / 255) * Scale, 255)), CInt(Math.Min(Color1.G + Color2.G * (Color2.A / 255) * Scale, 255)), CInt(Math.Min(Color1.B + Color2.B * (Color2.A / 255) * Scale, 255)))
        Else
            Result = Color1
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Scales the existing alpha rather than replacing it: Alpha is clamped to 0..1 first, so alpha
    ''' 200 faded by 0.5 becomes 100 and by 1.5 stays 200; the RGB channels are copied from Color1.
    ''' </summary>
    Public Function Color_Fade(Color1 As Color, Alpha As Single) As Color
        Return Color.FromArgb(CInt(Math.Min(Math.Max(Alpha, 0), 1) * Color1.A), Color1)
    End Function

    ''' <summary>
    ''' Converts to hue in degrees (0 up to 360) with saturation and lightness in 0..1, returned in
    ''' Internal_HLS; the HLS class instead stores hue as a fraction of a turn. Example: (255,128,0)
    ''' has max 1 and min 0, so L 0.5, S 1 and H = 60 × 0.502 ≈ 30°.
    ''' </summary>
    Friend Function RGBtoHSL(c As Color) As Internal_HLS
        Dim RedValue As Double = c.R / 255
        Dim GreenValue As Double = c.G / 255
        Dim BlueValue As Double = c.B / 255
        Dim MaxValue As Double = Math.Max(RedValue, Math.Max(GreenValue, BlueValue))
        Dim MinValue As Double = Math.Min(RedValue, Math.Min(GreenValue, BlueValue))
        Dim Result As Internal_HLS

        ' Greys have no hue and get 0. Otherwise the largest channel picks the branch; when red is
        ' largest and blue exceeds green the raw value is negative, so 360 is added, e.g.
        ' (255,0,128) gives 60 × (−0.502) + 360 ≈ 330°.
        If MaxValue = MinValue Then
            Result.H = 0
        ElseIf MaxValue = RedValue And GreenValue >= BlueValue Then
            Result.H = 60 * (GreenValue - BlueValue) / (MaxValue - MinValue)
        ElseIf MaxValue = RedValue And GreenValue < BlueValue Then
            Result.H = 60 * (GreenValue - BlueValue) / (MaxValue - MinValue) + 360
        ElseIf MaxValue = GreenValue Then
            Result.H = 60 * (BlueValue - RedValue) / (MaxValue - MinValue) + 120
        ElseIf MaxValue = BlueValue Then
            Result.H = 60 * (RedValue - GreenValue) / (MaxValue - MinValue) + 240
        End If

        Result.L = (MaxValue + MinValue) / 2

        ' Saturation divides the chroma by a lightness-dependent span: by Max + Min up to L 0.5
        ' and by 2 − (Max + Min) above it. Black and greys take the first branch and get 0, which
        ' keeps black's zero denominator out of the division.
        If Result.L = 0 Or MaxValue = MinValue Then
            Result.S = 0
        ElseIf 0 < Result.L And Result.L <= 0.5 Then
            Result.S = (MaxValue - MinValue) / (MaxValue + MinValue)
        ElseIf Result.L > 0.5 Then
            Result.S = (MaxValue - MinValue) / (2 - (MaxValue + MinValue))
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Inverse of RGBtoHSL, expecting H in degrees and S, L in 0..1; the result is always opaque
    ''' because it is built from three channels only. Zero saturation short-cuts to a grey with
    ''' every channel L × 255.
    ''' </summary>
    Friend Function HSLtoRGB(hslValue As Internal_HLS) As Color
        Dim Result As Color
        If hslValue.S = 0 Then
            Result = Color.FromArgb(CInt(hslValue.L * 255), CInt(hslValue.L * 255), CInt(hslValue.L * 255))
        Else
            ' q is the upper channel level and p the lower one, placed symmetrically around L. IIf
            ' evaluates both expressions before choosing, which costs nothing here since both are
            ' plain arithmetic.
            Dim q As Double = CDbl(IIf(hslValue.L < 0.5, hslValue.L * (1 + hslValue.S), hslValue.L + hslValue.S - hslValue.L * hslValue.S))
            Dim p As Double = 2 * hslValue.L - q
            Dim Hue As Double = hslValue.H / 360
            Dim Channels(2) As Double
            ' Red, green and blue sample the hue a third of a turn apart, as fractions of a full
            ' turn: H 0 gives 1/3, 0 and −1/3.
            Channels(0) = Hue + 1 / 3
            Channels(1) = Hue
            Channels(2) = Hue - 1 / 3
            ' Each sample is wrapped once into 0..1, then mapped piecewise: a rising ramp from p
            ' to q over the first sixth, q up to one half, a falling ramp until two thirds, then
            ' p. For H 0, S 1, L 0.5 (q 1, p 0) red at 1/3 lands in the q band, green at 0 at the
            ' ramp start and blue at 2/3 in the p band, giving (255,0,0).
            For i As Integer = 0 To 2
                If Channels(i) < 0 Then
                    Channels(i) += 1
                End If
                If Channels(i) > 1 Then
                    Channels(i) -= 1
                End If
                If Channels(i) * 6 < 1 Then
                    Channels(i) = p + (q - p) * 6 * Channels(i)
                ElseIf Channels(i) * 2 < 1 Then
                    Channels(i) = q
                ElseIf Channels(i) * 3 < 2 Then
                    Channels(i) = p + (q - p) * (2 / 3 - Channels(i)) * 6
                Else
                    Channels(i) = p
                End If
            Next
            ' CInt rounds half to even here, whereas HLS.UpdateColor truncates with Int, so the
            ' two converters can differ by one per channel for the same input.
            Result = Color.FromArgb(CInt(Channels(0) * 255), CInt(Channels(1) * 255), CInt(Channels(2) * 255))
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Builds a GDI+ colour matrix that moves colours toward grey and optionally tints them. GDI+
    ''' multiplies a row vector by the matrix, so output red is R×RR + G×GR + B×BR. The three
    ''' weights sum to 1, so at Saturation 0 every channel becomes 0.3086R + 0.6094G + 0.082B, a
    ''' grey of the same weighted brightness, and at Saturation 1 with no tint the matrix is the
    ''' identity. Values above 1 push colours away from grey.
    ''' </summary>
    Public Function ColorMatrix_Saturation(Saturation As Single, Alpha As Single, Optional Tint As Color = Nothing) As ColorMatrix
        Dim RR, RG, RB, GR, GG, GB, BR, BG, BB As Single
        Dim RedWeight As Single = 0.3086F
        Dim GreenWeight As Single = 0.6094F
        Dim BlueWeight As Single = 0.082F

        ' An omitted Tint arrives as the default Color, which this comparison detects; white then
        ' makes the per-channel tint factor 255/255 = 1.
        If Tint = Nothing Then
            Tint = Color.White
        End If

        ' Only the diagonal entries are multiplied by the tint channel over 255, so with Tint
        ' (255,128,0) red-to-red is kept, green-to-green roughly halved and blue-to-blue dropped,
        ' while the off-diagonal grey mix is left as computed.
        RR = CSng((1.0 - Saturation) * RedWeight + Saturation) * Tint.R / 255
        RG = CSng((1.0 - Saturation) * RedWeight)
        RB = CSng((1.0 - Saturation) * RedWeight)
        GR = CSng((1.0 - Saturation) * GreenWeight)
        GG = CSng((1.0 - Saturation) * GreenWeight + Saturation) * Tint.G / 255
        GB = CSng((1.0 - Saturation) * GreenWeight)
        BR = CSng((1.0 - Saturation) * BlueWeight)
        BG = CSng((1.0 - Saturation) * BlueWeight)
        BB = CSng((1.0 - Saturation) * BlueWeight + Saturation) * Tint.B / 255

        ' Rows are source channels and columns destination channels; the fourth diagonal entry
        ' multiplies source alpha by Alpha, and the fifth, translation row adds nothing.
        Return New ColorMatrix(New Single()() {New Single() {RR, RG, RB, 0, 0}, New Single() {GR, GG, GB, 0, 0}, New Single() {BR, BG, BB, 0, 0}, New Single() {0, 0, 0, Alpha, 0}, New Single() {0, 0, 0, 0, 1}})
    End Function

#End Region

#Region "Scalars"

    ''' <summary>
    ''' Returns how far through an animation of DurationSeconds the current moment is, as 0..1.
    ''' StartTime must come from TickCount, since both are milliseconds on the same clock. Example:
    ''' started at 1,000, now 1,500, duration 2 s gives 500 / 2,000 = 0.25; from 3,000 onward it
    ''' returns 1.
    ''' </summary>
    Public Function Scalar_GetTimePosition(StartTime As Long, DurationSeconds As Single) As Single
        Dim Elapsed As Long = TickCount() - StartTime
        ' The duration test comes first so a zero or negative duration reports the animation as
        ' finished instead of dividing by zero; a StartTime in the future yields 0.
        If DurationSeconds <= 0 Then
            Return 1
        ElseIf Elapsed < 0 Then
            Return 0
        ElseIf Elapsed > DurationSeconds * 1000 Then
            Return 1
        Else
            Return Elapsed / (DurationSeconds * 1000)
        End If
    End Function

    ''' <summary>
    ''' Repeating wave in 0..1 with period DurationSeconds, read off TickCount; Offset shifts the
    ''' phase as a fraction of the period. Example: period 2 s at tick 2,500 gives phase 500/2,000 =
    ''' 0.25 and sin(π/2) = 1, so the result is 1; phase 0 gives 0.5. A period that rounds to 0 ms
    ''' makes the Long Mod throw DivideByZeroException.
    ''' </summary>
    Public Function Scalar_GetTimeSin(DurationSeconds As Single, Optional Offset As Single = 0) As Single
        Dim Duration As Long = CLng(1000 * DurationSeconds)
        Return CSng((Math.Sin(((TickCount() + CLng(Offset * Duration)) Mod Duration) / Duration * Math.PI * 2) + 1) / 2)
    End Function

    ''' <summary>
    ''' Rising ramp from 0 toward 1 that drops back to 0 each period, with the same phase arithmetic
    ''' and zero-period rule as Scalar_GetTimeSin. Example: period 1 s at tick 4,250 gives 0.25.
    ''' </summary>
    Public Function Scalar_GetTimeInc(DurationSeconds As Single, Optional Offset As Single = 0) As Single
        Dim Duration As Long = CLng(1000 * DurationSeconds)
        Return CSng(((TickCount() + CLng(Offset * Duration)) Mod Duration) / Duration)
    End Function

    ''' <summary>
    ''' Triangle wave: phase × 2 − 1 folded by Abs, so it is 1 at phase 0, falls to 0 at half a
    ''' period and climbs back to 1. Example: period 1 s at tick 4,250 gives |0.5 − 1| = 0.5.
    ''' </summary>
    Public Function Scalar_GetTimeSaw(DurationSeconds As Single, Optional Offset As Single = 0) As Single
        Dim Duration As Long = CLng(1000 * DurationSeconds)
        Return CSng(Math.Abs(((TickCount() + CLng(Offset * Duration)) Mod Duration) / Duration * 2 - 1))
    End Function

    ''' <summary>
    ''' Turns a 0..1 progress value into a smooth hump that starts at 0, peaks at 1 in the middle
    ''' and returns to 0. The loops wrap Scalar plus Offset into 0..1; exactly 1 is left as is.
    ''' </summary>
    Public Function Scalar_GetSin(Scalar As Single, Optional Offset As Single = 0) As Single
        Scalar += Offset
        Do While Scalar > 1
            Scalar -= 1
        Loop
        Do While Scalar < 0
            Scalar += 1
        Loop
        ' Subtracting 0.25 turns the sine so its low point falls at 0: Scalar 0 gives sin(−π/2) =
        ' −1 → 0, 0.25 gives 0.5, and 0.5 gives 1.
        Return CSng((Math.Sin((Scalar - 0.25) * Math.PI * 2) + 1) / 2)
    End Function

    Public Function Scalar_Invert(Scalar As Single) As Single
        Return 1 - Scalar
    End Function

    ''' <summary>
    ''' No clamping: Scalar 1.5 with Min 10 and Max 20 gives 25, so overshooting values such as
    ''' those from the Back and Elastic curves carry through.
    ''' </summary>
    Public Function Scalar_Lerp(Min As Single, Max As Single, Scalar As Single) As Single
        Return Min + Scalar * (Max - Min)
    End Function

    ''' <summary>
    ''' Max wins when the limits are crossed: Value 5 with Min 10 and Max 0 returns 0.
    ''' </summary>
    Public Function Scalar_Constrain(Value As Single, Min As Single, Max As Single) As Single
        Return Math.Min(Math.Max(Value, Min), Max)
    End Function

    ''' <summary>
    ''' Interpolates the centre and the size separately and then converts back to a top-left corner,
    ''' so the rectangle grows or shrinks about a moving centre rather than its corner. Example:
    ''' from (10,10,0,0) to (0,0,20,20) at 0.5 both centres are 10, the size is 10×10 and the result
    ''' is (5,5,10,10).
    ''' </summary>
    Public Function Rectangle_Lerp(Min As RectangleF, Max As RectangleF, Scalar As Single) As RectangleF
        Dim Result As New RectangleF(Scalar_Lerp(Min.X + Min.Width / 2, Max.X + Max.Width / 2, Scalar), Scalar_Lerp(Min.Y + Min.Height / 2, Max.Y + Max.Height / 2, Scalar), Scalar_Lerp(Min.Width, Max.Width, Scalar), Scalar_Lerp(Min.Height, Max.Height, Scalar))
        Result.X = Result.X - Result.Width / 2
        Result.Y = Result.Y - Result.Height / 2
        Return Result
    End Function

    ''' <summary>
    ''' Maps linear progress 0..1 to eased progress with start 0, change 1 and duration 1. Inputs
    ''' outside 0..1 are not rejected and extrapolate the curve.
    ''' </summary>
    Public Function Scalar_Ease(Easing As EasingFunction, Scalar As Single) As Single
        Return Scalar_Ease_Internal(Easing, Scalar, 0, 1, 1)
    End Function

    ''' <summary>
    ''' t is elapsed time, b the start value, c the total change and d the duration, so the result
    ''' runs from b to b + c as t goes from 0 to d. t is passed ByVal, so the in-place changes made
    ''' by the helpers below stay local to one call. The Select has no Case Else, so a value outside
    ''' the enum returns 0.
    ''' </summary>
    Private Function Scalar_Ease_Internal(Easing As EasingFunction, t As Single, b As Single, c As Single, d As Single) As Single
        Dim Result As Single

        Select Case Easing
            Case EasingFunction.Linear
                Result = c * t / d + b

            Case EasingFunction.QuadEaseOut
                ' ReturnAfterScale divides t by d in place and returns it, an assignment inside an
                ' expression. VB evaluates operands left to right, so the later reads of t see the
                ' scaled value; moving the call after them would change the result. Example with d
                ' 1, t 0.5: −1 × 0.5 × (0.5 − 2) = 0.75.
                Result = -1 * ReturnAfterScale(t, 1 / d) * (t - 2) * c + b
            Case EasingFunction.QuadEaseIn
                Result = c * ReturnAfterScale(t, 1 / d) * t + b
            Case EasingFunction.QuadEaseInOut
                ' InOut curves run the In curve over the first half at double speed with half the
                ' change, then the Out curve from the midpoint value for the second half. Example:
                ' QuadEaseInOut at t 0.75 calls QuadEaseOut with t 0.5, b 0.5, c 0.5, giving 0.5 +
                ' 0.375 = 0.875. OutIn swaps the two halves.
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.QuadEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.QuadEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.QuadEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.QuadEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.QuadEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.ExpoEaseOut
                ' The exponential never quite reaches its end (1 − 2^−10 ≈ 0.999), so t = d
                ' returns the exact end value; ExpoEaseIn likewise returns exactly b at t = 0
                ' instead of about 0.001.
                Result = CSng(If(t = d, b + c, c * (-Math.Pow(2, -10 * t / d) + 1) + b))
            Case EasingFunction.ExpoEaseIn
                Result = CSng(If(t = 0, b, c * Math.Pow(2, 10 * (t / d - 1)) + b))
            Case EasingFunction.ExpoEaseInOut
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.ExpoEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.ExpoEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.ExpoEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.ExpoEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.ExpoEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.CubicEaseOut
                ' ReturnAfterAssign first replaces t with t/d − 1, which lies in −1..0, and the
                ' remaining factors read that value. Example: t 0.5 becomes −0.5, and −0.125 + 1 =
                ' 0.875.
                Result = c * (ReturnAfterAssign(t, t / d - 1) * t * t + 1) + b
            Case EasingFunction.CubicEaseIn
                Result = c * ReturnAfterScale(t, 1 / d) * t * t + b
            Case EasingFunction.CubicEaseInOut
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.CubicEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.CubicEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.CubicEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.CubicEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.CubicEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.QuartEaseOut
                ' Same shift as the cubic case, but an even power needs the outer negation: t 0.5
                ' becomes −0.5, and −(0.0625 − 1) = 0.9375.
                Result = -c * (ReturnAfterAssign(t, t / d - 1) * t * t * t - 1) + b
            Case EasingFunction.QuartEaseIn
                Result = c * ReturnAfterScale(t, 1 / d) * t * t * t + b
            Case EasingFunction.QuartEaseInOut
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.QuartEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.QuartEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.QuartEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.QuartEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.QuartEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.QuintEaseOut
                Result = c * (ReturnAfterAssign(t, t / d - 1) * t * t * t * t + 1) + b
            Case EasingFunction.QuintEaseIn
                Result = c * ReturnAfterScale(t, 1 / d) * t * t * t * t + b
            Case EasingFunction.QuintEaseInOut
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.QuintEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.QuintEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.QuintEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.QuintEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.QuintEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.CircEaseOut
                ' Quarter-circle curve: after the shift to t/d − 1, sqrt(1 − t²) rises fast then
                ' flattens, e.g. t 0.5 gives sqrt(0.75) ≈ 0.866.
                Result = CSng(c * Math.Sqrt(1 - ReturnAfterAssign(t, t / d - 1) * t) + b)
            Case EasingFunction.CircEaseIn
                Result = CSng(-c * (Math.Sqrt(1 - ReturnAfterScale(t, 1 / d) * t) - 1) + b)
            Case EasingFunction.CircEaseInOut
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.CircEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.CircEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.CircEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.CircEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.CircEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.SineEaseOut
                ' Sine curves use a quarter wave: at half time the Out form gives sin(π/4) ≈ 0.707
                ' and the In form 1 − cos(π/4) ≈ 0.293.
                Result = CSng(c * Math.Sin(t / d * (Math.PI / 2)) + b)
            Case EasingFunction.SineEaseIn
                Result = CSng(-c * Math.Cos(t / d * (Math.PI / 2)) + c + b)
            Case EasingFunction.SineEaseInOut
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.SineEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.SineEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.SineEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.SineEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.SineEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.ElasticEaseOut
                ' ReturnAfterScale normalises t to t/d before the test, so the exact end returns b
                ' + c. Otherwise a sine with a period of 0.3 × d, shifted by a quarter of that
                ' period, is multiplied by the decaying envelope 2^(−10t) and added to the end
                ' value, so the curve overshoots and rings out around b + c.
                If ReturnAfterScale(t, 1 / d) = 1 Then
                    Result = b + c
                Else
                    Dim Period As Double = d * 0.3
                    Dim Shift As Double = Period / 4
                    Result = CSng(c * Math.Pow(2, -10 * t) * Math.Sin((t * d - Shift) * (2 * Math.PI) / Period) + c + b)
                End If
            Case EasingFunction.ElasticEaseIn
                If ReturnAfterScale(t, 1 / d) = 1 Then
                    Result = b + c
                Else
                    Dim Period As Double = d * 0.3
                    Dim Shift As Double = Period / 4
                    ' ReturnAfterIncrement moves the normalised t back by one, so the envelope
                    ' 2^(10(t − 1)) grows from about 0.001 toward 1 and the oscillation builds up
                    ' toward the end.
                    Result = CSng(-(c * Math.Pow(2, 10 * ReturnAfterIncrement(t, -1)) * Math.Sin((t * d - Shift) * (2 * Math.PI) / Period)) + b)
                End If
            Case EasingFunction.ElasticEaseInOut
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.ElasticEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.ElasticEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.ElasticEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.ElasticEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.ElasticEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.BounceEaseOut
                ' Four parabolic arcs meet at t = 1/2.75, 2/2.75 and 2.5/2.75 (about 0.364, 0.727
                ' and 0.909). Only the first test scales t; later tests read the already scaled
                ' value. Each later arc shifts t by its segment midpoint, e.g. 1.5/2.75 ≈ 0.5455,
                ' and adds that arc's lowest value. Example: t 0.5 falls in the second arc, 7.5625
                ' × 0.0455² ≈ 0.0156 plus 0.75 gives about 0.766.
                If ReturnAfterScale(t, 1 / d) < 1 / 2.75 Then
                    Result = CSng(c * (7.5625 * t * t) + b)
                ElseIf t < 2 / 2.75 Then
                    Result = CSng(c * (7.5625 * ReturnAfterIncrement(t, -0.54545456F) * t + 0.75) + b)
                ElseIf t < 2.5 / 2.75 Then
                    Result = CSng(c * (7.5625 * ReturnAfterIncrement(t, -0.8181818F) * t + 0.9375) + b)
                Else
                    Result = CSng(c * (7.5625 * ReturnAfterIncrement(t, -0.95454544F) * t + 0.984375) + b)
                End If
            Case EasingFunction.BounceEaseIn
                ' Mirror of BounceEaseOut in time and value: running Out from d − t and
                ' subtracting from c makes the bounces grow toward the start instead of settling
                ' at the end.
                Result = c - Scalar_Ease_Internal(EasingFunction.BounceEaseOut, d - t, 0, c, d) + b
            Case EasingFunction.BounceEaseInOut
                If t < d / 2 Then
                    ' The first half evaluates BounceEaseIn over the full change and halves it,
                    ' which equals using half the change; the second half follows the usual InOut
                    ' pattern.
                    Result = CSng(Scalar_Ease_Internal(EasingFunction.BounceEaseIn, t * 2, 0, c, d) * 0.5 + b)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.BounceEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.BounceEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.BounceEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.BounceEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If

            Case EasingFunction.BackEaseOut
                ' Back curves overshoot: 2.70158 is 1.70158 + 1, and in shifted form t 0.5 → −0.5
                ' gives 0.25 × 0.35079 + 1 ≈ 1.088, past the end before settling back to 1.
                Result = CSng(c * (ReturnAfterAssign(t, t / d - 1) * t * (2.70158 * t + 1.70158) + 1) + b)
            Case EasingFunction.BackEaseIn
                ' The In form dips below the start first: t 0.5 gives 0.25 × (1.35079 − 1.70158) ≈
                ' −0.088.
                Result = CSng(c * ReturnAfterScale(t, 1 / d) * t * (2.70158 * t - 1.70158) + b)
            Case EasingFunction.BackEaseInOut
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.BackEaseIn, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.BackEaseOut, t * 2 - d, b + c / 2, c / 2, d)
                End If
            Case EasingFunction.BackEaseOutIn
                If t < d / 2 Then
                    Result = Scalar_Ease_Internal(EasingFunction.BackEaseOut, t * 2, b, c / 2, d)
                Else
                    Result = Scalar_Ease_Internal(EasingFunction.BackEaseIn, t * 2 - d, b + c / 2, c / 2, d)
                End If
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Assigns through ByRef and returns the new value, letting easing formulas change t in the
    ''' middle of an expression the way a C-style compound assignment would.
    ''' </summary>
    Private Function ReturnAfterAssign(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Postfix form: hands back the value from before c was added.
    ''' </summary>
    Private Function ReturnBeforeIncrement(ByRef v As Single, c As Single) As Single
        Dim Previous As Single = v
        v = v + c
        Return Previous
    End Function

    ''' <summary>
    ''' Prefix form: adds c to v first and returns the updated value, used to shift the easing time
    ''' by a segment offset.
    ''' </summary>
    Private Function ReturnAfterIncrement(ByRef v As Single, c As Single) As Single
        v = v + c
        Return v
    End Function

    ''' <summary>
    ''' Multiplies v in place and returns it; with s = 1/d this normalises easing time, and a d of
    ''' zero gives an infinite or NaN t rather than an exception, since Single division does not
    ''' throw.
    ''' </summary>
    Private Function ReturnAfterScale(ByRef v As Single, s As Single) As Single
        v = v * s
        Return v
    End Function

#End Region

#Region "Graphics"

    '
    ' Graphics interop
    '-=-=-=-

    <DllImport("GDI32.DLL", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function BitBlt(hdcDest As IntPtr, nXDest As Integer, nYDest As Integer, nWidth As Integer, nHeight As Integer, hdcSrc As IntPtr, nXSrc As Integer, nYSrc As Integer, dwRop As Integer) As Boolean
    End Function

    ''' <summary> StretchBitBlt or StretchBlt is the routine for all Bit-Block Transfer APIs in GDI. </summary>
    <DllImport("GDI32.DLL", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function StretchBlt(hdcDest As IntPtr, nXOriginDest As Integer, nYOriginDest As Integer, nWidthDest As Integer, nHeightDest As Integer, hdcSrc As IntPtr, nXOriginSrc As Integer, nyOriginSrc As Integer, nWidthSrc As Integer, nHeightSrc As Integer, dwRop As Integer) As Boolean
    End Function

    ''' <summary> The MaskBlt function combines the color data for the source and destination bitmaps using the
    ''' specified foreground and background raster operation codes, and a mask bitmap. </summary>
    <DllImport("GDI32.DLL", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function MaskBlt(hdcDest As IntPtr, nXDest As Integer, nYDest As Integer, nWidth As Integer, nHeight As Integer, hdcSrc As Integer, nXSrc As Integer, nYSrc As Integer, hbmMask As IntPtr, xMask As Integer, yMask As Integer, dwRop As Integer) As Integer
    End Function

    ''' <summary>
    ''' Private overload shared by both window messages in this module: the Boolean wParam carries
    ''' the WM_SETREDRAW flag or the EM_FORMATRANGE render flag, and the pointer-sized lParam carries 0
    ''' or the address of the marshalled FORMATRANGE block.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Function SendMessage(hWnd As IntPtr, wMsg As Integer, wParam As Boolean, lParam As IntPtr) As Integer
    End Function


    '
    ' Graphics drawing
    '-=-=-=-

    ''' <summary> Copies the color data directly between the device surface to itself, using copy mode. </summary>
    Public Sub Graphics_BitBlt(Graphics As Graphics, Destination As Point, Source As Rectangle)

        ' Between GetHdc and ReleaseHdc no GDI+ drawing may be done on this Graphics; the two
        ' calls must stay paired.
        Dim hDC As IntPtr = Graphics.GetHdc

        ' Source and destination are the same device context, so this moves a block of already
        ' drawn pixels within one surface; the copied size is Source's size.
        BitBlt(hDC, Destination.X, Destination.Y, Source.Width, Source.Height, hDC, Source.X, Source.Y, BitBltFlags.SourceCopy)

        Graphics.ReleaseHdc(hDC)
    End Sub

    ''' <summary> Splits an image into nine sections, and using the scale specified as the margins, only the center pixel of the four corners, and each side, is resized. </summary>
    Public Sub Draw9Patch(Graphics As Graphics, Bounds As Rectangle, img As Image, Margins As Padding, Optional Fade As Single = 1)

        ' Nine-slice drawing: the margins cut both the image and Bounds into a 3×3 grid. Corners
        ' are copied at their source size, top and bottom edges stretch horizontally, left and
        ' right edges stretch vertically and the centre stretches both ways. Example: a 30×30
        ' image with 10-pixel margins drawn into 100×50 keeps 10×10 corners, stretches the 10×10
        ' top strip to 80×10 and the centre to 80×30. Margins are image pixels, since the source
        ' is read in pixel units.
        With Graphics

            Dim IAttributes As ImageAttributes = Nothing

            ' A Fade other than 1 builds an identity matrix whose alpha entry scales transparency,
            ' e.g. 0.5 halves every pixel's alpha; at exactly 1 the attributes stay Nothing and
            ' each section takes the plain DrawImage overload.
            If Fade <> 1 Then
                Dim CMatrix As New ColorMatrix(New Single()() {New Single() {1, 0, 0, 0, 0}, New Single() {0, 1, 0, 0, 0}, New Single() {0, 0, 1, 0, 0}, New Single() {0, 0, 0, Fade, 0}, New Single() {0, 0, 0, 0, 1}})
                IAttributes = New ImageAttributes
                IAttributes.SetColorMatrix(CMatrix)
            End If

            ' Top Left
            If Margins.Left > 0 AndAlso Margins.Top > 0 Then
                If Fade = 1 Then
                    .DrawImage(img, New Rectangle(Bounds.X, Bounds.Y, Margins.Left, Margins.Top), 0, 0, Margins.Left, Margins.Top, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X, Bounds.Y, Margins.Left, Margins.Top), 0, 0, Margins.Left, Margins.Top, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

            ' Top
            If Bounds.Width - Margins.Horizontal > 0 AndAlso Margins.Top > 0 Then
                If Fade = 1 Then
                    ' The source is the middle strip of the image's top rows, the image width
                    ' minus both margins, stretched to the bounds width minus both margins.
                    .DrawImage(img, New Rectangle(Bounds.X + Margins.Left, Bounds.Y, Bounds.Width - Margins.Horizontal, Margins.Top), Margins.Left, 0, img.Width - Margins.Horizontal, Margins.Top, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X + Margins.Left, Bounds.Y, Bounds.Width - Margins.Horizontal, Margins.Top), Margins.Left, 0, img.Width - Margins.Horizontal, Margins.Top, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

            ' Top Right
            If Margins.Top > 0 Then
                If Fade = 1 Then
                    ' Source x starts at img.Width − Margins.Right, so the right margin is counted
                    ' from the image's own right edge and the image's width need not match Bounds.
                    .DrawImage(img, New Rectangle(Bounds.X + Bounds.Width - Margins.Right, Bounds.Y, Margins.Right, Margins.Top), img.Width - Margins.Right, 0, Margins.Right, Margins.Top, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X + Bounds.Width - Margins.Right, Bounds.Y, Margins.Right, Margins.Top), img.Width - Margins.Right, 0, Margins.Right, Margins.Top, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

            ' Left
            If Margins.Left > 0 AndAlso Bounds.Height - Margins.Vertical > 0 Then
                If Fade = 1 Then
                    .DrawImage(img, New Rectangle(Bounds.X, Bounds.Y + Margins.Top, Margins.Left, Bounds.Height - Margins.Vertical), 0, Margins.Top, Margins.Left, img.Height - Margins.Vertical, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X, Bounds.Y + Margins.Top, Margins.Left, Bounds.Height - Margins.Vertical), 0, Margins.Top, Margins.Left, img.Height - Margins.Vertical, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

            ' Center
            If Bounds.Width - Margins.Horizontal > 0 AndAlso Bounds.Height - Margins.Vertical > 0 Then
                If Fade = 1 Then
                    ' The centre is the only section that stretches in both directions; it is
                    ' skipped when the margins leave no interior width or height.
                    .DrawImage(img, New Rectangle(Bounds.X + Margins.Left, Bounds.Y + Margins.Top, Bounds.Width - Margins.Horizontal, Bounds.Height - Margins.Vertical), Margins.Left, Margins.Top, img.Width - Margins.Horizontal, img.Height - Margins.Vertical, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X + Margins.Left, Bounds.Y + Margins.Top, Bounds.Width - Margins.Horizontal, Bounds.Height - Margins.Vertical), Margins.Left, Margins.Top, img.Width - Margins.Horizontal, img.Height - Margins.Vertical, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

            ' Right
            If Bounds.Height - Margins.Vertical > 0 Then
                If Fade = 1 Then
                    .DrawImage(img, New Rectangle(Bounds.X + Bounds.Width - Margins.Right, Bounds.Y + Margins.Top, Margins.Right, Bounds.Height - Margins.Vertical), img.Width - Margins.Right, Margins.Top, Margins.Right, img.Height - Margins.Vertical, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X + Bounds.Width - Margins.Right, Bounds.Y + Margins.Top, Margins.Right, Bounds.Height - Margins.Vertical), img.Width - Margins.Right, Margins.Top, Margins.Right, img.Height - Margins.Vertical, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

            ' Bottom Left
            If Margins.Left > 0 Then
                If Fade = 1 Then
                    ' Bottom sections take their source rows from img.Height − Margins.Bottom and
                    ' place them at the bottom of Bounds, so a Bounds shorter than the two
                    ' vertical margins makes the top and bottom rows overlap.
                    .DrawImage(img, New Rectangle(Bounds.X, Bounds.Y + Bounds.Height - Margins.Bottom, Margins.Left, Margins.Bottom), 0, img.Height - Margins.Bottom, Margins.Left, Margins.Bottom, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X, Bounds.Y + Bounds.Height - Margins.Bottom, Margins.Left, Margins.Bottom), 0, img.Height - Margins.Bottom, Margins.Left, Margins.Bottom, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

            ' Bottom
            If Bounds.Width - Margins.Horizontal > 0 Then
                If Fade = 1 Then
                    .DrawImage(img, New Rectangle(Bounds.X + Margins.Left, Bounds.Y + Bounds.Height - Margins.Bottom, Bounds.Width - Margins.Horizontal, Margins.Bottom), Margins.Left, img.Height - Margins.Bottom, img.Width - Margins.Horizontal, Margins.Bottom, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X + Margins.Left, Bounds.Y + Bounds.Height - Margins.Bottom, Bounds.Width - Margins.Horizontal, Margins.Bottom), Margins.Left, img.Height - Margins.Bottom, img.Width - Margins.Horizontal, Margins.Bottom, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

            ' Bottom Right
            If Margins.Right > 0 AndAlso Margins.Bottom > 0 Then
                If Fade = 1 Then
                    .DrawImage(img, New Rectangle(Bounds.X + Bounds.Width - Margins.Right, Bounds.Y + Bounds.Height - Margins.Bottom, Margins.Right, Margins.Bottom), img.Width - Margins.Right, img.Height - Margins.Bottom, Margins.Right, Margins.Bottom, GraphicsUnit.Pixel)
                Else
                    .DrawImage(img, New Rectangle(Bounds.X + Bounds.Width - Margins.Right, Bounds.Y + Bounds.Height - Margins.Bottom, Margins.Right, Margins.Bottom), img.Width - Margins.Right, img.Height - Margins.Bottom, Margins.Right, Margins.Bottom, GraphicsUnit.Pixel, IAttributes)
                End If
            End If

        End With
    End Sub

    ''' <summary>
    ''' Fills the area behind a control so it looks transparent. With visual styles active and a
    ''' created parent, ButtonRenderer asks the parent to paint its background into Bounds;
    ''' otherwise the whole clip area is cleared to a solid colour, since Graphics.Clear does not
    ''' take Bounds. A Nothing control draws nothing.
    ''' </summary>
    Public Sub DrawParentBackground(Graphics As Graphics, Bounds As Rectangle, Control As Control)
        If Control IsNot Nothing Then
            ' The parent must exist and have a handle before it can paint its background; a
            ' control without a parent falls back to its own BackColor, a parented one to the
            ' parent's.
            If VisualStyleRenderer.IsSupported AndAlso Application.RenderWithVisualStyles AndAlso Control.Parent IsNot Nothing AndAlso Control.Parent.Created Then
                ButtonRenderer.DrawParentBackground(Graphics, Bounds, Control)
            ElseIf Control.Parent Is Nothing Then
                Graphics.Clear(Control.BackColor)
            Else
                Graphics.Clear(Control.Parent.BackColor)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Captures a control and its visible descendants into Target. The root is drawn first, then
    ''' each child subtree through DrawToBitmap2_Child, with positions accumulated from each
    ''' control's Left and Top. An invisible root produces nothing.
    ''' </summary>
    Public Sub DrawToBitmap2(Control As Control, Target As Bitmap, TargetBounds As Rectangle)
        If Control.Visible Then
            Control_DrawToBitmap(Control, Target, TargetBounds)
            ' Controls(0) is the top of the z-order, so walking from the last index down paints
            ' back to front and leaves the topmost child drawn over its siblings.
            For i As Integer = Control.Controls.Count - 1 To 0 Step -1
                DrawToBitmap2_Child(Control.Controls(i), Control, Target, TargetBounds)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws one child at its offset inside the parent's capture area and recurses into its
    ''' children. TargetBounds is a structure passed ByVal, so the offsets added here apply to this
    ''' child's subtree only and each sibling starts from the parent's bounds.
    ''' </summary>
    Private Sub DrawToBitmap2_Child(Control As Control, ParentControl As Control, Target As Bitmap, TargetBounds As Rectangle)
        Dim i, VisibleWidth, VisibleHeight As Integer
        Dim DrawChildren As Boolean

        ' A child that starts at or beyond the remaining width or height is skipped, e.g. Left 320
        ' against a 300-wide area.
        If Control.Visible AndAlso TargetBounds.Width - Control.Left > 0 AndAlso TargetBounds.Height - Control.Top > 0 Then
            VisibleWidth = Control.Width
            VisibleHeight = Control.Height
            ' A negative Left or Top hides that much of the child; a child at Left −30 that is 20
            ' wide has VisibleWidth −10 and is skipped by the next test.
            If Control.Left < 0 Then
                VisibleWidth = VisibleWidth + Control.Left
            End If
            If Control.Top < 0 Then
                VisibleHeight = VisibleHeight + Control.Top
            End If
            If VisibleHeight > 0 AndAlso VisibleWidth > 0 Then
                ' Shifts the area to the child's position and shrinks it by the same amount, e.g.
                ' (10,10,300,200) with a child at (50,20) becomes (60,30,250,180); the child draws
                ' there and its own children offset from that.
                TargetBounds.X = TargetBounds.X + Control.Left
                TargetBounds.Y = TargetBounds.Y + Control.Top
                TargetBounds.Width = TargetBounds.Width - Control.Left
                TargetBounds.Height = TargetBounds.Height - Control.Top
                Control_DrawToBitmap(Control, Target, TargetBounds)
                ' Recursion into a subtree happens only when HasChildren is true; DrawChildren
                ' stays False otherwise.
                If Control.HasChildren Then
                    Select Case Control.GetType().ToString()
                        Case "System.Windows.Forms.FlowLayoutPanel"
                            DrawChildren = True
                        Case Else
                            DrawChildren = True
                    End Select
                End If
                If DrawChildren Then
                    For i = Control.Controls.Count - 1 To 0 Step -1
                        DrawToBitmap2_Child(Control.Controls(i), Control, Target, TargetBounds)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders one control into Target at TargetBounds. RichTextBox controls, including derived
    ''' ones, have their text laid out natively with EM_FORMATRANGE onto the bitmap's device context
    ''' before the usual Control.DrawToBitmap; every other control goes straight to DrawToBitmap.
    ''' </summary>
    Private Sub Control_DrawToBitmap(c As Control, Target As Bitmap, TargetBounds As Rectangle)
        ' GetBaseType climbs to the nearest framework type, so a custom class derived from
        ' RichTextBox still takes the rich text branch.
        Dim BaseType As String = GetBaseType(c.GetType())
        Dim hDC As IntPtr
        Dim CharRange As STRUCT_CHARRANGE
        Dim BorderSize, MarginSize As Integer

        If BaseType = "System.Windows.Forms.RichTextBox" Then
            Using g As Graphics = Graphics.FromImage(Target)
                ' The area is cut down to the control's own size so the background fill and the
                ' text rectangle cover no more than the control.
                TargetBounds.Width = Math.Min(TargetBounds.Width, c.Width)
                TargetBounds.Height = Math.Min(TargetBounds.Height, c.Height)
                ' Paints the control's BackColor first so the text is rendered onto an opaque
                ' background.
                Using BackBrush As New SolidBrush(c.BackColor)
                    g.FillRectangle(BackBrush, TargetBounds)
                End Using
                ' Taken after the fill because all GDI+ drawing on g must be done before its HDC
                ' is held; this one HDC serves as both render and measuring target below.
                hDC = g.GetHdc
                CharRange.cpMin = 0
                ' The range covers the whole text, 0 to Length; a single EM_FORMATRANGE call lays
                ' out only what fits inside the page rectangle.
                CharRange.cpMax = c.Text.Length

                Dim TwipsPerPixel As Single
                Dim rcText, rcPage As STRUCT_RECT
                Dim FormatRange As STRUCT_FORMATRANGE
                Dim lParam As IntPtr

                With DirectCast(c, RichTextBox)
                    ' This writes to the live control: paragraphs in its current selection get a
                    ' 10-pixel indent, a change that remains after the capture.
                    .SelectionIndent = 10
                    ' The text rectangle is inset by the border thickness taken for each style: 3
                    ' pixels for Fixed3D, 1 for FixedSingle and 0 for None. A visible selection
                    ' margin adds 9 pixels on the left.
                    Select Case .BorderStyle
                        Case BorderStyle.Fixed3D
                            BorderSize = 3
                        Case BorderStyle.FixedSingle
                            BorderSize = 1
                        Case BorderStyle.None
                    End Select
                    If .ShowSelectionMargin Then
                        MarginSize = 9
                    End If
                End With

                ' EM_FORMATRANGE measures its rectangles in twips; 15 is 1,440 twips per inch
                ' divided by 96 pixels per inch.
                TwipsPerPixel = 15
                ' Example: TargetBounds (10,20,100,50) with a FixedSingle border and no margin
                ' gives top (20 + 1) × 15 = 315, left (10 + 1) × 15 = 165, bottom (70 − 1) × 15 =
                ' 1,035 and right (110 − 1) × 15 = 1,635; the page rectangle gets the same values.
                rcText.top = CInt((TargetBounds.Top + BorderSize) * TwipsPerPixel)
                rcText.left = CInt((TargetBounds.Left + BorderSize + MarginSize) * TwipsPerPixel)
                rcText.bottom = CInt((TargetBounds.Bottom - BorderSize) * TwipsPerPixel)
                rcText.right = CInt((TargetBounds.Right - BorderSize) * TwipsPerPixel)
                rcPage.top = CInt((TargetBounds.Top + BorderSize) * TwipsPerPixel)
                rcPage.left = CInt((TargetBounds.Left + BorderSize + MarginSize) * TwipsPerPixel)
                rcPage.bottom = CInt((TargetBounds.Bottom - BorderSize) * TwipsPerPixel)
                rcPage.right = CInt((TargetBounds.Right - BorderSize) * TwipsPerPixel)

                ' The same device context is both the render target and the measuring target, so
                ' layout is measured for the bitmap it is drawn on.
                FormatRange.chrg = CharRange
                FormatRange.hdc = hDC
                FormatRange.hdcTarget = hDC
                FormatRange.rc = rcText
                FormatRange.rcPage = rcPage

                ' The structure is copied into unmanaged memory for the call; SendMessage returns
                ' only after the control has processed it, so the block can be freed straight
                ' after. The return value, the index after the last character that fit, is not
                ' used.
                lParam = Marshal.AllocCoTaskMem(Marshal.SizeOf(FormatRange))
                Marshal.StructureToPtr(FormatRange, lParam, False)
                ' A True wParam tells the control to render, not just measure.
                SendMessage(c.Handle, EM_FORMATRANGE, True, lParam)
                Marshal.FreeCoTaskMem(lParam)

                ' Hands the HDC back before DrawToBitmap writes into the same bitmap and before
                ' the Using block disposes g.
                g.ReleaseHdc(hDC)
                c.DrawToBitmap(Target, TargetBounds)
            End Using
        Else
            ' Other controls use the framework's own capture; here the area is not cut down to the
            ' control's size.
            c.DrawToBitmap(Target, TargetBounds)
        End If
    End Sub

    ''' <summary>
    ''' Walks up the inheritance chain to the first type whose full name begins with "System." and
    ''' returns that name. Every chain ends at System.Object, so the recursion stops; e.g. a class
    ''' deriving directly from RichTextBox returns "System.Windows.Forms.RichTextBox".
    ''' </summary>
    Private Function GetBaseType(t As Type) As String
        Dim FullName As String = t.ToString
        If FullName.StartsWith("System.") Then
            Return FullName
        Else
            Return GetBaseType(t.BaseType)
        End If
    End Function

    ''' <summary>
    ''' Returns a copy of Source with a transparent border of PaddingX and PaddingY pixels on each
    ''' side, optionally filled by stretching Source's outermost pixels outward, so later filtering
    ''' near the edge samples edge colours instead of transparency. Negative padding counts as 0.
    ''' Example: 20×10 with the default padding of 1 gives 22×12.
    ''' </summary>
    Private Function GetPaddedTexture(Source As Bitmap, Optional PaddingX As Integer = 1, Optional PaddingY As Integer = 1, Optional RepeatEdgePixels As Boolean = True) As Bitmap
        Dim PadX As Integer = Math.Max(0, PaddingX)
        Dim PadY As Integer = Math.Max(0, PaddingY)

        Dim Result As New Bitmap(Source.Width + PadX * 2, Source.Height + PadY * 2, PixelFormat.Format32bppArgb)
        Result.MakeTransparent()
        With Graphics.FromImage(Result)
            .PixelOffsetMode = PixelOffsetMode.HighQuality
            ' Nearest-neighbour sampling with high-quality pixel offset stretches a one-pixel
            ' strip into the margin as exact copies, without blending it with neighbouring pixels.
            .InterpolationMode = InterpolationMode.NearestNeighbor
            .DrawImage(Source, New Point(PadX, PadY))
            If RepeatEdgePixels Then
                ' Top Left
                .DrawImage(Source, New Rectangle(0, 0, PadX, PadY), New Rectangle(0, 0, 1, 1), GraphicsUnit.Pixel)
                ' Top
                .DrawImage(Source, New Rectangle(PadX, 0, Source.Width, PadY), New Rectangle(0, 0, Source.Width, 1), GraphicsUnit.Pixel)
                ' Top Right
                .DrawImage(Source, New Rectangle(Result.Width - PadX, 0, PadX, PadY), New Rectangle(Source.Width - 1, 0, 1, 1), GraphicsUnit.Pixel)
                ' Left
                .DrawImage(Source, New Rectangle(0, PadY, PadX, Result.Height), New Rectangle(0, 0, 1, Result.Height), GraphicsUnit.Pixel)
                ' Right
                .DrawImage(Source, New Rectangle(Result.Width - PadX, PadY, PadX, Source.Height), New Rectangle(Source.Width - 1, 0, 1, Source.Height), GraphicsUnit.Pixel)
                ' Bottom Left
                .DrawImage(Source, New Rectangle(0, Result.Height - PadY, PadX, PadY), New Rectangle(0, Source.Height - 1, 1, 1), GraphicsUnit.Pixel)
                ' Bottom
                .DrawImage(Source, New Rectangle(PadX, Result.Height - PadX, Source.Width, PadX), New Rectangle(0, Source.Height - 1, Source.Width, 1), GraphicsUnit.Pixel)
                ' Bottom Right
                .DrawImage(Source, New Rectangle(Result.Width - PadX, Result.Height - PadY, PadX, PadY), New Rectangle(Source.Width - 1, Source.Height - 1, 1, 1), GraphicsUnit.Pixel)
            End If
            ' Completes pending drawing before the bitmap is handed back.
            .Flush()
            .Dispose()
        End With
        Return Result
    End Function

    ''' <summary>
    ''' Box blur: every output channel is the mean of a square (2 × Strength − 1) pixels wide around
    ''' the pixel, with coordinates clamped so edge pixels are repeated. Strength 2 averages 3×3 = 9
    ''' pixels and Strength 1 copies the image. Cost grows with width × height × window area. A
    ''' Strength of 0 or less leaves the sampling loops empty and every channel becomes 0.
    ''' </summary>
    Public Function BlurImage_Box(imgSource As Bitmap, Strength As Integer) As Bitmap
        ' LockBits with Format32bppArgb hands back the pixels in that layout whatever the source
        ' format, four bytes per pixel in blue, green, red, alpha order; Stride is the byte length
        ' of one row.
        Dim SourceData As BitmapData = imgSource.LockBits(New Rectangle(0, 0, imgSource.Width, imgSource.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim Bytes(SourceData.Stride * imgSource.Height) As Byte
        Marshal.Copy(SourceData.Scan0, Bytes, 0, SourceData.Stride * imgSource.Height)
        imgSource.UnlockBits(SourceData)

        Dim Values(Bytes.Length - 1) As Single
        ' Total first holds the number of samples in the window; dividing every byte by it up
        ' front means the later sum is already the average. The variable is then reused as the
        ' running sum.
        Dim Total As Single = CSng(Math.Pow(Strength * 2 - 1, 2))
        Dim i, x, y, Channel, dx, dy, MaxX, MaxY As Integer
        Dim Result As Bitmap
        Dim ResultData As BitmapData

        For i = 0 To Bytes.Length - 1
            Values(i) = Bytes(i) / Total
        Next

        MaxX = imgSource.Width - 1
        MaxY = imgSource.Height - 1
        ' From here Strength is the window radius: Strength 2 becomes 1, so dx and dy run from −1
        ' to 1.
        Strength -= 1

        For i = 0 To Values.Length - 4 Step 4
            ' Recovers the pixel from the byte index: y is the row, and the remainder within the
            ' row divided by 4 is x. Example: Stride 40 and i 48 give y 1, remainder 8, x 2.
            y = i \ SourceData.Stride
            Channel = i - y * SourceData.Stride
            x = Channel \ 4
            For Channel = 0 To 3
                Total = 0
                For dx = -Strength To Strength
                    For dy = -Strength To Strength
                        ' Reads always come from Values, which this loop never writes, so
                        ' overwriting Bytes in the same pass cannot feed blurred values into later
                        ' pixels.
                        Total += Values(Channel + Math.Min(Math.Max(x + dx, 0), MaxX) * 4 + SourceData.Stride * Math.Min(Math.Max(y + dy, 0), MaxY))
                    Next
                Next
                ' Float round-off can push the sum slightly past 255, hence the clamp before
                ' converting to a byte.
                Bytes(i + Channel) = CByte(Math.Max(Math.Min(Total, 255), 0))
            Next
        Next

        ' The output is a new bitmap of the same size; imgSource is only read.
        Result = New Bitmap(imgSource.Width, imgSource.Height, PixelFormat.Format32bppArgb)
        ResultData = Result.LockBits(New Rectangle(0, 0, Result.Width, Result.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Marshal.Copy(Bytes, 0, ResultData.Scan0, ResultData.Stride * Result.Height)
        Result.UnlockBits(ResultData)
        Return Result
    End Function

    ''' <summary>
    ''' Blurs by downscaling: the image is drawn into a bitmap 1/Strength its size with high-quality
    ''' bilinear filtering, which averages neighbouring pixels, and can be desaturated on the way.
    ''' Strength must be positive, and a value large enough to round a side to 0 makes the Bitmap
    ''' constructor throw. The result stays small; it is not scaled back up here.
    ''' </summary>
    Public Function BlurImage_Bilinear(imgSource As Bitmap, Strength As Single, RepeatEdgePixels As Boolean, Saturation As Single) As Bitmap

        Dim Padding_Left As Integer = 10
        Dim Padding_Top As Integer = 10
        Dim Scale As Single = 1 / Strength

        ' Padding the source with repeated edge pixels first keeps the filter from pulling
        ' transparent pixels into the borders of the reduced image.
        Dim PaddedTexture As Bitmap = GetPaddedTexture(imgSource, Padding_Left, Padding_Top, RepeatEdgePixels)
        ' Width and height are Singles multiplied by Scale and converted implicitly with rounding:
        ' 200×100 at Strength 4 becomes 50×25.
        Dim NewTexture As New Bitmap(imgSource.Width * Scale, imgSource.Height * Scale, PixelFormat.Format32bppArgb)
        NewTexture.MakeTransparent()
        With Graphics.FromImage(NewTexture)
            .PixelOffsetMode = PixelOffsetMode.HighQuality
            .SmoothingMode = SmoothingMode.HighQuality
            .InterpolationMode = InterpolationMode.HighQualityBilinear
            If Saturation = 1 Then
                ' The source rectangle skips the 10-pixel padding, so the visible content is the
                ' original image while the filter can still read the padded pixels beside it.
                .DrawImage(PaddedTexture, New Rectangle(0, 0, NewTexture.Width, NewTexture.Height), Padding_Left, Padding_Top, PaddedTexture.Width - Padding_Left * 2, PaddedTexture.Height - Padding_Top * 2, GraphicsUnit.Pixel)
            Else
                Dim IA As New System.Drawing.Imaging.ImageAttributes
                ' Any Saturation other than 1 goes through ColorMatrix_Saturation with alpha
                ' factor 1: below 1 moves toward grey, above 1 strengthens colour.
                Dim NewColorMatrix As ColorMatrix = ColorMatrix_Saturation(Saturation, 1)
                IA.SetColorMatrix(NewColorMatrix)
                .DrawImage(PaddedTexture, New Rectangle(0, 0, NewTexture.Width, NewTexture.Height), Padding_Left, Padding_Top, PaddedTexture.Width - Padding_Left * 2, PaddedTexture.Height - Padding_Top * 2, GraphicsUnit.Pixel, IA)
                IA.Dispose()
            End If
            .Flush()
            .Dispose()
        End With
        PaddedTexture.Dispose()
        ' The reduced image gets its own 10-pixel repeated-edge border, so 50×25 is returned as
        ' 70×45.
        Dim Result As Bitmap = GetPaddedTexture(NewTexture, 10, 10, True)
        NewTexture.Dispose()
        Return Result
    End Function

    ''' <summary>
    ''' Stops the form from repainting until ResumeDrawing; reading Handle creates the window if it
    ''' does not exist yet.
    ''' </summary>
    Public Sub SuspendDrawing(Form As Form)
        SendMessage(Form.Handle, WM_SETREDRAW, False, 0)
    End Sub

    ''' <summary>
    ''' Re-enables painting; changes made while suspended were not painted, so Refresh True forces
    ''' an immediate repaint. Each SuspendDrawing needs a matching call here.
    ''' </summary>
    Public Sub ResumeDrawing(Form As Form, Optional Refresh As Boolean = True)
        SendMessage(Form.Handle, WM_SETREDRAW, True, 0)
        If Refresh Then
            Form.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Control overloads behave like the Form ones, for any single control.
    ''' </summary>
    Public Sub SuspendDrawing(Control As Control)
        SendMessage(Control.Handle, WM_SETREDRAW, False, 0)
    End Sub

    Public Sub ResumeDrawing(Control As Control, Optional Refresh As Boolean = True)
        SendMessage(Control.Handle, WM_SETREDRAW, True, 0)
        If Refresh Then
            Control.Refresh()
        End If
    End Sub

#End Region

#Region "Buttons"

    ''' <summary>
    ''' Draws a keyboard focus cue two pixels inside Bounds: a solid outline 25% darker than Color,
    ''' then a dotted semi-white outline over it, so the dots alternate with the darker colour. Any
    ''' exception is swallowed.
    ''' </summary>
    Public Sub DrawButtonFocus(Graphics As Graphics, Bounds As Rectangle, Color As Color)
        If Bounds.Width > 0 AndAlso Bounds.Height > 0 Then
            Try
                ' These modes are set on the caller's Graphics and left that way after return, so
                ' a caller relying on anti-aliasing must set it again.
                Graphics.PixelOffsetMode = PixelOffsetMode.Default
                Graphics.SmoothingMode = SmoothingMode.Default
                Graphics.InterpolationMode = InterpolationMode.Default
                With Graphics
                    Dim FocusPen As New Pen(Color_Lerp(Color, Color.Black, 0.25F, True))
                    ' DrawRectangle covers width + 1 pixels, so X + 2 and Width − 5 draw from two
                    ' pixels in to three pixels before Right: for Bounds (0,0,80,24) the outline
                    ' spans x 2..77 and y 2..21.
                    .DrawRectangle(FocusPen, New Rectangle(Bounds.X + 2, Bounds.Y + 2, Bounds.Width - 5, Bounds.Height - 5))
                    ' White at 66% alpha, about 168, is dotted over the darker line; the gaps let
                    ' the first outline show through.
                    FocusPen = New Pen(Color_Fade(Color.White, 0.66F))
                    FocusPen.DashStyle = DashStyle.Dot
                    .DrawRectangle(FocusPen, New Rectangle(Bounds.X + 2, Bounds.Y + 2, Bounds.Width - 5, Bounds.Height - 5))
                End With
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Draws a button caption centred in Bounds, optionally preceded by an icon, with a faint
    ''' outline shadow. Disabled buttons draw at half opacity and pressed ones shift one pixel down.
    ''' Text stays on one line and ends with an ellipsis when it does not fit.
    ''' </summary>
    Public Sub DrawButtonText(Graphics As Graphics, Bounds As Rectangle, Color As Color, Font As Font, Text As String, ButtonState As PushButtonState, ShowHotkeyPrefix As Boolean, DrawShadow As Boolean, Icon As Image)
        Dim TextFormat As StringFormat
        Dim TextBrush As SolidBrush
        Dim ShadowBrush As SolidBrush = Nothing

        If Bounds.Width > 0 And Bounds.Height > 0 Then
            Dim Opacity As Single
            If ButtonState = PushButtonState.Disabled Then
                Opacity = 0.5
            Else
                Opacity = 1
            End If

            TextBrush = New SolidBrush(Color_Fade(Color, Opacity))
            If DrawShadow Then
                ' The shadow contrasts with the text: a channel sum up to 382, about half of the
                ' 765 maximum, counts as dark and gets a white shadow, and brighter text gets a
                ' black one, both at a quarter of the text opacity. CInt on the first channel
                ' makes the whole sum Integer arithmetic.
                If CInt(Color.R) + Color.G + Color.B <= 382 Then
                    ShadowBrush = New SolidBrush(Color_Fade(Color.White, Opacity / 4))
                Else
                    ShadowBrush = New SolidBrush(Color_Fade(Color.Black, Opacity / 4))
                End If
            End If

            With Graphics
                .TextRenderingHint = TextRenderingHint.ClearTypeGridFit

                ' NoWrap with EllipsisCharacter keeps the caption on one line and trims it with an
                ' ellipsis; centre alignment on both axes places it within TextBounds.
                TextFormat = New StringFormat(StringFormatFlags.NoWrap)
                TextFormat.Trimming = StringTrimming.EllipsisCharacter
                TextFormat.Alignment = StringAlignment.Center
                TextFormat.LineAlignment = StringAlignment.Center
                If ShowHotkeyPrefix Then
                    TextFormat.HotkeyPrefix = HotkeyPrefix.Show
                Else
                    TextFormat.HotkeyPrefix = HotkeyPrefix.Hide
                End If

                Dim TextBounds As Rectangle
                ' Without an icon the text gets the whole of Bounds.
                If Icon Is Nothing Then
                    TextBounds = Bounds
                Else
                    Dim IconBounds As New Rectangle(0, 0, Icon.Width, Icon.Height)
                    ' The icon is shrunk, never enlarged, to fit Bounds, height first then width,
                    ' keeping its aspect ratio: a 32×32 icon in an 80×24 button becomes 24×24.
                    If IconBounds.Height > Bounds.Height Then
                        IconBounds.Width = CInt(IconBounds.Width / IconBounds.Height * Bounds.Height)
                        IconBounds.Height = Bounds.Height
                    End If
                    If IconBounds.Width > Bounds.Width Then
                        IconBounds.Height = CInt(IconBounds.Height / IconBounds.Width * Bounds.Width)
                        IconBounds.Width = Bounds.Width
                    End If
                    ' Text is measured in the space left beside the icon and rounded up to whole
                    ' pixels, so icon and text can be centred as one block.
                    Dim TextSize As SizeF = .MeasureString(Text, Font, New Size(Bounds.Width - IconBounds.Width, Bounds.Height), TextFormat)
                    TextSize = New Size(CInt(Math.Ceiling(TextSize.Width)), CInt(Math.Ceiling(TextSize.Height)))
                    ' Centres icon and text together: Bounds (0,0,80,24), a 24-pixel icon and
                    ' 30-pixel text give icon x 40 − 27 = 13 and y 0, and the text then starts at
                    ' the icon's right edge, 37, with width 30.
                    IconBounds.Location = New Point(CInt(Bounds.X + Bounds.Width / 2 - (IconBounds.Width + TextSize.Width) / 2), CInt(Bounds.Y + Bounds.Height / 2 - IconBounds.Height / 2))
                    If ButtonState = PushButtonState.Pressed Then
                        IconBounds.Y = IconBounds.Y + 1
                    End If
                    .DrawImage(Icon, IconBounds, New Rectangle(New Point(), Icon.Size), GraphicsUnit.Pixel)
                    TextBounds = New Rectangle(IconBounds.Right, Bounds.Y, CInt(TextSize.Width), Bounds.Height)
                End If

                If ButtonState = PushButtonState.Pressed Then
                    TextBounds.Y = TextBounds.Y + 1
                End If

                ' Four copies offset one pixel up, down, left and right form a soft outline behind
                ' the main text, which is drawn last so it sits on top.
                If DrawShadow Then
                    .DrawString(Text, Font, ShadowBrush, New RectangleF(TextBounds.X, TextBounds.Y - 1, TextBounds.Width, TextBounds.Height), TextFormat)
                    .DrawString(Text, Font, ShadowBrush, New RectangleF(TextBounds.X, TextBounds.Y + 1, TextBounds.Width, TextBounds.Height), TextFormat)
                    .DrawString(Text, Font, ShadowBrush, New RectangleF(TextBounds.X - 1, TextBounds.Y, TextBounds.Width, TextBounds.Height), TextFormat)
                    .DrawString(Text, Font, ShadowBrush, New RectangleF(TextBounds.X + 1, TextBounds.Y, TextBounds.Width, TextBounds.Height), TextFormat)
                End If
                .DrawString(Text, Font, TextBrush, TextBounds, TextFormat)
            End With
            TextBrush.Dispose()
            If ShadowBrush IsNot Nothing Then ShadowBrush.Dispose()
            TextFormat.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Derives one of six button tones from a base colour and state by adjusting it in HLS space.
    ''' Saturation moves a fraction of the way toward 1 (S + (1 − S) × k) and lightness is either
    ''' scaled down (L × k) or moved toward white (L + (1 − L) × k). Hot and Pressed have their own
    ''' tables; every other state, Disabled included, uses the last one.
    ''' </summary>
    Private Function GetButtonColor(Color As Color, ButtonState As PushButtonState, ColorType As ButtonColorTypeEnum) As Color
        Dim IsGray As Boolean
        Dim Result As New HLS
        Result.Color = Color
        ' Greys are detected before any change: their hue is 0, so raising their saturation would
        ' tint them red, and each IsGray test leaves S at 0.
        If Result.S = 0 Then
            IsGray = True
        End If

        If ColorType = ButtonColorTypeEnum.BorderLow Then
            ColorType = ButtonColorTypeEnum.BorderHigh
        End If

        Select Case ButtonState
            Case PushButtonState.Hot
                Select Case ColorType
                    Case ButtonColorTypeEnum.BorderHigh
                        If Not IsGray Then
                            ' Worked example for the Hot border: S 0.4 becomes 0.4 + 0.6 × 0.0641
                            ' ≈ 0.438 and L 0.5 becomes 0.5 × 0.8897 ≈ 0.445, before the final
                            ' border darkening below. Each property assignment recomputes the
                            ' colour at once.
                            Result.S = Result.S + (1 - Result.S) * 0.0641162356704881
                        End If
                        Result.L = Result.L * 0.889705882352941
                    Case ButtonColorTypeEnum.HighHigh
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.168279569892473
                        End If
                        Result.L = Result.L + (1 - Result.L) * 0.243697478991597
                    Case ButtonColorTypeEnum.High
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.111234705228031
                        End If
                        Result.L = Result.L + (1 - Result.L) * 0.147058823529412
                    Case ButtonColorTypeEnum.Mid
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.0667357206274045
                        End If
                        Result.L = Result.L + (1 - Result.L) * 0.0840336134453781
                    Case ButtonColorTypeEnum.Low
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.0525737817433081
                        End If
                        Result.L = Result.L + (1 - Result.L) * 0.0126050420168069
                    Case ButtonColorTypeEnum.BorderLow
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.17741935483871
                        End If
                        Result.L = Result.L * 0.720588235294118
                End Select

            Case PushButtonState.Pressed
                Select Case ColorType
                    Case ButtonColorTypeEnum.BorderHigh
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.133742506423066
                        End If
                        Result.L = Result.L * 0.830882352941176
                    Case ButtonColorTypeEnum.HighHigh
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.0169158143194336
                        End If
                        Result.L = Result.L * 0.970588235294118
                    Case ButtonColorTypeEnum.High
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.0360949268154042
                        End If
                        Result.L = Result.L + (1 - Result.L) * 0.0462184873949581
                    Case ButtonColorTypeEnum.Mid
                        If Not IsGray Then
                            Result.S = Result.S * 0.988015305754097
                        End If
                        Result.L = Result.L * 0.981617647058824
                    Case ButtonColorTypeEnum.Low
                        If Not IsGray Then
                            Result.S = Result.S * 0.993350311262026
                        End If
                        Result.L = Result.L * 0.911764705882353
                    Case ButtonColorTypeEnum.BorderLow
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.0967741935483872
                        End If
                        Result.L = Result.L * 0.75
                End Select

            Case Else
                Select Case ColorType
                    Case ButtonColorTypeEnum.BorderHigh
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.0637293469708892
                        End If
                        Result.L = Result.L * 0.904411764705882
                    Case ButtonColorTypeEnum.HighHigh
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.207223001402525
                        End If
                        Result.L = Result.L + (1 - Result.L) * 0.226890756302521
                    Case ButtonColorTypeEnum.High
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.0851673198673504
                        End If
                        Result.L = Result.L + (1 - Result.L) * 0.100840336134454
                    Case ButtonColorTypeEnum.Low
                        If Not IsGray Then
                            Result.S = Result.S * 0.98540350877193
                        End If
                        ' The factor is the midpoint of 0.9191176 and 1, about 0.9596, so a normal
                        ' Low tone is about 4% darker than the base.
                        Result.L = Result.L * Scalar_Lerp(0.9191176F, 1, 0.5F)
                    Case ButtonColorTypeEnum.BorderLow
                        If Not IsGray Then
                            Result.S = Result.S + (1 - Result.S) * 0.208513468573329
                        End If
                        Result.L = Result.L * 0.713235294117647
                End Select
                ' Alpha 64 makes tones in this branch mostly transparent for Disabled; setting A
                ' does not recompute H, L or S, and later lightness changes keep this alpha
                ' because UpdateColor reuses the current alpha.
                If ButtonState = PushButtonState.Disabled Then
                    Result.A = 64
                End If
        End Select

        ' Both border tones end a further 10% darker after the state table, e.g. L 0.445 becomes
        ' about 0.400.
        If ColorType = ButtonColorTypeEnum.BorderHigh OrElse ColorType = ButtonColorTypeEnum.BorderLow Then
            Result.L = Result.L * 0.9
        End If

        Return Result.Color
    End Function

    ''' <summary>
    ''' Paints a glossy button: a vertical fill in up to three bands from the HighHigh tone at the
    ''' top through High and Mid to Low, a border whose top and bottom halves use separate
    ''' gradients, and short fading highlights at the ends of the first and last inner rows. Any
    ''' exception is swallowed.
    ''' </summary>
    Public Sub DrawPlastic(Graphics As Graphics, Bounds As Rectangle, Color As Color, ButtonState As PushButtonState)
        If Bounds.Width > 0 AndAlso Bounds.Height > 0 Then
            Try
                Dim ColorBorderHigh As Color = GetButtonColor(Color, ButtonState, ButtonColorTypeEnum.BorderHigh)
                Dim ColorHighHigh As Color = GetButtonColor(Color, ButtonState, ButtonColorTypeEnum.HighHigh)
                Dim ColorHigh As Color = GetButtonColor(Color, ButtonState, ButtonColorTypeEnum.High)
                Dim ColorMid As Color = GetButtonColor(Color, ButtonState, ButtonColorTypeEnum.Mid)
                Dim ColorLow As Color = GetButtonColor(Color, ButtonState, ButtonColorTypeEnum.Low)
                Dim ColorBorderLow As Color = GetButtonColor(Color, ButtonState, ButtonColorTypeEnum.BorderLow)

                With Graphics
                    Dim OldClip As Region = .Clip
                    ' Removing the four corner pixels from the clip gives the button one-pixel
                    ' rounded corners; every later fill and border is clipped to this region.
                    Dim ButtonRegion As New Region(Bounds)
                    ButtonRegion.Exclude(New Rectangle(Bounds.X, Bounds.Y, 1, 1))
                    ButtonRegion.Exclude(New Rectangle(Bounds.X, Bounds.Y + Bounds.Height - 1, 1, 1))
                    ButtonRegion.Exclude(New Rectangle(Bounds.X + Bounds.Width - 1, Bounds.Y, 1, 1))
                    ButtonRegion.Exclude(New Rectangle(Bounds.X + Bounds.Width - 1, Bounds.Y + Bounds.Height - 1, 1, 1))
                    .Clip = ButtonRegion

                    Dim EdgeRegion As Region
                    Dim GradientBrush As LinearGradientBrush
                    Dim EdgePen As Pen
                    ' CInt rounds halves to even, so a height of 25 gives 12 and 27 gives 14.
                    Dim HalfHeight As Integer = CInt(Bounds.Height / 2)

                    If Bounds.Width > 2 AndAlso Bounds.Height > 2 Then
                        Dim FillBounds As Rectangle

                        ' Buttons under 10 pixels tall get a single gradient from HighHigh to Low
                        ' inside the border, as there is no room for the three bands.
                        If Bounds.Height < 10 Then
                            FillBounds = New Rectangle(Bounds.X + 1, Bounds.Y + 1, Bounds.Width - 2, Bounds.Height - 2)
                            GradientBrush = New LinearGradientBrush(FillBounds, ColorHighHigh, ColorLow, LinearGradientMode.Vertical)
                            GradientBrush.WrapMode = WrapMode.TileFlipXY
                            .FillRectangle(GradientBrush, FillBounds)
                        Else
                            ' Three bands inside the one-pixel border: for Bounds.Y 0 and Height
                            ' 24, HalfHeight is 12, the first band covers rows 1–3, the second
                            ' rows 4–11 and the third rows 12–22, leaving rows 0 and 23 for the
                            ' border. TileFlipXY mirrors the gradient instead of repeating it, so
                            ' a pixel just outside a brush rectangle does not pick up the opposite
                            ' end colour.
                            FillBounds = New Rectangle(Bounds.X + 1, Bounds.Y + 1, Bounds.Width - 2, 3)
                            GradientBrush = New LinearGradientBrush(FillBounds, ColorHighHigh, ColorHigh, LinearGradientMode.Vertical)
                            GradientBrush.WrapMode = WrapMode.TileFlipXY
                            .FillRectangle(GradientBrush, FillBounds)

                            FillBounds = New Rectangle(Bounds.X + 1, Bounds.Y + 4, Bounds.Width - 2, HalfHeight - 4)
                            GradientBrush = New LinearGradientBrush(FillBounds, ColorHigh, ColorMid, LinearGradientMode.Vertical)
                            GradientBrush.WrapMode = WrapMode.TileFlipXY
                            .FillRectangle(GradientBrush, FillBounds)

                            FillBounds = New Rectangle(Bounds.X + 1, Bounds.Y + HalfHeight, Bounds.Width - 2, Bounds.Height - HalfHeight - 1)
                            GradientBrush = New LinearGradientBrush(FillBounds, ColorMid, ColorLow, LinearGradientMode.Vertical)
                            GradientBrush.WrapMode = WrapMode.TileFlipXY
                            .FillRectangle(GradientBrush, FillBounds)
                        End If

                        ' Upper border
                        EdgeRegion = ButtonRegion.Clone
                        ' The upper border clip removes the lower half, so the full rectangle
                        ' outline is drawn but only its top half shows, fading from BorderHigh
                        ' toward a half-transparent BorderLow.
                        EdgeRegion.Exclude(New Rectangle(Bounds.X, Bounds.Y + HalfHeight, Bounds.Width, Bounds.Height - HalfHeight))
                        .Clip = EdgeRegion
                        ' Width and height minus one because DrawRectangle covers one extra pixel
                        ' on the right and bottom.
                        FillBounds = New Rectangle(Bounds.Location, New Size(Bounds.Width - 1, Bounds.Height - 1))
                        GradientBrush = New LinearGradientBrush(FillBounds, ColorBorderHigh, Color_Fade(ColorBorderLow, 0.5F), LinearGradientMode.Vertical)
                        GradientBrush.WrapMode = WrapMode.TileFlipXY
                        EdgePen = New Pen(GradientBrush)
                        .DrawRectangle(EdgePen, FillBounds)

                        ' Lower border
                        EdgeRegion = ButtonRegion.Clone
                        ' The mirror pass keeps only the lower half, fading from a
                        ' half-transparent BorderHigh to BorderLow, so the border darkens toward
                        ' the bottom.
                        EdgeRegion.Exclude(New Rectangle(Bounds.X, Bounds.Y, Bounds.Width, HalfHeight))
                        .Clip = EdgeRegion
                        FillBounds = New Rectangle(Bounds.Location, New Size(Bounds.Width - 1, Bounds.Height - 1))
                        GradientBrush = New LinearGradientBrush(FillBounds, Color_Fade(ColorBorderHigh, 0.5F), ColorBorderLow, LinearGradientMode.Vertical)
                        GradientBrush.WrapMode = WrapMode.TileFlipXY
                        EdgePen = New Pen(GradientBrush)
                        .DrawRectangle(EdgePen, FillBounds)

                        ' Highlights are drawn only for a fully opaque base colour. Each is a
                        ' 5-pixel horizontal fade at one end of the first inner row (BorderHigh)
                        ' or the last inner row (BorderLow) at a third of that tone's alpha,
                        ' fading to transparent toward the middle.
                        If Color.A = 255 Then
                            ' Top highlights
                            EdgeRegion = New Region(New Rectangle(Bounds.X + 1, Bounds.Y + 1, Bounds.Width - 2, 1))
                            .Clip = EdgeRegion
                            FillBounds = New Rectangle(Bounds.X + 1, Bounds.Y + 1, 5, 1)
                            GradientBrush = New LinearGradientBrush(FillBounds, Color_Fade(ColorBorderHigh, 0.33F), Color.Transparent, LinearGradientMode.Horizontal)
                            GradientBrush.WrapMode = WrapMode.TileFlipXY
                            .FillRectangle(GradientBrush, FillBounds)
                            FillBounds = New Rectangle(Bounds.X + Bounds.Width - 6, Bounds.Y + 1, 5, 1)
                            GradientBrush = New LinearGradientBrush(FillBounds, Color.Transparent, Color_Fade(ColorBorderHigh, 0.33F), LinearGradientMode.Horizontal)
                            GradientBrush.WrapMode = WrapMode.TileFlipXY
                            .FillRectangle(GradientBrush, FillBounds)

                            ' Bottom highlights
                            EdgeRegion = New Region(New Rectangle(Bounds.X + 1, Bounds.Y + Bounds.Height - 2, Bounds.Width - 2, 1))
                            .Clip = EdgeRegion
                            FillBounds = New Rectangle(Bounds.X + 1, Bounds.Y + Bounds.Height - 2, 5, 1)
                            GradientBrush = New LinearGradientBrush(FillBounds, Color_Fade(ColorBorderLow, 0.33F), Color.Transparent, LinearGradientMode.Horizontal)
                            GradientBrush.WrapMode = WrapMode.TileFlipXY
                            .FillRectangle(GradientBrush, FillBounds)
                            FillBounds = New Rectangle(Bounds.X + Bounds.Width - 6, Bounds.Y + Bounds.Height - 2, 5, 1)
                            GradientBrush = New LinearGradientBrush(FillBounds, Color.Transparent, Color_Fade(ColorBorderLow, 0.33F), LinearGradientMode.Horizontal)
                            GradientBrush.WrapMode = WrapMode.TileFlipXY
                            .FillRectangle(GradientBrush, FillBounds)
                        End If
                    Else
                        ' Buttons two pixels or less in either direction get a flat Mid fill.
                        .FillRectangle(New SolidBrush(ColorMid), Bounds)
                    End If

                    ' Puts back the caller's clip saved at the start.
                    .Clip = OldClip
                End With
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#Region "Glass"

    ''' <summary>
    ''' Draws a glass icon tile in three layers: the tinted background, then Icon inset by an eighth
    ''' of the size on each side, then the shine and border on top, so the shine overlays the icon.
    ''' </summary>
    Public Sub DrawGlassIcon(Graphics As Graphics, Bounds As RectangleF, GlassShape As GlassShape, Color As Color, Highlight As Color, Icon As Image, Gloss As Single)
        DrawGlassIcon_Back(Graphics, Bounds, GlassShape, Color, Highlight, Gloss)
        If Icon IsNot Nothing Then
            Dim OldInterpolation As InterpolationMode = Graphics.InterpolationMode
            Dim OldSmoothing As SmoothingMode = Graphics.SmoothingMode
            Dim IconMargin As Single = 0.125F
            Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            Graphics.SmoothingMode = SmoothingMode.HighQuality
            ' The icon fills the middle 75%: for Bounds (0,0,32,32) it lands at (4,4,24,24).
            ' Interpolation and smoothing are restored afterwards.
            Graphics.DrawImage(Icon, New RectangleF(Bounds.X + Bounds.Width * IconMargin, Bounds.Y + Bounds.Height * IconMargin, Bounds.Width * (1 - IconMargin * 2), Bounds.Height * (1 - IconMargin * 2)))
            Graphics.InterpolationMode = OldInterpolation
            Graphics.SmoothingMode = OldSmoothing
        End If
        DrawGlassIcon_Fore(Graphics, Bounds, GlassShape, Color, Highlight, Gloss)
    End Sub

    ''' <summary>
    ''' Builds the outline from Bounds and GlassShape with GetPath and delegates to the path
    ''' overload.
    ''' </summary>
    Public Sub DrawGlassIcon_Back(Graphics As Graphics, Bounds As RectangleF, GlassShape As GlassShape, Color As Color, Highlight As Color, Gloss As Single)
        DrawGlassIcon_Back(Graphics, GetPath(Bounds, GlassShape), Color, Highlight, Gloss)
    End Sub

    ''' <summary>
    ''' Fills GP with a vertical gradient that is darker at the top, then draws an inset border 60%
    ''' toward black. A Highlight with non-zero alpha is blended into every colour in proportion to
    ''' its alpha, and the base colour's own alpha is kept throughout. Smoothing is restored on
    ''' exit.
    ''' </summary>
    Public Sub DrawGlassIcon_Back(Graphics As Graphics, GP As GraphicsPath, Color As Color, Highlight As Color, Gloss As Single)
        Dim OldSmoothing As SmoothingMode = Graphics.SmoothingMode
        Graphics.SmoothingMode = SmoothingMode.HighQuality

        ' Gloss sets the darkening: with Gloss 0.5 the top is 75% toward black and the bottom 10%;
        ' from Gloss 2/3 upward the top is fully black.
        Dim TopColor As Color = Color_Lerp(Color, Color.Black, CSng(Math.Min(Gloss * 1.5, 1)), False)
        Dim BottomColor As Color = Color_Lerp(Color, Color.Black, CSng(Gloss * 0.2), False)
        If Highlight.A > 0 Then
            TopColor = Color_Lerp(TopColor, Highlight, CSng(Highlight.A / 255), False)
            BottomColor = Color_Lerp(BottomColor, Highlight, CSng(Highlight.A / 255), False)
        End If
        Graphics.FillPath(New LinearGradientBrush(GP.GetBounds, TopColor, BottomColor, LinearGradientMode.Vertical), GP)

        TopColor = Color_Lerp(Color, Color.Black, 0.6F, False)
        If Highlight.A > 0 Then
            TopColor = Color_Lerp(TopColor, Highlight, CSng(Highlight.A / 255), False)
        End If
        Dim BorderPen As New Pen(TopColor)
        ' Inset alignment keeps the pen's width inside the path, so the border stays within the
        ' filled shape.
        BorderPen.Alignment = PenAlignment.Inset
        Graphics.DrawPath(BorderPen, GP)

        Graphics.SmoothingMode = OldSmoothing
    End Sub

    ''' <summary>
    ''' Builds the outer and inner outlines from Bounds and GlassShape and delegates to the path
    ''' overload.
    ''' </summary>
    Public Sub DrawGlassIcon_Fore(Graphics As Graphics, Bounds As RectangleF, GlassShape As GlassShape, Color As Color, Highlight As Color, Gloss As Single)
        DrawGlassIcon_Fore(Graphics, GetPath(Bounds, GlassShape), GetPath_Inner(Bounds, GlassShape), Color, Highlight, Gloss)
    End Sub

    ''' <summary>
    ''' Overlays a white shine: a shape along the top of GP's bounds that closes with a curve bowing
    ''' upward from 40% of the height, filled with a white gradient clipped to GP, then a dark
    ''' 1-pixel border. The shine's strength follows the base colour's alpha.
    ''' </summary>
    Public Sub DrawGlassIcon_Fore(Graphics As Graphics, GP As GraphicsPath, GP_Inset As GraphicsPath, Color As Color, Highlight As Color, Gloss As Single)
        Dim OldSmoothing As SmoothingMode = Graphics.SmoothingMode
        Graphics.SmoothingMode = SmoothingMode.HighQuality

        Dim TopColor, BottomColor As Color
        Dim OldClip As Region
        Dim ShinePath As New GraphicsPath
        Dim Inset As Single = 1
        Dim PathBounds As RectangleF = GP.GetBounds

        ShinePath.AddLine(PathBounds.X, PathBounds.Y, PathBounds.Right, PathBounds.Y)
        ' The end points are computed while Inset is still 1, one pixel in from each side; Inset
        ' is reassigned below for the control points, so this line must stay before that
        ' assignment.
        Dim CurvePoints() As PointF = {New PointF(PathBounds.Right - Inset, CSng(PathBounds.Y + PathBounds.Height * 0.4)), New PointF(), New PointF(), New PointF(PathBounds.X + Inset, CSng(PathBounds.Y + PathBounds.Height * 0.4))}
        Dim ShineBrush As LinearGradientBrush
        Dim BorderPen As Pen

        ' Control points sit Inset up and inward from the end points, bowing the curve upward: for
        ' bounds (0,0,40,40) the ends are (39,16) and (1,16), Inset is 8 and the controls are
        ' (31,8) and (9,8).
        Inset = CSng(Math.Min(PathBounds.Width, PathBounds.Height) * 0.2)
        CurvePoints(1) = PointF.Add(CurvePoints(0), New Size(CInt(-Inset), CInt(-Inset)))
        CurvePoints(2) = PointF.Add(CurvePoints(3), New Size(CInt(Inset), CInt(-Inset)))
        ShinePath.AddBezier(CurvePoints(0), CurvePoints(1), CurvePoints(2), CurvePoints(3))

        ' White from full alpha at the top to 12.5% at the bottom, both scaled by the base alpha:
        ' an opaque colour gives 255 down to 32.
        TopColor = Color_Fade(Color.White, CSng(1 * (Color.A / 255)))
        BottomColor = Color_Fade(Color.White, CSng(0.125 * (Color.A / 255)))
        If Highlight.A > 0 Then
            TopColor = Color_Lerp(TopColor, Highlight, CSng(Highlight.A / 255), False)
            BottomColor = Color_Lerp(BottomColor, Highlight, CSng(Highlight.A / 255), False)
        End If
        ShineBrush = New LinearGradientBrush(ShinePath.GetBounds, TopColor, BottomColor, LinearGradientMode.Vertical)
        ShineBrush.WrapMode = WrapMode.TileFlipXY

        OldClip = Graphics.Clip
        ' The shine starts at the bounds' corners, outside any rounded corners of GP, so the clip
        ' to GP trims it; the caller's clip is then restored.
        Graphics.Clip = New Region(GP)
        Graphics.FillPath(ShineBrush, ShinePath)
        Graphics.Clip = OldClip

        TopColor = Color_Lerp(Color, Color.Black, 0.6F, False)
        If Highlight.A > 0 Then
            TopColor = Color_Lerp(TopColor, Highlight, CSng(Highlight.A / 255), False)
        End If
        BorderPen = New Pen(TopColor, 1)
        Graphics.DrawPath(BorderPen, GP)

        Graphics.SmoothingMode = OldSmoothing
    End Sub

    ''' <summary>
    ''' Builds the outer outline for a GlassShape inside Bounds. Indent sizes the corner curves and
    ''' defaults per shape when negative; it is capped at half the width. Right and bottom edges sit
    ''' one pixel inside Bounds, matching how a 1-pixel pen covers the pixel after the last
    ''' coordinate. All paths use winding fill.
    ''' </summary>
    Public Function GetPath(Bounds As RectangleF, PathType As GlassShape, Optional Indent As Single = -1) As GraphicsPath
        Dim Result As GraphicsPath

        Select Case PathType
            Case GlassShape.RectangleRounded
                If Indent < 0 Then
                    ' Default corner size is 20% of the shorter side; each arc's rectangle is
                    ' Indent wide, so the corner radius is Indent/2. Example: 100×30 gives Indent
                    ' 6, and the right arcs start at x 100 − 7 = 93 and end at 99.
                    Indent = CSng(Math.Min(Bounds.Width, Bounds.Height) * 0.2)
                End If
                If Indent > Bounds.Width / 2 Then
                    Indent = Bounds.Width / 2
                End If
                Result = New GraphicsPath(FillMode.Winding)
                Result.AddArc(New RectangleF(Bounds.X, Bounds.Y, Indent, Indent), 180, 90)
                Result.AddArc(New RectangleF(Bounds.Right - (Indent + 1), Bounds.Y, Indent, Indent), -90, 90)
                Result.AddArc(New RectangleF(Bounds.Right - (Indent + 1), Bounds.Bottom - (Indent + 1), Indent, Indent), 0, 90)
                Result.AddArc(New RectangleF(Bounds.X, Bounds.Bottom - (Indent + 1), Indent, Indent), 90, 90)
                Result.CloseFigure()

            ' Pill-like shape: each end is nearly half an ellipse Indent × 2 wide spanning the
            ' full height, joined by straight top and bottom lines; Indent defaults to an eighth
            ' of the height.
            Case GlassShape.RectangleSoft
                If Indent < 0 Then
                    Indent = Bounds.Height / 8
                End If
                If Indent > Bounds.Width / 2 Then
                    Indent = Bounds.Width / 2
                End If
                Result = New GraphicsPath(FillMode.Winding)
                ' GDI+ angles run clockwise from the x-axis, so the left arc starts just past the
                ' bottom (91°) and sweeps 178° through the leftmost point to just before the top;
                ' the right arc does the same from −89°.
                Result.AddArc(New RectangleF(Bounds.X, Bounds.Y, Indent * 2, Bounds.Height - 1), 91, 178)
                Result.AddLine(New PointF(Bounds.X + Indent, Bounds.Y), New PointF(Bounds.Right - 1 - Indent, Bounds.Y))
                Result.AddArc(New RectangleF(Bounds.Right - 1 - Indent * 2, Bounds.Y, Indent * 2, Bounds.Height - 1), -89, 178)
                Result.AddLine(New PointF(Bounds.Right - Indent, Bounds.Bottom - 1), New PointF(Bounds.X + Indent, Bounds.Bottom - 1))
                Result.CloseFigure()

            ' Rounded rectangle with a point on the left: the tip sits at mid-height on the left
            ' edge and its slopes end ArrowWidth to the right, at the top and bottom edges; only
            ' the right corners are rounded.
            Case GlassShape.RectangleRoundedArrowLeft
                If Indent < 0 Then
                    Indent = CSng(Math.Min(Bounds.Width, Bounds.Height) * 0.2)
                End If
                If Indent > Bounds.Width / 2 Then
                    Indent = Bounds.Width / 2
                End If
                ' The point is 30% of the height long, capped so it leaves room for the corner: a
                ' shape 30 pixels high gets 9 pixels.
                Dim ArrowWidth As Single = CSng(Bounds.Height * 0.3)
                If ArrowWidth > Bounds.Width - Indent Then
                    ArrowWidth = Bounds.Width - Indent
                End If
                Result = New GraphicsPath(FillMode.Winding)
                Result.AddLine(Bounds.X, Bounds.Y + Bounds.Height / 2, Bounds.X + ArrowWidth, Bounds.Y)
                Result.AddArc(New RectangleF(Bounds.Right - (Indent + 1), Bounds.Y, Indent, Indent), -90, 90)
                Result.AddArc(New RectangleF(Bounds.Right - (Indent + 1), Bounds.Bottom - (Indent + 1), Indent, Indent), 0, 90)
                Result.AddLine(Bounds.X + ArrowWidth, Bounds.Bottom - 1, Bounds.X, Bounds.Y + Bounds.Height / 2)
                Result.CloseFigure()

            ' Mirror of the left arrow: rounded left corners and a tip at mid-height on the right
            ' edge; the second line starts from the path's last point so the two slopes join
            ' without a gap.
            Case GlassShape.RectangleRoundedArrowRight
                If Indent < 0 Then
                    Indent = CSng(Math.Min(Bounds.Width, Bounds.Height) * 0.2)
                End If
                If Indent > Bounds.Width / 2 Then
                    Indent = Bounds.Width / 2
                End If
                Dim ArrowWidth As Single = CSng(Bounds.Height * 0.3)
                If ArrowWidth > Bounds.Width - Indent Then
                    ArrowWidth = Bounds.Width - Indent
                End If
                Result = New GraphicsPath(FillMode.Winding)
                Result.AddArc(New RectangleF(Bounds.X, Bounds.Y, Indent, Indent), 180, 90)
                Result.AddLine(Bounds.Right - ArrowWidth, Bounds.Y, Bounds.Right - 1, Bounds.Y + Bounds.Height / 2)
                Result.AddLine(Result.GetLastPoint, New Point(CInt(Bounds.Right - ArrowWidth), CInt(Bounds.Bottom - 1)))
                Result.AddArc(New RectangleF(Bounds.X, Bounds.Bottom - (Indent + 1), Indent, Indent), 90, 90)
                Result.CloseFigure()

            ' Plain rectangle, for GlassShape.Rectangle and any unmatched value, one pixel smaller
            ' in width and height.
            Case Else
                Result = New GraphicsPath(FillMode.Winding)
                Result.AddRectangle(New RectangleF(Bounds.X, Bounds.Y, Bounds.Width - 1, Bounds.Height - 1))
                Result.CloseFigure()
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Builds the outline one pixel inside GetPath's for the same Bounds and shape, used for frames
    ''' and focus rings. Defaults and caps match GetPath, but the rounded and arrow shapes raise
    ''' Indent to at least 2, because their inner arcs are Indent − 2 across.
    ''' </summary>
    Private Function GetPath_Inner(Bounds As RectangleF, PathType As GlassShape, Optional Indent As Single = -1) As GraphicsPath
        Dim Result As GraphicsPath

        Select Case PathType
            Case GlassShape.RectangleRounded
                If Indent < 0 Then
                    Indent = CSng(Math.Min(Bounds.Width, Bounds.Height) * 0.2)
                End If
                If Indent > Bounds.Width / 2 Then
                    Indent = Bounds.Width / 2
                End If
                If Indent < 2 Then
                    Indent = 2
                End If
                Result = New GraphicsPath(FillMode.Winding)
                ' At exactly 2 the arcs would be 0 across, so straight geometry is used instead.
                If Indent = 2 Then
                    Result.AddRectangle(Bounds)
                Else
                    ' Example: 100×30 gives Indent 6 and arcs 4 across at x 1 and at 100 − 2 − 4 =
                    ' 94, ending at 98, one pixel inside the outer arcs' 93..99.
                    Result.AddArc(New RectangleF(Bounds.X + 1, Bounds.Y + 1, Indent - 2, Indent - 2), 180, 90)
                    Result.AddArc(New RectangleF(Bounds.Right - 2 - (Indent - 2), Bounds.Y + 1, Indent - 2, Indent - 2), -90, 90)
                    Result.AddArc(New RectangleF(Bounds.Right - 2 - (Indent - 2), Bounds.Bottom - 2 - (Indent - 2), Indent - 2, Indent - 2), 0, 90)
                    Result.AddArc(New RectangleF(Bounds.X + 1, Bounds.Bottom - 2 - (Indent - 2), Indent - 2, Indent - 2), 90, 90)
                End If
                Result.CloseFigure()

            Case GlassShape.RectangleSoft
                If Indent < 0 Then
                    Indent = Bounds.Height / 8
                End If
                If Indent > Bounds.Width / 2 Then
                    Indent = Bounds.Width / 2
                End If
                Result = New GraphicsPath(FillMode.Winding)
                Result.AddArc(New RectangleF(Bounds.X + 1, Bounds.Y + 1, Indent * 2, Bounds.Height - 3), 91, 178)
                Result.AddLine(New PointF(Bounds.X + 1 + Indent, Bounds.Y), New PointF(Bounds.Right - 3 - Indent, Bounds.Y))
                Result.AddArc(New RectangleF(Bounds.Right - 2 - Indent * 2, Bounds.Y + 1, Indent * 2, Bounds.Height - 3), -89, 178)
                Result.AddLine(New PointF(Bounds.Right - 1 - Indent, Bounds.Bottom - 2), New PointF(Bounds.X + 1 + Indent, Bounds.Bottom - 2))
                Result.CloseFigure()

            Case GlassShape.RectangleRoundedArrowLeft
                If Indent < 0 Then
                    Indent = CSng(Math.Min(Bounds.Width, Bounds.Height) * 0.2)
                End If
                If Indent > Bounds.Width / 2 Then
                    Indent = Bounds.Width / 2
                End If
                If Indent < 2 Then
                    Indent = 2
                End If
                Dim ArrowWidth As Single = CSng(Bounds.Height * 0.3)
                If ArrowWidth > Bounds.Width - Indent Then
                    ArrowWidth = Bounds.Width - Indent
                End If
                Result = New GraphicsPath(FillMode.Winding)
                Result.AddLine(Bounds.X + 2.33F, Bounds.Y + Bounds.Height / 2, Bounds.X + ArrowWidth + 0.33F, Bounds.Y + 2)
                If Indent = 2 Then
                    Result.AddLine(Bounds.Right - 2, Bounds.Y + 2, Bounds.Right - 2, Bounds.Bottom - 2)
                Else
                    Result.AddArc(New RectangleF(Bounds.Right - 2 - (Indent - 2), Bounds.Y + 1, Indent - 2, Indent - 2), -90, 90)
                    Result.AddArc(New RectangleF(Bounds.Right - 2 - (Indent - 2), Bounds.Bottom - 2 - (Indent - 2), Indent - 2, Indent - 2), 0, 90)
                End If
                Result.AddLine(Bounds.X + ArrowWidth + 0.33F, Bounds.Bottom - 2, Bounds.X + 2.33F, Bounds.Y + Bounds.Height / 2)
                Result.CloseFigure()

            Case GlassShape.RectangleRoundedArrowRight
                If Indent < 0 Then
                    Indent = CSng(Math.Min(Bounds.Width, Bounds.Height) * 0.2)
                End If
                If Indent > Bounds.Width / 2 Then
                    Indent = Bounds.Width / 2
                End If
                If Indent < 2 Then
                    Indent = 2
                End If
                Dim ArrowWidth As Single = CSng(Bounds.Height * 0.3)
                If ArrowWidth > Bounds.Width - Indent Then
                    ArrowWidth = Bounds.Width - Indent
                End If
                Result = New GraphicsPath(FillMode.Winding)
                If Indent = 2 Then
                    Result.AddLine(Bounds.X + 2, Bounds.Bottom - 2, Bounds.X + 2, Bounds.Y + 2)
                Else
                    Result.AddArc(New RectangleF(Bounds.X + 1, Bounds.Bottom - 2 - (Indent - 2), Indent - 2, Indent - 2), 90, 90)
                    Result.AddArc(New RectangleF(Bounds.X + 1, Bounds.Y + 1, Indent - 2, Indent - 2), 180, 90)
                End If
                Result.AddLine(Bounds.Right - ArrowWidth - 0.33F, Bounds.Y + 1, Bounds.Right - 2.33F, Bounds.Y + Bounds.Height / 2)
                Result.AddLine(Bounds.Right - 2.33F, Bounds.Y + Bounds.Height / 2, Bounds.Right - ArrowWidth - 0.33F, Bounds.Bottom - 2)
                Result.CloseFigure()

            Case Else
                Result = New GraphicsPath(FillMode.Winding)
                Result.AddRectangle(New RectangleF(Bounds.X + 1, Bounds.Y + 1, Bounds.Width - 3, Bounds.Height - 3))
                Result.CloseFigure()
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Draws a complete glass button on one outline: body, shine, then optional frame and focus
    ''' rings, in that order so each later pass paints over the earlier ones. Smoothing is forced to
    ''' HighQuality for the duration and restored.
    ''' </summary>
    Public Sub DrawGlass(Graphics As Graphics, Bounds As RectangleF, GlassShape As GlassShape, Color As Color, Highlight As Color, Gloss As Single, Framed As Boolean, Focused As Boolean)
        Dim OuterPath As GraphicsPath = Nothing
        Dim InnerPath As GraphicsPath = Nothing
        Dim OldSmoothing As SmoothingMode = Graphics.SmoothingMode
        Graphics.SmoothingMode = SmoothingMode.HighQuality

        OuterPath = GetPath(Bounds, GlassShape)
        DrawGlass_Back(Graphics, OuterPath, Color, Highlight, Gloss)
        DrawGlass_Fore(Graphics, OuterPath, Color, Highlight, Gloss)
        ' The inner outline is built only when the frame or focus pass needs it.
        If Framed Or Focused Then
            InnerPath = GetPath_Inner(Bounds, GlassShape)
        End If
        If Framed Then
            DrawGlass_Frame(Graphics, OuterPath, InnerPath, Color, Highlight, Gloss)
        End If
        If Focused Then
            DrawGlass_Focus(Graphics, OuterPath, InnerPath, Color)
        End If

        Graphics.SmoothingMode = OldSmoothing
    End Sub

    ''' <summary>
    ''' Builds the outline with GetPath and delegates to the path overload.
    ''' </summary>
    Public Sub DrawGlass_Back(Graphics As Graphics, Bounds As RectangleF, GlassShape As GlassShape, Color As Color, Highlight As Color, Gloss As Single)
        DrawGlass_Back(Graphics, GetPath(Bounds, GlassShape), Color, Highlight, Gloss)
    End Sub

    ''' <summary>
    ''' Fills GP as two halves with separate vertical gradients, which gives the hard horizontal
    ''' edge of a glass surface. Each half is clipped by intersecting with the caller's clip, and
    ''' the saved clip is put back after each half. A path with zero width or height draws nothing.
    ''' </summary>
    Public Sub DrawGlass_Back(Graphics As Graphics, GP As GraphicsPath, Color As Color, Highlight As Color, Gloss As Single)
        Dim TopColor, BottomColor As Color
        Dim PathBounds As RectangleF = GP.GetBounds

        If PathBounds.Width > 0 AndAlso PathBounds.Height > 0 Then
            Dim GlassBrush As LinearGradientBrush
            ' Graphics.Clip returns a copy, so OldClip keeps the caller's clip while SetClip
            ' narrows the live one.
            Dim OldClip As Region = Graphics.Clip

            ' Upper half
            TopColor = Color_Lerp(Color, Color.White, Gloss, False)
            BottomColor = Color_Lerp(Color, Color.Black, CSng(0.4 * Gloss), False)
            If Highlight.A > 0 Then
                TopColor = Color_Lerp(TopColor, Highlight, CSng(Highlight.A / 255), False)
                BottomColor = Color_Lerp(BottomColor, Highlight, CSng(Highlight.A / 255), False)
            End If
            ' The upper half runs from Gloss toward white down to 0.4 × Gloss toward black; the
            ' lower half from 0.8 × Gloss toward black back to 0.4 × Gloss. With Gloss 0.5 that is
            ' 50% white to 20% black, then 40% black to 20% black, so the darkest band lies just
            ' below the middle.
            GlassBrush = New LinearGradientBrush(New RectangleF(PathBounds.X, PathBounds.Y, PathBounds.Width, PathBounds.Height / 2), TopColor, BottomColor, LinearGradientMode.Vertical)
            GlassBrush.WrapMode = WrapMode.TileFlipXY
            Graphics.SetClip(New RectangleF(PathBounds.X, PathBounds.Y, PathBounds.Width, PathBounds.Height / 2), CombineMode.Intersect)
            Graphics.FillPath(GlassBrush, GP)
            Graphics.Clip = OldClip

            ' Lower half
            TopColor = Color_Lerp(Color, Color.Black, CSng(Gloss * 0.8), False)
            BottomColor = Color_Lerp(Color, Color.Black, CSng(0.4 * Gloss), False)
            If Highlight.A > 0 Then
                TopColor = Color_Lerp(TopColor, Highlight, CSng(Highlight.A / 255), False)
                BottomColor = Color_Lerp(BottomColor, Highlight, CSng(Highlight.A / 255), False)
            End If
            GlassBrush = New LinearGradientBrush(New RectangleF(PathBounds.X, PathBounds.Y + PathBounds.Height / 2, PathBounds.Width, PathBounds.Height - PathBounds.Height / 2), TopColor, BottomColor, LinearGradientMode.Vertical)
            GlassBrush.WrapMode = WrapMode.TileFlipXY
            Graphics.SetClip(New RectangleF(PathBounds.X, PathBounds.Y + PathBounds.Height / 2, PathBounds.Width, PathBounds.Height / 2), CombineMode.Intersect)
            Graphics.FillPath(GlassBrush, GP)
            Graphics.Clip = OldClip
        End If
    End Sub

    ''' <summary>
    ''' Builds the outline with GetPath and delegates to the path overload.
    ''' </summary>
    Public Sub DrawGlass_Fore(Graphics As Graphics, Bounds As RectangleF, GlassShape As GlassShape, Color As Color, Highlight As Color, Gloss As Single)
        DrawGlass_Fore(Graphics, GetPath(Bounds, GlassShape), Color, Highlight, Gloss)
    End Sub

    ''' <summary>
    ''' Adds a faint white haze over the upper half, transparent at the top and strongest at the
    ''' middle, clipped to that half.
    ''' </summary>
    Public Sub DrawGlass_Fore(Graphics As Graphics, GP As GraphicsPath, Color As Color, Highlight As Color, Gloss As Single)
        Dim TopColor, BottomColor As Color
        Dim PathBounds As RectangleF = GP.GetBounds

        If PathBounds.Width > 0 AndAlso PathBounds.Height > 0 Then
            TopColor = Color.Transparent
            ' Haze strength is 15% of Gloss times the base alpha: Gloss 1 on an opaque colour
            ' gives alpha 38.
            BottomColor = Color_Fade(Color.White, CSng(0.15 * Gloss * (Color.A / 255)))
            Dim ShineBrush As New LinearGradientBrush(New RectangleF(PathBounds.X, PathBounds.Y, PathBounds.Width, CSng(PathBounds.Height * 0.5)), TopColor, BottomColor, LinearGradientMode.Vertical)
            ShineBrush.WrapMode = WrapMode.TileFlipXY
            Dim OldClip As Region = Graphics.Clip
            Graphics.SetClip(New RectangleF(PathBounds.X, PathBounds.Y, PathBounds.Width, PathBounds.Height / 2), CombineMode.Intersect)
            Graphics.FillPath(ShineBrush, GP)
            Graphics.Clip = OldClip
        End If
    End Sub

    ''' <summary>
    ''' Builds both outlines and delegates to the path overload.
    ''' </summary>
    Public Sub DrawGlass_Focus(Graphics As Graphics, Bounds As RectangleF, GlassShape As GlassShape, Color As Color)
        DrawGlass_Focus(Graphics, GetPath(Bounds, GlassShape), GetPath_Inner(Bounds, GlassShape), Color)
    End Sub

    ''' <summary>
    ''' Focus ring: a 3-pixel half-transparent light halo along the inner outline, a crisp 1-pixel
    ''' light line on top of it, and a dark line on the outer outline.
    ''' </summary>
    Public Sub DrawGlass_Focus(Graphics As Graphics, GP_Outer As GraphicsPath, GP_Inner As GraphicsPath, Color As Color)
        ' The white target carries Color's own alpha, so with LerpAlpha True the blend changes
        ' only RGB, 60% toward white; the halo then halves that alpha.
        Dim FocusPen As New Pen(Color_Fade(Color_Lerp(Color, Color.FromArgb(Color.A, 255, 255, 255), 0.6F, True), 0.5F), 3)
        Graphics.DrawPath(FocusPen, GP_Inner)
        FocusPen = New Pen(Color_Lerp(Color, Color.FromArgb(Color.A, 255, 255, 255), 0.6F, True))
        Graphics.DrawPath(FocusPen, GP_Inner)
        FocusPen = New Pen(Color_Lerp(Color, Color.FromArgb(Color.A, 0, 0, 0), 0.6F, True))
        Graphics.DrawPath(FocusPen, GP_Outer)
    End Sub

    ''' <summary>
    ''' Builds both outlines and delegates to the path overload.
    ''' </summary>
    Public Sub DrawGlass_Frame(Graphics As Graphics, Bounds As RectangleF, GlassShape As GlassShape, Color As Color, Highlight As Color, Gloss As Single)
        DrawGlass_Frame(Graphics, GetPath(Bounds, GlassShape), GetPath_Inner(Bounds, GlassShape), Color, Highlight, Gloss)
    End Sub

    Public Sub DrawGlass_Frame(Graphics As Graphics, GP_Outer As GraphicsPath, GP_Inner As GraphicsPath, Color As Color, Highlight As Color, Gloss As Single)
        Dim FramePen As Pen
        Dim FrameColor As Color

        If GP_Inner IsNot Nothing Then
            FrameColor = Color_Fade(Color_Lerp(Color, Color.White, 0.6F, False), Gloss)
            If Highlight.A > 0 Then
                FrameColor = Color_Lerp(FrameColor, Highlight, CSng(Highlight.A / 255), False)
            End If
            FramePen = New Pen(FrameColor)
            FramePen.Alignment = PenAlignment.Inset
            Graphics.DrawPath(FramePen, GP_Inner)
        End If

        FrameColor = Color_Lerp(Color, Color.Black, 0.6F, False)
        If Highlight.A > 0 Then
            FrameColor = Color_Lerp(FrameColor, Highlight, CSng(Highlight.A / 255), False)
        End If
        FramePen = New Pen(FrameColor)
        FramePen.Alignment = PenAlignment.Inset
        Graphics.DrawPath(FramePen, GP_Outer)
    End Sub

#End Region

#Region "Timing"

    ''' <summary>
    ''' Milliseconds since the first call in the process; the first call starts the clock and
    ''' returns 0. Every time-based helper here reads it, so start times stored by callers must come
    ''' from this function too.
    ''' </summary>
    Public Function TickCount() As Long
        If _Stopwatch Is Nothing Then
            _Stopwatch = Stopwatch.StartNew
            _StopwatchModifier = CSng(Stopwatch.Frequency / 1000)
        End If
        ' Example: with 3,000 ticks per millisecond, 4,500,000 elapsed ticks return 1,500; CLng
        ' rounds the quotient to the nearest whole millisecond.
        Return CLng(_Stopwatch.ElapsedTicks / _StopwatchModifier)
    End Function

#End Region

#Region "Errors"

    ''' <summary>
    ''' Reports an exception caught in paint code on the console; True asks the caller to show the
    ''' message in the control.
    ''' </summary>
    Public Function BugStop_ShowError(ex As Exception) As Boolean
        Console.WriteLine(ex.ToString)
        Return True
    End Function

#End Region

#Region "Types"

    ''' <summary>
    ''' Keeps a Color and its hue, lightness and saturation in step: setting Color or R, G or B
    ''' recomputes H, L and S; setting H, L or S recomputes the colour; A changes only alpha. H is a
    ''' fraction of a turn, 0..1, not degrees.
    ''' </summary>
    Public Class HLS

        Private _H As Double
        Private _L As Double
        Private _S As Double
        Private _C As Color

        ''' <summary>
        ''' Starts as black, for which the zero defaults of H, L and S already match.
        ''' </summary>
        Public Sub New()
            _C = Color.Black
        End Sub

        Public Property Color As Color
            Get
                Return _C
            End Get
            Set(value As Color)
                _C = value
                UpdateHLS()
            End Set
        End Property

        Public Property H As Double
            Get
                Return _H
            End Get
            Set(value As Double)
                ' Setting an equal value skips the recompute, so redundant assignments neither
                ' cost work nor re-round the colour.
                If value <> _H Then
                    _H = value
                    UpdateColor()
                End If
            End Set
        End Property

        Public Property L As Double
            Get
                Return _L
            End Get
            Set(value As Double)
                If value <> _L Then
                    _L = value
                    UpdateColor()
                End If
            End Set
        End Property

        Public Property S As Double
            Get
                Return _S
            End Get
            Set(value As Double)
                If value <> _S Then
                    _S = value
                    UpdateColor()
                End If
            End Set
        End Property

        Public Property R As Byte
            Get
                Return _C.R
            End Get
            Set(value As Byte)
                If value >= 0 AndAlso value <= 255 AndAlso value <> _C.R Then
                    _C = Color.FromArgb(_C.A, value, _C.G, _C.B)
                    UpdateHLS()
                End If
            End Set
        End Property

        Public Property G As Byte
            Get
                Return _C.G
            End Get
            Set(value As Byte)
                If value >= 0 AndAlso value <= 255 AndAlso value <> _C.G Then
                    _C = Color.FromArgb(_C.A, _C.R, value, _C.B)
                    UpdateHLS()
                End If
            End Set
        End Property

        Public Property B As Byte
            Get
                Return _C.B
            End Get
            Set(value As Byte)
                If value >= 0 AndAlso value <= 255 AndAlso value <> _C.B Then
                    _C = Color.FromArgb(_C.A, _C.R, _C.G, value)
                    UpdateHLS()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Alpha is independent of H, L and S, so no recompute is needed.
        ''' </summary>
        Public Property A As Byte
            Get
                Return _C.A
            End Get
            Set(value As Byte)
                If value >= 0 AndAlso value <= 255 AndAlso value <> _C.A Then
                    _C = Color.FromArgb(value, _C.R, _C.G, _C.B)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Recomputes H, L and S from the current colour. Example: pure red gives Max 1, Min 0, L
        ''' 0.5, S 1 and H 0; pure green gives 120° before normalising.
        ''' </summary>
        Private Sub UpdateHLS()
            Dim MaxValue, MinValue, Diff, RedDist, GreenDist, BlueDist As Double
            Dim RedValue As Double = _C.R / 255
            Dim GreenValue As Double = _C.G / 255
            Dim BlueValue As Double = _C.B / 255

            MaxValue = RedValue
            If MaxValue < GreenValue Then
                MaxValue = GreenValue
            End If
            If MaxValue < BlueValue Then
                MaxValue = BlueValue
            End If

            MinValue = RedValue
            If MinValue > GreenValue Then
                MinValue = GreenValue
            End If
            If MinValue > BlueValue Then
                MinValue = BlueValue
            End If

            Diff = MaxValue - MinValue
            _L = (MaxValue + MinValue) / 2

            ' Near-equal channels count as grey with hue and saturation 0, which also keeps Diff
            ' out of the divisions below.
            If Math.Abs(Diff) < 0.00001 Then
                _S = 0
                _H = 0
            Else
                If _L <= 0.5 Then
                    _S = Diff / (MaxValue + MinValue)
                Else
                    _S = Diff / (2 - MaxValue - MinValue)
                End If

                ' Each distance says how far a channel is below the maximum, in units of the
                ' chroma; the hue within a sector comes from the difference of the other two
                ' channels' distances.
                RedDist = (MaxValue - RedValue) / Diff
                GreenDist = (MaxValue - GreenValue) / Diff
                BlueDist = (MaxValue - BlueValue) / Diff

                ' The largest channel picks the sector, with offsets of 0, 2 and 4 sixths of a
                ' turn; e.g. (0,255,0) gives 2 + 1 − 1 = 2, which is 120° after scaling by 60.
                If RedValue = MaxValue Then
                    _H = BlueDist - GreenDist
                ElseIf GreenValue = MaxValue Then
                    _H = 2 + RedDist - BlueDist
                Else
                    _H = 4 + GreenDist - RedDist
                End If

                _H *= 60
                If _H < 0 Then
                    _H += 360
                End If
            End If

            ' Normalises hue to a fraction of a turn; UpdateColor multiplies it back by 360.
            _H /= 360
        End Sub

        ''' <summary>
        ''' Rebuilds the colour from H, L and S, keeping the current alpha. For H 0, S 1, L 0.5: q =
        ''' 1 and p = 0, red at 120° gives q, green at 0° gives p, and blue at −120° wraps to 240°
        ''' and gives p, so the colour is (255,0,0).
        ''' </summary>
        Private Sub UpdateColor()
            Dim p, q As Double
            If _L <= 0.5 Then
                q = _L * (1 + _S)
            Else
                q = _L + _S - _L * _S
            End If
            p = 2 * _L - q

            Dim RedValue, GreenValue, BlueValue As Double
            If _S = 0 Then
                ' Int truncates rather than rounds: L 0.5 gives 127, not 128.
                RedValue = Int(_L * 255)
                GreenValue = Int(_L * 255)
                BlueValue = Int(_L * 255)
            Else
                ' The clamp keeps a level outside 0..1, from round-off or from S or L set outside
                ' 0..1, from reaching Color.FromArgb, which would throw.
                RedValue = Math.Max(0, Math.Min(Int(QqhToRgb(p, q, _H * 360 + 120) * 255), 255))
                GreenValue = Math.Max(0, Math.Min(Int(QqhToRgb(p, q, _H * 360) * 255), 255))
                BlueValue = Math.Max(0, Math.Min(Int(QqhToRgb(p, q, _H * 360 - 120) * 255), 255))
            End If

            _C = Color.FromArgb(_C.A, CInt(RedValue), CInt(GreenValue), CInt(BlueValue))
        End Sub

        ''' <summary>
        ''' Piecewise channel level for a hue in degrees: a rising ramp from q1 to q2 below 60°, q2
        ''' up to 180°, a falling ramp to 240°, then q1. Hue is wrapped by one turn only, enough for
        ''' the −120..480 range UpdateColor passes when H is in 0..1.
        ''' </summary>
        Private Function QqhToRgb(q1 As Double, q2 As Double, hue As Double) As Double
            If hue > 360 Then
                hue -= 360
            ElseIf hue < 0 Then
                hue += 360
            End If

            If hue < 60 Then
                Return q1 + (q2 - q1) * hue / 60
            ElseIf hue < 180 Then
                Return q2
            ElseIf hue < 240 Then
                Return q1 + (q2 - q1) * (240 - hue) / 60
            Else
                Return q1
            End If
        End Function

    End Class

    ''' <summary>
    ''' Raster-operation codes for the dwRop argument of BitBlt. The enum is private, and only
    ''' SourceCopy is used, by Graphics_BitBlt.
    ''' </summary>
    Private Enum BitBltFlags As Integer
        SourceCopy = 13369376
        SourcePaint = 15597702
        SourceAnd = 8913094
        SourceInvert = 6684742
        SourceErase = 4457254
        NotSourceCopy = 3342344
        NotSourceErase = 1114278
        MergeCopy = 12583114
        MergePaint = 12255782
        PatternCopy = 15728673
        PatternPaint = 16452105
        PatternInvert = 5898313
        DestinationInvert = 5570569
        Blackness = 66
        Whiteness = 16711778
        NoMirrorBitmap = &H80000000
        CaptureBLT = 1087111200
    End Enum

    ''' <summary>
    ''' Tone slots requested from GetButtonColor by DrawPlastic, ordered from the top border through
    ''' the fill bands to the bottom border.
    ''' </summary>
    Private Enum ButtonColorTypeEnum As Long
        BorderHigh = 0
        HighHigh = 1
        High = 2
        Mid = 3
        Low = 4
        BorderLow = 5
    End Enum

    ''' <summary>
    ''' Each family offers Out (fast start, slow end), In (slow start, fast end), InOut (In then
    ''' Out) and OutIn (Out then In); Scalar_Ease_Internal builds the two combined forms from the
    ''' first two by splitting time at the midpoint.
    ''' </summary>
    Public Enum EasingFunction As Integer
        Linear = 0
        QuadEaseOut = 1
        QuadEaseIn = 2
        QuadEaseInOut = 3
        QuadEaseOutIn = 4
        ExpoEaseOut = 5
        ExpoEaseIn = 6
        ExpoEaseInOut = 7
        ExpoEaseOutIn = 8
        CubicEaseOut = 9
        CubicEaseIn = 10
        CubicEaseInOut = 11
        CubicEaseOutIn = 12
        QuartEaseOut = 13
        QuartEaseIn = 14
        QuartEaseInOut = 15
        QuartEaseOutIn = 16
        QuintEaseOut = 17
        QuintEaseIn = 18
        QuintEaseInOut = 19
        QuintEaseOutIn = 20
        CircEaseOut = 21
        CircEaseIn = 22
        CircEaseInOut = 23
        CircEaseOutIn = 24
        SineEaseOut = 25
        SineEaseIn = 26
        SineEaseInOut = 27
        SineEaseOutIn = 28
        ElasticEaseOut = 29
        ElasticEaseIn = 30
        ElasticEaseInOut = 31
        ElasticEaseOutIn = 32
        BounceEaseOut = 33
        BounceEaseIn = 34
        BounceEaseInOut = 35
        BounceEaseOutIn = 36
        BackEaseOut = 37
        BackEaseIn = 38
        BackEaseInOut = 39
        BackEaseOutIn = 40
    End Enum

    ''' <summary>
    ''' Outline choices for GetPath and GetPath_Inner; Rectangle has no case of its own there and
    ''' takes the default branch.
    ''' </summary>
    Public Enum GlassShape As Integer
        Rectangle = 0
        RectangleRounded = 1
        RectangleSoft = 2
        RectangleRoundedArrowLeft = 3
        RectangleRoundedArrowRight = 4
    End Enum

    ''' <summary>
    ''' Result of RGBtoHSL and input of HSLtoRGB: H in degrees, S and L in 0..1, unlike the HLS
    ''' class.
    ''' </summary>
    Friend Structure Internal_HLS
        Public H As Double
        Public S As Double
        Public L As Double
    End Structure

    ''' <summary>
    ''' Character range for EM_FORMATRANGE; Control_DrawToBitmap sets it to the whole text.
    ''' </summary>
    Private Structure STRUCT_CHARRANGE
        Public cpMin As Integer
        Public cpMax As Integer
    End Structure

    ''' <summary>
    ''' Managed copy of the native FORMATRANGE block sent with EM_FORMATRANGE. A VB Structure is
    ''' laid out sequentially, so the field order here is the order Marshal.StructureToPtr writes
    ''' and must stay as declared.
    ''' </summary>
    Private Structure STRUCT_FORMATRANGE
        Public hdc As IntPtr
        Public hdcTarget As IntPtr
        Public rc As STRUCT_RECT
        Public rcPage As STRUCT_RECT
        Public chrg As STRUCT_CHARRANGE
    End Structure

    ''' <summary>
    ''' Native RECT layout of left, top, right, bottom; in this module its values are twips.
    ''' </summary>
    Private Structure STRUCT_RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

#End Region

End Module
