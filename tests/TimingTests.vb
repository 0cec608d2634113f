''' <summary>
''' Checks the timing and scalar helpers: the millisecond tick counter, progress through a timed
''' span, periodic waves, sine mapping, interpolation, clamping and every easing curve. Worked
''' inputs with hand-computed outputs pin down the shape of each curve, not just its ends.
''' </summary>
Public Class TimingTests

    <Fact>
    Public Sub TimePositionRunsFromZeroToOne()
        Dim Start As Long = TickCount()
        Threading.Thread.Sleep(50)
        ' TickCount is expected to advance in milliseconds, so a 50 ms sleep gives 45 to 500.
        Assert.InRange(TickCount() - Start, 45, 500)
        Assert.Equal(1.0!, Scalar_GetTimePosition(TickCount(), 0))
        Assert.Equal(0.0!, Scalar_GetTimePosition(TickCount() + 10000, 1))
        Assert.Equal(1.0!, Scalar_GetTimePosition(TickCount() - 5000, 2))
        ' The duration is in seconds: 1000 ms elapsed out of 4 s gives 0.25. A zero duration gives
        ' 1, a future start gives 0, and overrun is capped at 1.
        Assert.InRange(Scalar_GetTimePosition(TickCount() - 1000, 4), 0.249!, 0.27!)
    End Sub

    <Fact>
    Public Sub TimeWavesFollowTheirPhase()
        ' A period of a million seconds leaves the phase at the offset.
        Const Long_Period As Single = 1000000
        Assert.InRange(Scalar_GetTimeInc(Long_Period, 0.25!), 0.25!, 0.251!)
        Assert.InRange(Scalar_GetTimeSaw(Long_Period, 0.25!), 0.498!, 0.5!)
        Assert.InRange(Scalar_GetTimeSaw(Long_Period), 0.998!, 1.0!)
        Assert.InRange(Scalar_GetTimeSin(Long_Period, 0.25!), 0.999!, 1.0!)
        Assert.InRange(Scalar_GetTimeSin(Long_Period, 0.75!), 0.0!, 0.001!)
        Assert.Throws(Of DivideByZeroException)(Function() Scalar_GetTimeSin(0))
    End Sub

    <Fact>
    Public Sub ScalarHelpers()
        ' Scalar_GetSin maps one cycle over 0 to 1 into the range 0 to 1, wraps, so 1.25 acts like
        ' 0.25, and adds its second argument as an offset: 0.1+0.4=0.5 gives 1. Rounding to five
        ' places absorbs float error.
        Assert.Equal({0.0!, 0.5!, 1.0!, 0.5!, 0.5!, 1.0!, 1.0!}, {Scalar_GetSin(0), Scalar_GetSin(0.25!), Scalar_GetSin(0.5!), Scalar_GetSin(0.75!), Scalar_GetSin(1.25!), Scalar_GetSin(0.1!, 0.4!), Scalar_GetSin(-0.5!)}.Select(Function(v) CSng(Math.Round(v, 5))))
        Assert.Equal(0.7!, Scalar_Invert(0.3!), 5)
        ' Lerp extrapolates past 1: 10+(20-10)*1.5=25.
        Assert.Equal(25.0!, Scalar_Lerp(10, 20, 1.5!))
        Assert.Equal({0.0!, 10.0!, 0.0!, 4.0!}, {Scalar_Constrain(5, 10, 0), Scalar_Constrain(15, 0, 10), Scalar_Constrain(-1, 0, 10), Scalar_Constrain(4, 0, 10)})
        ' Halfway between the two rectangles, (10+0)/2 gives x and y 5, and (0+20)/2 gives width
        ' and height 10.
        Assert.Equal(New RectangleF(5, 5, 10, 10), Rectangle_Lerp(New RectangleF(10, 10, 0, 0), New RectangleF(0, 0, 20, 20), 0.5!))
    End Sub

    <Fact>
    Public Sub EveryEasingRunsFromZeroToOne()
        ' Every member of EasingFunction must start within 0.002 of 0 and end within 0.002 of 1.
        For Each Easing As EasingFunction In [Enum].GetValues(GetType(EasingFunction))
            Assert.True(Math.Abs(Scalar_Ease(Easing, 0)) < 0.002, Easing.ToString & " starts at 0")
            Assert.True(Math.Abs(Scalar_Ease(Easing, 1) - 1) < 0.002, Easing.ToString & " ends at 1")
        Next
        ' Each entry pairs an input with its expected output; for example, QuadEaseOut at 0.5
        ' gives 1-(1-0.5)^2=0.75. The Back curves are expected to overshoot above 1 or dip below
        ' 0.
        Dim Worked As New Dictionary(Of EasingFunction, Single()) From {
            {EasingFunction.Linear, {0.3!, 0.3!}}, {EasingFunction.QuadEaseOut, {0.5!, 0.75!}}, {EasingFunction.QuadEaseIn, {0.5!, 0.25!}},
            {EasingFunction.QuadEaseInOut, {0.75!, 0.875!}}, {EasingFunction.QuadEaseOutIn, {0.25!, 0.375!}}, {EasingFunction.CubicEaseOut, {0.5!, 0.875!}},
            {EasingFunction.QuartEaseOut, {0.5!, 0.9375!}}, {EasingFunction.QuintEaseIn, {0.5!, 0.03125!}}, {EasingFunction.ExpoEaseOut, {0.5!, 0.96875!}},
            {EasingFunction.CircEaseOut, {0.5!, 0.86603!}}, {EasingFunction.SineEaseOut, {0.5!, 0.70711!}}, {EasingFunction.SineEaseIn, {0.5!, 0.29289!}},
            {EasingFunction.BounceEaseOut, {0.5!, 0.76563!}}, {EasingFunction.BounceEaseIn, {0.5!, 0.23438!}}, {EasingFunction.BackEaseOut, {0.5!, 1.0877!}},
            {EasingFunction.BackEaseIn, {0.5!, -0.0877!}}, {EasingFunction.ElasticEaseOut, {0.5!, 1.01563!}}}
        For Each Item In Worked
            Assert.True(Math.Abs(Scalar_Ease(Item.Key, Item.Value(0)) - Item.Value(1)) < 0.0002, Item.Key.ToString & " gives " & Scalar_Ease(Item.Key, Item.Value(0)))
        Next
    End Sub

End Class
