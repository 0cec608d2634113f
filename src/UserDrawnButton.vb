''' <summary>
''' A user drawn button control with drawing effects.
''' </summary>
<System.ComponentModel.DefaultEvent("Click")> _
Public Class UserDrawnButton
    Inherits UserDrawnSurface
    Implements IButtonControl

    'Render event, raised after the button is drawn
    Public Shadows Event Render(ByVal Sender As Object, _
                        ByVal Graphics As System.Drawing.Graphics, _
                        ByVal ButtonState As System.Windows.Forms.VisualStyles.PushButtonState, _
                        ByVal Focused As Boolean, _
                        ByVal ClipBounds As System.Drawing.RectangleF, _
                        ByRef RenderAgain As Boolean)

    'Special events for rendering each button state
    Public Event RenderButtonState(ByVal Sender As Object, _
                                   ByVal Graphics As System.Drawing.Graphics, _
                                   ByVal ButtonState As System.Windows.Forms.VisualStyles.PushButtonState, _
                                   ByVal Focused As Boolean)

    'Click events
    Public Shadows Event Click(ByVal Sender As Object)
    ''' <summary>
    ''' RightClick fires only when a right press and its release both happen over the enabled button
    ''' while Space is not held. ButtonDown and ButtonUp bracket every mouse and Space press, and
    ''' they also fire when a held mouse button drags the pointer back onto or off the button.
    ''' </summary>
    Public Event RightClick(ByVal Sender As Object)
    Public Event ButtonDown(ByVal Sender As Object)
    Public Event ButtonUp(ByVal Sender As Object)

    'Button style
    Enum Style
        ''' <summary>
        ''' System is the zero member, so a new button starts in this style, since udtStyle is never
        ''' assigned in the constructor.
        ''' </summary>
        System = 0
        FlatTool
        Flat
        ToolButton
        Glass
        Plastic
        None
    End Enum

    'Local variables
    Private boolKeyDown As Boolean
    ''' <summary>
    ''' Left and right presses are tracked separately, so releasing one button ends only its own
    ''' press. Each flag stays True until its matching MouseUp or the reset in the EnabledChanged
    ''' handler.
    ''' </summary>
    Private boolLeftMouseDown As Boolean
    Private boolRightMouseDown As Boolean
    ''' <summary>
    ''' When True, Normal and Disabled faces show the parent background instead of a drawn face. In
    ''' the glass styles a focused button with DrawFocus on is still drawn. Hot and Pressed faces
    ''' are always drawn.
    ''' </summary>
    Private boolHideNormal As Boolean
    Private udtStyle As Style
    Private udtGlassShape As GlassShape = GlassShape.RectangleRounded
    ''' <summary>
    ''' True while the pointer is inside the bounds; during a held press MouseMove recomputes it by
    ''' hit testing.
    ''' </summary>
    Private boolMouseOver As Boolean
    ''' <summary>
    ''' The state whose cached image is painted; only SetButtonState changes it, and that call also
    ''' starts the fade from the previous look.
    ''' </summary>
    Private udtCurrentState As VisualStyles.PushButtonState = VisualStyles.PushButtonState.Normal
    Private boolDrawFocus As Boolean = True
    Private boolIsDefaultButton As Boolean
    ''' <summary>
    ''' The TickCount() value at the start of the current fade; Render passes it with
    ''' sglStateChangeDuration to Scalar_GetTimePosition to get the fade progress.
    ''' </summary>
    Private lngStateChanged As Long
    ''' <summary>
    ''' Length of the running fade in seconds; Render sets it to 0 once progress reaches 1, and 0
    ''' means no fade is running.
    ''' </summary>
    Private sglStateChangeDuration As Single
    ''' <summary>
    ''' The last focus value that started a focus fade, so repeated GotFocus or LostFocus calls
    ''' start only one fade.
    ''' </summary>
    Private boolGotFocus As Boolean
    ''' <summary>
    ''' A picture of the control's look taken just before a state, focus or appearance change;
    ''' Render draws it under the new image while the fade runs. It matches the control size and is
    ''' dropped on resize.
    ''' </summary>
    Private imgBack As Bitmap
    ''' <summary>
    ''' None by default, so a click leaves the parent form's DialogResult untouched unless a value
    ''' is assigned.
    ''' </summary>
    Private udtDialogResult As DialogResult = DialogResult.None
    ''' <summary>
    ''' Gates every fade: when False, Render always paints the final image and ClearCachedRenders
    ''' takes no snapshot.
    ''' </summary>
    Private boolAnimatedButton As Boolean = True

    'Tool consts
    Const TOOL_NORMAL As Single = 0.25!
    ''' <summary>
    ''' Per-state values passed as the last argument to DrawGlassIcon_Back and DrawGlassIcon_Fore in
    ''' the ToolButton style, rising from Disabled through Normal and Hot to Pressed.
    ''' </summary>
    Const TOOL_HOT As Single = 0.4!
    Const TOOL_DOWN As Single = 0.5!
    Const TOOL_DISABLED As Single = 0.15!

    'Glass consts
    Const GLASS_NORMAL As Single = 0.25!
    ''' <summary>
    ''' The same per-state values for the Glass style, passed to DrawGlass_Back, DrawGlass_Fore and
    ''' DrawGlass_Frame.
    ''' </summary>
    Const GLASS_HOT As Single = 0.4!
    Const GLASS_DOWN As Single = 0.5!
    Const GLASS_DISABLED As Single = 0.15!
    ''' <summary>
    ''' Used both as the amount passed to Color_Fade for the ActiveCaption focus tint and as the
    ''' Color_Lerp weight that blends BackColor toward ActiveCaption in the ToolButton foreground.
    ''' </summary>
    Const FOCUS_WEIGHT As Single = 0.5!

    ''' <summary>
    ''' Create a new instance of the UserDrawnButton control..
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        'User drawn controls flags
        ResizeRedraw = True
        ' Standard click handling is off, so the base Click never fires on its own. This control
        ' raises its shadowed Click from its own mouse and key logic, which also checks that the
        ' release happens over the button.
        SetStyle(ControlStyles.StandardClick, False)
        SetStyle(ControlStyles.StandardDoubleClick, False)
        ' Selectable plus TabStop let the button take keyboard focus, which the Space and Enter
        ' handling and the focus drawing rely on.
        SetStyle(ControlStyles.Selectable, True)
        TabStop = True

        'Init cache
        objCache = New ObjectCache(False, True)

        'Disable animation by default
        Animated = False
    End Sub

    'The local image cache
    Private WithEvents objCache As ObjectCache
    ''' <summary>
    ''' True once the cache has drawn at least one image since the last clear; SaveSnapShot uses it
    ''' to skip snapshots when there is no drawn look to fade from.
    ''' </summary>
    Private boolCachedImage As Boolean

    ''' <summary>
    ''' The key joins the numeric state and the focus flag, so each state and focus pair gets its
    ''' own bitmap. For example, Hot while focused gives "2,True", which the creation handler splits
    ''' back into its two parts.
    ''' </summary>
    Private Function GetButtonImage(ByVal State As VisualStyles.PushButtonState, ByVal Focused As Boolean) As Image
        Return objCache.GetObject(CInt(State).ToString & "," & Focused.ToString)
    End Function

    ''' <summary>
    ''' Function used to populate images cache.
    ''' </summary>
    Private Sub objCache_RequestObjectCreation(ByVal KeyName As String, ByRef Obj As Object) Handles objCache.RequestObjectCreation
        ' Builds the image for one key: a transparent bitmap the size of the control, drawn by
        ' DrawButtonState with the state and focus parsed from the key. Because the bitmap takes
        ' the current Width and Height, the cache must be cleared whenever the size changes.
        Dim Content() As String
        Dim Bmp As Bitmap
        Dim Graphics As Graphics

        'Create bitmap and graphics
        Bmp = New Bitmap(Width, Height, Imaging.PixelFormat.Format32bppArgb)
        Bmp.MakeTransparent()
        Graphics = System.Drawing.Graphics.FromImage(Bmp)

        'Split extra
        Content = KeyName.Split(","c)

        'Draw control surface based on state
        DrawButtonState(Graphics, CInt(Content(0)), CBool(Content(1)))
        Graphics.Dispose()

        'Return output
        Obj = Bmp
        ' Marks that a real image now exists, which lets the next state change take a snapshot and
        ' fade.
        boolCachedImage = True
    End Sub

    ''' <summary>
    ''' Draws one complete button face for a state and focus flag. The glass styles layer the
    ''' background, the text, the RenderButtonState handlers and then a foreground overlay, so
    ''' handlers draw between the face and its highlight. The transform is reset after the event so
    ''' a handler's transform cannot shift what follows.
    ''' </summary>
    Private Sub DrawButtonState(ByVal Graphics As Graphics, ByVal ButtonState As VisualStyles.PushButtonState, ByVal Focused As Boolean)

        'Render based on style
        Select Case udtStyle

            ' With no built-in style, the RenderButtonState handlers alone draw the face;
            ' resetting before and after gives them an identity transform and removes any
            ' transform they set.
            Case Style.None

                'Default mode, let each state and user handle all the drawing
                Graphics.ResetTransform()
                RaiseEvent RenderButtonState(Me, Graphics, ButtonState, Focused)
                Graphics.ResetTransform()

            ' In System style, HideNormal hides only Normal and Disabled, and focus does not bring
            ' the face back. The themed button is drawn with empty text so that DrawButtonText can
            ' draw the text inset by 2 pixels on each side; a 72 by 24 button gets a 68 by 20 text
            ' area.
            Case Style.System

                'Default mode, let each state and user handle all the drawing
                If boolHideNormal = False OrElse ButtonState = System.Windows.Forms.VisualStyles.PushButtonState.Hot OrElse ButtonState = System.Windows.Forms.VisualStyles.PushButtonState.Pressed Then
                    Graphics.Clear(BackColor)
                    ' The themed focus cue appears only in the focused image and only when
                    ' DrawFocus is on.
                    System.Windows.Forms.ButtonRenderer.DrawButton(Graphics, New Rectangle(0, 0, Width, Height), "", Font, Focused AndAlso boolDrawFocus, ButtonState)
                Else
                    ' A hidden face leaves only the parent background, and the text is still drawn
                    ' over it.
                    DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)
                End If
                DrawButtonText(Graphics, New Rectangle(2, 2, Width - 4, Height - 4), ForeColor, Me.Font, Me.Text, ButtonState, ShowKeyboardCues, False, BackgroundImage)
                RaiseEvent RenderButtonState(Me, Graphics, ButtonState, Focused)
                Graphics.ResetTransform()

            ' ToolButton draws a glass icon back for each state, then the text, the handlers and a
            ' glass foreground. The back's focus tint is ActiveCaption faded by FOCUS_WEIGHT when
            ' focused with DrawFocus on, and transparent otherwise.
            Case Style.ToolButton

                Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                'Draw background glass
                Select Case ButtonState

                    Case VisualStyles.PushButtonState.Normal
                        ' With HideNormal on, a Normal face is still drawn when it carries the
                        ' focus tint, so a focused button stays visible.
                        If boolHideNormal = False OrElse (boolDrawFocus AndAlso Focused) Then
                            DrawGlassIcon_Back(Graphics, New Rectangle(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), TOOL_NORMAL)
                        Else
                            DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)
                        End If

                    Case VisualStyles.PushButtonState.Hot
                        ' Hot ignores HideNormal, so hovering always brings the face back.
                        DrawGlassIcon_Back(Graphics, New Rectangle(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), TOOL_HOT)

                    Case VisualStyles.PushButtonState.Pressed
                        ' Pressed darkens the back by passing BackColor mixed with black at 0.2
                        ' through Color_Lerp.
                        DrawGlassIcon_Back(Graphics, New Rectangle(0, 0, Width, Height), udtGlassShape, Color_Lerp(BackColor, Color.Black, 0.2!, True), CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), TOOL_DOWN)

                    Case VisualStyles.PushButtonState.Disabled
                        If boolHideNormal = False OrElse (boolDrawFocus AndAlso Focused) Then
                            DrawGlassIcon_Back(Graphics, New Rectangle(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), TOOL_DISABLED)
                        Else
                            DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)
                        End If
                End Select

                'Draw text
                DrawButtonText(Graphics, New Rectangle(2, 2, Width - 4, Height - 4), ForeColor, Me.Font, Me.Text, ButtonState, ShowKeyboardCues, True, BackgroundImage)

                'Render border
                RaiseEvent RenderButtonState(Me, Graphics, ButtonState, Focused)
                Graphics.ResetTransform()

                'Draw foreground glass
                Select Case ButtonState

                    Case VisualStyles.PushButtonState.Normal
                        If boolHideNormal = False OrElse (boolDrawFocus AndAlso Focused) Then
                            ' The foreground color is BackColor blended toward ActiveCaption at
                            ' FOCUS_WEIGHT whatever the focus, so the overlay hue is the same in
                            ' focused and unfocused images.
                            DrawGlassIcon_Fore(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, Color_Lerp(BackColor, SystemColors.ActiveCaption, FOCUS_WEIGHT, True), Color.Transparent, TOOL_NORMAL)
                        End If

                    Case VisualStyles.PushButtonState.Hot
                        DrawGlassIcon_Fore(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, Color_Lerp(BackColor, SystemColors.ActiveCaption, FOCUS_WEIGHT, True), Color.Transparent, TOOL_HOT)

                    Case VisualStyles.PushButtonState.Pressed
                        ' Pressed applies the same 0.2 darkening on top of that blend, so the back
                        ' and the overlay darken together.
                        DrawGlassIcon_Fore(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, Color_Lerp(Color_Lerp(BackColor, SystemColors.ActiveCaption, FOCUS_WEIGHT, True), Color.Black, 0.2!, True), Color.Transparent, TOOL_DOWN)

                    Case VisualStyles.PushButtonState.Disabled
                        If boolHideNormal = False OrElse (boolDrawFocus AndAlso Focused) Then
                            DrawGlassIcon_Fore(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, Color_Lerp(BackColor, SystemColors.ActiveCaption, FOCUS_WEIGHT, True), Color.Transparent, TOOL_DISABLED)
                        End If

                End Select

            ' In Glass style the back is drawn one pixel smaller than the control, while the
            ' foreground, frame and focus ring use the full size.
            Case Style.Glass

                Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                'Draw background glass
                Select Case ButtonState

                    Case VisualStyles.PushButtonState.Normal
                        If boolHideNormal = False OrElse (boolDrawFocus AndAlso Focused) Then
                            DrawGlass_Back(Graphics, New RectangleF(0, 0, Width - 1, Height - 1), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_NORMAL)
                        Else
                            DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)
                        End If

                    Case VisualStyles.PushButtonState.Hot
                        DrawGlass_Back(Graphics, New RectangleF(0, 0, Width - 1, Height - 1), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_HOT)

                    Case VisualStyles.PushButtonState.Pressed
                        ' Pressed darkens with 0.15 here, against 0.2 in ToolButton, and the same
                        ' darker color is reused for the foreground and frame.
                        DrawGlass_Back(Graphics, New RectangleF(0, 0, Width - 1, Height - 1), udtGlassShape, Color_Lerp(BackColor, Color.Black, 0.15!, True), CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_DOWN)

                    Case VisualStyles.PushButtonState.Disabled
                        If boolHideNormal = False OrElse (boolDrawFocus AndAlso Focused) Then
                            DrawGlass_Back(Graphics, New RectangleF(0, 0, Width - 1, Height - 1), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_DISABLED)
                        Else
                            DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)
                        End If

                End Select

                'Draw text
                DrawButtonText(Graphics, New Rectangle(2, 2, Width - 4, Height - 4), ForeColor, Me.Font, Me.Text, ButtonState, ShowKeyboardCues, True, BackgroundImage)

                'Render border
                RaiseEvent RenderButtonState(Me, Graphics, ButtonState, Focused)
                Graphics.ResetTransform()

                'Draw foreground glass
                Select Case ButtonState

                    Case VisualStyles.PushButtonState.Normal
                        If boolHideNormal = False OrElse (boolDrawFocus AndAlso Focused) Then
                            ' Each state paints the glass foreground and then its frame, both with
                            ' the same colors and per-state value; hidden Normal and Disabled
                            ' faces skip both.
                            DrawGlass_Fore(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_NORMAL)
                            DrawGlass_Frame(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_NORMAL)
                        End If

                    Case VisualStyles.PushButtonState.Hot
                        DrawGlass_Fore(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_HOT)
                        DrawGlass_Frame(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_HOT)

                    Case VisualStyles.PushButtonState.Pressed
                        DrawGlass_Fore(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, Color_Lerp(BackColor, Color.Black, 0.15!, True), CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_DOWN)
                        DrawGlass_Frame(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, Color_Lerp(BackColor, Color.Black, 0.15!, True), CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_DOWN)

                    Case VisualStyles.PushButtonState.Disabled
                        If boolHideNormal = False OrElse (boolDrawFocus AndAlso Focused) Then
                            DrawGlass_Fore(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_DISABLED)
                            DrawGlass_Frame(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, BackColor, CType(IIf(boolDrawFocus AndAlso Focused, Color_Fade(SystemColors.ActiveCaption, FOCUS_WEIGHT), Color.Transparent), Color), GLASS_DISABLED)
                        End If

                End Select

                'Draw focus style
                If boolDrawFocus AndAlso Focused Then
                    ' The focus ring is drawn last so no other layer covers it.
                    DrawGlass_Focus(Graphics, New RectangleF(0, 0, Width, Height), udtGlassShape, SystemColors.ActiveCaption)
                End If

            ' Flat fills the face with BackColor, lighter when Hot and darker when Pressed, inside a
            ' one-pixel border darker than BackColor, and follows the System rules for HideNormal.
            ' FlatTool always hides its Normal and Disabled faces unless focused with DrawFocus on,
            ' as ToolButton keeps a focused Normal face.
            Case Style.Flat, Style.FlatTool

                Dim HideFace As Boolean = boolHideNormal
                If udtStyle = Style.FlatTool Then HideFace = Not (boolDrawFocus AndAlso Focused)
                If HideFace AndAlso (ButtonState = VisualStyles.PushButtonState.Normal OrElse ButtonState = VisualStyles.PushButtonState.Disabled) Then
                    DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)
                Else
                    Select Case ButtonState
                        Case VisualStyles.PushButtonState.Hot
                            Graphics.Clear(Color_Lerp(BackColor, Color.White, 0.2!, True))
                        Case VisualStyles.PushButtonState.Pressed
                            Graphics.Clear(Color_Lerp(BackColor, Color.Black, 0.2!, True))
                        Case Else
                            Graphics.Clear(BackColor)
                    End Select
                    Graphics.DrawRectangle(New Pen(Color_Lerp(BackColor, Color.Black, 0.3!, True)), 0, 0, Width - 1, Height - 1)
                End If
                DrawButtonText(Graphics, New Rectangle(2, 2, Width - 4, Height - 4), ForeColor, Me.Font, Me.Text, ButtonState, ShowKeyboardCues, False, BackgroundImage)
                RaiseEvent RenderButtonState(Me, Graphics, ButtonState, Focused)
                Graphics.ResetTransform()
                If boolDrawFocus AndAlso Focused Then
                    DrawButtonFocus(Graphics, New Rectangle(0, 0, Width, Height), BackColor)
                End If

            ' Plastic follows the System rules for HideNormal, draws the face with DrawPlastic,
            ' then the text and handlers, and puts the focus cue on top. UpdateRegion clips the
            ' control's corner pixels for this style.
            Case Style.Plastic

                'Default mode, let each state and user handle all the drawing
                If boolHideNormal = False OrElse ButtonState = System.Windows.Forms.VisualStyles.PushButtonState.Hot OrElse ButtonState = System.Windows.Forms.VisualStyles.PushButtonState.Pressed Then
                    ' A disabled plastic face is drawn over the parent background instead of
                    ' directly onto the transparent bitmap.
                    If ButtonState = System.Windows.Forms.VisualStyles.PushButtonState.Disabled Then
                        DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)
                    End If
                    DrawPlastic(Graphics, New Rectangle(0, 0, Width, Height), BackColor, ButtonState)
                Else
                    DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)
                End If
                DrawButtonText(Graphics, New Rectangle(2, 2, Width - 4, Height - 4), ForeColor, Me.Font, Me.Text, ButtonState, ShowKeyboardCues, False, BackgroundImage)
                RaiseEvent RenderButtonState(Me, Graphics, ButtonState, Focused)
                Graphics.ResetTransform()
                If boolDrawFocus AndAlso Focused Then
                    ' The focus cue is drawn after the handlers so it sits above whatever they
                    ' drew.
                    DrawButtonFocus(Graphics, New Rectangle(0, 0, Width, Height), BackColor)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Use the animated button draw effect.
    ''' </summary>
    <System.ComponentModel.DefaultValue(True)> _
    Public Property AnimateTransitions As Boolean
        Get
            Return boolAnimatedButton
        End Get
        Set(value As Boolean)
            boolAnimatedButton = value
            ' Cached images do not depend on this flag, so the setter only repaints without
            ' clearing the cache; Render and ClearCachedRenders read the flag.
            InvalidateBuffer(False)
        End Set
    End Property

    ''' <summary>
    ''' Let the button draw button focus items when focused.
    ''' </summary>
    <System.ComponentModel.DefaultValue(True)> _
    Public Property DrawFocus As Boolean
        Get
            Return boolDrawFocus
        End Get
        Set(value As Boolean)
            If boolDrawFocus <> value Then
                boolDrawFocus = value
                ' The focused images depend on this flag, so they are discarded and redrawn with a
                ' fade from the current look; assigning the same value does nothing.
                ClearCachedRenders(True, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Prevent the button from drawing it's focus draw effect until mouse over.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)> _
    Public Property HideNormal As Boolean
        Get
            Return boolHideNormal
        End Get
        Set(value As Boolean)
            If boolHideNormal <> value Then
                boolHideNormal = value
                ' Normal and Disabled images depend on this flag, so they are redrawn with a fade.
                ClearCachedRenders(True, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Button style and draw method.
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(Style), "System")> _
    Public Property ButtonStyle As Style
        Get
            Return udtStyle
        End Get
        Set(value As Style)
            If udtStyle <> value Then
                udtStyle = value
                ' Every image depends on the style, and UpdateRegion is needed because only
                ' Plastic clips the corners.
                ClearCachedRenders(True, True)
                UpdateRegion()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Draw button as an authentic Windows Vista/7 glass icon of various shapes.
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(GlassShape), "RectangleRounded")> _
    Public Property GlassShape As GlassShape
        Get
            Return udtGlassShape
        End Get
        Set(value As GlassShape)
            If udtGlassShape <> value Then
                udtGlassShape = value
                ' The glass styles draw their shapes from this value, so their images are redrawn
                ' with a fade.
                ClearCachedRenders(True, True)
            End If
        End Set
    End Property

    Protected Overrides Sub OnGotFocus(e As System.EventArgs)
        ' When DrawFocus is off, a focus change starts no fade. The painted image still follows
        ' Me.Focused through its cache key.
        If boolDrawFocus Then
            SetButtonFocus(True)
        End If
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(e As System.EventArgs)
        If boolDrawFocus Then
            SetButtonFocus(False)
        End If
        MyBase.OnLostFocus(e)
    End Sub

    Private Sub ctlUserDrawnButton_BackColorChanged(sender As Object, e As System.EventArgs) Handles MyBase.BackColorChanged
        ' The faces are drawn in BackColor, so they are redrawn at once without a fade.
        ClearCachedRenders(True)
    End Sub

    Private Sub UserDrawnButton_BackgroundImageChanged(sender As Object, e As EventArgs) Handles MyBase.BackgroundImageChanged
        ' The background image is passed to DrawButtonText, so the cached faces must be redrawn.
        ClearCachedRenders(True)
    End Sub

    Private Sub UserDrawnButton_ParentChanged(sender As Object, e As EventArgs) Handles MyBase.ParentChanged
        ' Faces that show the parent background depend on the parent, so they are redrawn for the
        ' new one.
        ClearCachedRenders(True)
    End Sub

    Private Sub ctlUserDrawnButton_EnabledChanged(sender As Object, e As System.EventArgs) Handles MyBase.EnabledChanged
        'Reset states and state
        boolKeyDown = False
        ' Clearing every press flag and releasing capture keeps a button disabled mid-press from
        ' coming back stuck in Pressed. UpdateButtonState then moves to Disabled, or recomputes
        ' the state from the hover flag when the button is enabled again.
        boolLeftMouseDown = False
        boolRightMouseDown = False
        Me.Capture = False
        UpdateButtonState()
    End Sub

    Private Sub ctlUserDrawnButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Only Space presses the button. boolSpaceDown is set only for the first press, while no
        ' mouse button is held and the control is enabled, so key auto-repeat does not raise
        ' ButtonDown again.
        Dim boolSpaceDown As Boolean
        If e.KeyValue = System.Windows.Forms.Keys.Space Then
            If boolLeftMouseDown = False AndAlso boolRightMouseDown = False AndAlso boolKeyDown = False AndAlso Me.Enabled Then boolSpaceDown = True
            boolKeyDown = True
            UpdateButtonState()
        End If
        If boolSpaceDown Then RaiseEvent ButtonDown(Me)
    End Sub

    Private Sub ctlUserDrawnButton_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' Enter clicks at once on the key press, with no Pressed state and no ButtonDown or
        ' ButtonUp.
        If e.KeyChar = ControlChars.Cr AndAlso Me.Enabled Then FireClickEvent()
    End Sub

    Private Sub ctlUserDrawnButton_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Releasing Space clicks when no mouse button is held and the control is enabled. Here
        ' Click is raised before ButtonUp, the reverse of the mouse path.
        Dim boolKeyUp As Boolean
        If e.KeyValue = System.Windows.Forms.Keys.Space Then
            If boolLeftMouseDown = False AndAlso boolRightMouseDown = False AndAlso Me.Enabled Then boolKeyUp = True
            boolKeyDown = False
            UpdateButtonState()
        End If
        If boolKeyUp Then
            FireClickEvent()
            RaiseEvent ButtonUp(Me)
        End If
    End Sub

    Private Sub ctlUserDrawnButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
        ' Hover switches between Normal and Hot, or between Hot and Pressed while a mouse button
        ' is held.
        boolMouseOver = True
        UpdateButtonState()
    End Sub

    Private Sub ctlUserDrawnButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        boolMouseOver = False
        UpdateButtonState()
    End Sub

    Private Sub ctlUserDrawnButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Either mouse button presses the button visually. ButtonDown is held back while Space
        ' holds the button down, but the press flag is still recorded so the later release is
        ' matched.
        Dim boolMouseDown As Boolean

        'Left mouse
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If boolKeyDown = False AndAlso Me.Enabled Then boolMouseDown = True
            boolLeftMouseDown = True
            UpdateButtonState()
        End If

        'Right mouse
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If boolKeyDown = False AndAlso Me.Enabled Then boolMouseDown = True
            boolRightMouseDown = True
            UpdateButtonState()
        End If

        'State changed
        If boolMouseDown Then RaiseEvent ButtonDown(Me)

    End Sub

    Private Sub ctlUserDrawnButton_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' Moves keep arriving outside the bounds while the mouse is captured during a press, so
        ' hover is recomputed here by hit testing. Crossing the edge with the pressed button held
        ' raises ButtonDown on the way in and ButtonUp on the way out, so the two events stay
        ' paired.
        Dim boolMouseDown As Boolean
        Dim boolMouseUp As Boolean

        'Left mouse
        If e.Button = Windows.Forms.MouseButtons.Left Then

            ' The bounds test is half-open: with Width 72, an X of 71 is on the button and 72 is
            ' off. Because e.Button must equal Left exactly, a move with both buttons held matches
            ' neither branch.
            If e.X >= 0 AndAlso e.Y >= 0 AndAlso e.X < Me.Width AndAlso e.Y < Me.Height Then

                'On button
                If boolMouseOver = False Then
                    boolMouseOver = True
                    If boolLeftMouseDown = True AndAlso boolKeyDown = False AndAlso Me.Enabled Then boolMouseDown = True
                End If

            Else

                'Off button
                If boolMouseOver Then
                    boolMouseOver = False
                    If boolLeftMouseDown = True AndAlso boolKeyDown = False AndAlso Me.Enabled Then boolMouseUp = True
                End If

            End If

            'Update
            UpdateButtonState()

        End If

        'Right mouse
        If e.Button = Windows.Forms.MouseButtons.Right Then

            If e.X >= 0 AndAlso e.Y >= 0 AndAlso e.X < Me.Width AndAlso e.Y < Me.Height Then

                'On button
                If boolMouseOver = False Then
                    boolMouseOver = True
                    If boolRightMouseDown = True AndAlso boolKeyDown = False AndAlso Me.Enabled Then boolMouseDown = True
                End If

            Else

                'Off button
                If boolMouseOver Then
                    boolMouseOver = False
                    If boolRightMouseDown = True AndAlso boolKeyDown = False AndAlso Me.Enabled Then boolMouseUp = True
                End If

            End If

            'Update
            UpdateButtonState()

        End If

        'Fire events
        If boolMouseDown Then RaiseEvent ButtonDown(Me)
        If boolMouseUp Then RaiseEvent ButtonUp(Me)

    End Sub

    Private Sub ctlUserDrawnButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' A click needs the release to happen over the enabled button with no Space press.
        ' Releasing after dragging off gives no Click, and ButtonUp was already raised when the
        ' pointer left.
        Dim boolClick As Boolean
        Dim boolRightClick As Boolean

        'Left mouse
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso boolLeftMouseDown = True Then
            If boolKeyDown = False AndAlso Me.Enabled AndAlso boolMouseOver Then boolClick = True
            boolLeftMouseDown = False
            UpdateButtonState()
        End If

        'Right mouse
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso boolRightMouseDown = True Then
            If boolKeyDown = False AndAlso Me.Enabled AndAlso boolMouseOver Then boolRightClick = True
            boolRightMouseDown = False
            UpdateButtonState()
        End If

        'State changed
        If boolClick Then
            ' ButtonUp comes before Click, and the state has already been updated, so Click
            ' handlers see the button as released.
            RaiseEvent ButtonUp(Me)
            FireClickEvent()
        End If
        If boolRightClick Then
            RaiseEvent ButtonUp(Me)
            RaiseEvent RightClick(Me)
        End If

    End Sub

    Private Sub UpdateButtonState()
        ' Disabled overrides everything. A held Space key always shows Pressed, and a held mouse
        ' button shows Pressed over the button and Hot once dragged off. Otherwise hover gives Hot
        ' and no input gives Normal. For example, left held with the pointer outside gives Hot.
        Dim psTarget As VisualStyles.PushButtonState

        'Get correct button state
        If Enabled Then
            If boolMouseOver OrElse boolKeyDown Then
                If boolLeftMouseDown OrElse boolRightMouseDown OrElse boolKeyDown Then
                    psTarget = VisualStyles.PushButtonState.Pressed
                Else
                    psTarget = VisualStyles.PushButtonState.Hot
                End If
            ElseIf boolLeftMouseDown OrElse boolRightMouseDown Then
                psTarget = VisualStyles.PushButtonState.Hot
            Else
                psTarget = VisualStyles.PushButtonState.Normal
            End If
        Else
            psTarget = VisualStyles.PushButtonState.Disabled
        End If

        'If the state changed fire off a event
        If udtCurrentState <> psTarget Then SetButtonState(psTarget)

    End Sub

    Private Sub SetButtonState(ByVal StateValue As VisualStyles.PushButtonState)
        ' The snapshot is taken before udtCurrentState changes, so it holds the old look for the
        ' fade. The duration depends on the target: a press reacts almost at once, while a return
        ' to Normal fades slowly. A hidden button records no start tick or snapshot.
        If udtCurrentState <> StateValue Then

            'HOTTRACK: 250ms
            'DOWN: 25ms
            'Disabled: 100ms
            'Other: 500ms

            'Turn on fade
            Select Case StateValue
                Case VisualStyles.PushButtonState.Hot
                    sglStateChangeDuration = 0.25
                Case VisualStyles.PushButtonState.Pressed
                    sglStateChangeDuration = 0.025
                Case VisualStyles.PushButtonState.Disabled
                    sglStateChangeDuration = 0.1
                Case Else
                    sglStateChangeDuration = 0.5
            End Select

            'Turn on fade
            If Visible Then
                lngStateChanged = TickCount()
                SaveSnapShot()
            End If

            'If the state changed store and redraw
            udtCurrentState = StateValue
            InvalidateBuffer(False)

        End If
    End Sub

    Private Sub SetButtonFocus(ByVal FocusValue As Boolean)
        ' Focus changes use a fixed 0.125 second fade; SaveSnapShot itself skips hidden or
        ' zero-sized controls.
        If boolGotFocus <> FocusValue Then

            'Turn on fade
            sglStateChangeDuration = 0.125
            lngStateChanged = TickCount()
            SaveSnapShot()

            'Render button focus
            boolGotFocus = FocusValue
            InvalidateBuffer(False)

        End If
    End Sub

    Private Sub SaveSnapShot()

        'Give initial image 1
        If Width = 0 OrElse Height = 0 OrElse Visible = False OrElse boolCachedImage = False Then
            ClearSnapShot()
            Return
        End If

        'If not already initialized do so
        If imgBack Is Nothing Then imgBack = New Bitmap(Width, Height)

        'Render last button state
        DrawToBitmap(imgBack, New Rectangle(0, 0, Width, Height))

    End Sub

    Private Sub ClearSnapShot()
        ' With no snapshot, Render skips the fade branch and paints the final image.
        imgBack = Nothing
    End Sub

    Private Sub DrawError(ByVal Graphics As Graphics, ByVal Message As String)
        Try

            'Clear background
            Graphics.Clear(Color_Lerp(Color.OrangeRed, Color.White, 0.5!, True))
            Graphics.DrawRectangle(Pens.OrangeRed, 0, 0, Width - 1, Height - 1)

            'Set default
            With Message
                If .StartsWith("Missing Key: ") Then Message = .Substring(13)
            End With

            'Draw text top right corner
            Graphics.DrawString(Message, New Font("Microsoft Sans Serif", 6.0!, FontStyle.Regular), Brushes.DarkRed, New RectangleF(0, 0, Width, Height), New StringFormat With {.LineAlignment = StringAlignment.Near, .Alignment = StringAlignment.Far, .Trimming = StringTrimming.EllipsisCharacter})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Set button text.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' Every face carries the text, so a change redraws with a fade; setting the same text
            ' does nothing.
            If MyBase.Text <> value Then
                MyBase.Text = value
                ClearCachedRenders(True, True)
            End If
        End Set
    End Property

    Private Sub UserDrawnButton_FontChanged(sender As Object, e As EventArgs) Handles MyBase.FontChanged
        ' Text is drawn with this font, so the faces are redrawn at once without a fade.
        ClearCachedRenders(True)
    End Sub

    ''' <summary>
    ''' Get the current button state.
    ''' </summary>
    Public ReadOnly Property ButtonState As System.Windows.Forms.VisualStyles.PushButtonState
        Get
            Return udtCurrentState
        End Get
    End Property

    Private Sub UserDrawnButton_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        ' Releasing capture when the button is hidden stops it from receiving the mouse input of a
        ' press that began while it was visible.
        If Visible = False Then Capture = False
    End Sub

    Private Sub UserDrawnButton_ForeColorChanged(sender As Object, e As EventArgs) Handles MyBase.ForeColorChanged
        ClearCachedRenders(True)
    End Sub

    ''' <summary>
    ''' When this is not None, a click copies the value to the parent form.
    ''' </summary>
    Public Property DialogResult As System.Windows.Forms.DialogResult Implements System.Windows.Forms.IButtonControl.DialogResult
        Get
            Return udtDialogResult
        End Get
        Set(ByVal value As System.Windows.Forms.DialogResult)
            udtDialogResult = value
        End Set
    End Property

    Public Overridable Sub NotifyDefault(ByVal value As Boolean) Implements System.Windows.Forms.IButtonControl.NotifyDefault
        ' Windows Forms calls this when the form makes this button its AcceptButton or stops doing
        ' so; the flag is stored and the faces are redrawn with a fade.
        boolIsDefaultButton = value
        ClearCachedRenders(True, True)
    End Sub

    Public Sub PerformClick() Implements System.Windows.Forms.IButtonControl.PerformClick
        ' The form calls this for its AcceptButton and CancelButton keys. It raises Click and
        ' applies the dialog result without any pressed look, ButtonDown or ButtonUp.
        FireClickEvent()
    End Sub

    ''' <summary>
    ''' Click runs before the dialog result is read, so a handler can change DialogResult and have
    ''' the new value applied. A modal form closes when its DialogResult is set to anything other
    ''' than None.
    ''' </summary>
    Private Sub FireClickEvent()

        'Fire click event
        RaiseEvent Click(Me)

        'Pass the dialog result on to the parent form
        If udtDialogResult <> Windows.Forms.DialogResult.None AndAlso ParentForm IsNot Nothing Then ParentForm.DialogResult = udtDialogResult

    End Sub

    ''' <summary>
    ''' Paints each frame: the parent background, then either the final cached image or, during a
    ''' fade, the snapshot with the new image blended over it, then the Render event for extra
    ''' drawing. In the designer fades are skipped, and a None-style button gets a black outline so
    ''' it can be seen.
    ''' </summary>
    Private Sub UserDrawnButton_Render(ByVal Sender As Object, ByVal Graphics As System.Drawing.Graphics, ByVal ClipBounds As System.Drawing.RectangleF, ByRef RenderAgain As Boolean) Handles MyBase.Render

        ' Fade progress from 0, showing only the snapshot, to 1, showing only the new image.
        Dim sglValue As Single

        Try

            'Draw background first
            DrawParentBackground(Graphics, New Rectangle(0, 0, Width, Height), Me)

            'Invisible style to see in the designer
            If DesignMode And udtStyle = Style.None Then
                Graphics.DrawRectangle(Pens.Black, 0, 0, Width - 1, Height - 1)
                Return
            End If

            'Get fade transition
            If DesignMode Then
                sglValue = 1.0!
            ElseIf boolAnimatedButton AndAlso imgBack IsNot Nothing AndAlso sglStateChangeDuration > 0.0! Then
                ' Progress comes from Scalar_GetTimePosition with the start tick and duration.
                ' Once it reaches 1 the duration is zeroed, so later paints take the plain path
                ' even though imgBack remains.
                sglValue = Scalar_GetTimePosition(lngStateChanged, sglStateChangeDuration)
                If sglValue = 1.0! Then sglStateChangeDuration = 0.0!
            Else
                sglValue = 1.0!
            End If

            'Show selected style
            If sglValue = 1.0! Then

                'No fade
                Graphics.DrawImage(GetButtonImage(udtCurrentState, Me.Focused), New Rectangle(0, 0, Width, Height))

            Else

                'Draw old state
                Graphics.DrawImage(imgBack, New Rectangle(0, 0, Width, Height))

                'Draw fade of new state over old state
                If sglValue > 0.0! Then
                    ' The color matrix keeps the color channels and scales alpha by the progress.
                    ' At 0.3, for example, an opaque pixel of the new image is drawn at about 30
                    ' percent opacity over the snapshot.
                    Dim imaAttributes As Imaging.ImageAttributes = New Imaging.ImageAttributes
                    imaAttributes.SetColorMatrix(New Imaging.ColorMatrix(New Single()() {New Single() {1, 0, 0, 0, 0}, _
                                                                                        New Single() {0, 1, 0, 0, 0}, _
                                                                                        New Single() {0, 0, 1, 0, 0}, _
                                                                                        New Single() {0, 0, 0, sglValue, 0}, _
                                                                                        New Single() {0, 0, 0, 0, 1}}))
                    ' The new image is fetched for Me.Focused, the same key the final frame uses,
                    ' so the fade ends on exactly that image.
                    Graphics.DrawImage(GetButtonImage(udtCurrentState, Me.Focused), New Rectangle(0, 0, Width, Height), 0, 0, Width, Height, GraphicsUnit.Pixel, imaAttributes)
                    imaAttributes.Dispose()
                End If

            End If

            'Update graphics
            Graphics.ResetTransform()

            'Render border
            RaiseEvent Render(Me, Graphics, ButtonState, Me.Focused(), New RectangleF(0, 0, Width, Height), RenderAgain)
            ' While progress is below 1, RenderAgain is forced True so another frame is drawn; a
            ' handler's own request for another render is kept.
            Graphics.ResetTransform()

            'If faded animate again
            RenderAgain = RenderAgain OrElse sglValue < 1.0!

        Catch ex As Exception
            If BugStop_ShowError(ex) Then DrawError(Graphics, ex.Message)
        End Try
    End Sub

    Private Sub UserDrawnButton_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Resize fires from the Size assignment in InitializeComponent before the constructor
        ' creates objCache, hence the check. Cached images and the snapshot match the old bounds,
        ' so both are dropped.
        If objCache IsNot Nothing Then
            ClearCachedRenders(True)
            ClearSnapShot()
        End If
        ' UpdateRegion runs on every resize because the clipped corners depend on Width and
        ' Height.
        UpdateRegion()
    End Sub

    Private Sub UpdateRegion()
        ' Plastic removes the four corner pixels from the window region; for a 72 by 24 button the
        ' excluded pixels are (0,0), (0,23), (71,0) and (71,23). Other styles restore the full
        ' rectangle by setting Region to Nothing.
        If udtStyle = Style.Plastic Then
            Dim rgnPlastic As Region
            rgnPlastic = New Region(New Rectangle(0, 0, Width, Height))
            rgnPlastic.Exclude(New Rectangle(0, 0, 1, 1))
            rgnPlastic.Exclude(New Rectangle(0, Height - 1, 1, 1))
            rgnPlastic.Exclude(New Rectangle(Width - 1, 0, 1, 1))
            rgnPlastic.Exclude(New Rectangle(Width - 1, Height - 1, 1, 1))
            Region = rgnPlastic
        Else
            Region = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Clear all cached images and force a redraw. Unless InvalideateImmediatly is True, a redraw will not be initiated until the next PAINT event. This could cause a delay.
    ''' </summary>
    Public Sub ClearCachedRenders(Optional ByVal InvalideateImmediatly As Boolean = False, Optional ByVal Fade As Boolean = False)

        'Turn on a little fade...
        If Fade AndAlso boolAnimatedButton AndAlso ParentForm IsNot Nothing AndAlso Parent IsNot Nothing Then
            ' A fade is set up only when it is requested, animation is on and the button sits on a
            ' form. The snapshot is taken before the cache is cleared, so it still shows the old
            ' look; without a fade the new faces appear at once.
            sglStateChangeDuration = 0.5!
            If Visible Then
                lngStateChanged = TickCount()
                SaveSnapShot()
            End If
        End If

        'Force redraw
        boolCachedImage = False
        ' Clearing boolCachedImage together with the cache means no snapshot can be taken until
        ' the next paint draws a new image.
        objCache.ClearCachedObjects()
        InvalidateBuffer(InvalideateImmediatly)

    End Sub

    Public Sub EndAnimation()
        ' Zeroes the fade's start tick, so the next Render measures progress from tick 0 rather
        ' than from the last change. Refresh then paints at once instead of waiting for the next
        ' paint.
        lngStateChanged = 0
        InvalidateBuffer(False)
        Refresh()
    End Sub

End Class
