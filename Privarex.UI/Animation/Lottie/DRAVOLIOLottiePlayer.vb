' Holds a Skottie animation parsed from an embedded JSON resource and keeps a playback position
' `_t`. Callers move the position with Tick, jump it with SeekNormalized, or reset it with
' Restart. Each path that changes `_t` calls SeekCurrentFrame so the animation's frame follows the
' position, and Render seeks again just before drawing into the destination rectangle. `_playing`
' and `_loop` affect only Tick; Render draws the current position whether or not playback is
' running. A load disposes any previous animation and resets position and flags, so Play has to be
' called again after every load.
Option Strict On
Option Explicit On

Imports System
Imports System.Reflection
Imports System.IO
Imports SkiaSharp.Skottie
Imports SkiaSharp.SceneGraph
Imports System.ComponentModel

Namespace Animation.Lottie
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLottiePlayer
        Implements IDisposable

        ''' <summary>
        ''' Stays Nothing until a load parses successfully. It is owned by this player and disposed
        ''' on reload or Dispose; every member checks it before use.
        ''' </summary>
        Private _anim As SkiaSharp.Skottie.Animation
        ''' <summary>
        ''' Stays between zero and the animation duration: Tick clamps or wraps it, SeekNormalized
        ''' clamps it, and Restart and loading set it to zero.
        ''' </summary>
        Private _t As TimeSpan = TimeSpan.Zero
        Private _playing As Boolean
        ''' <summary>
        ''' Set by Play and cleared by a load. Tick reads it only at the moment the position reaches
        ''' the end.
        ''' </summary>
        Private _loop As Boolean

        Public Sub New()
        End Sub

        Friend ReadOnly Property IsLoaded As Boolean
            Get
                Return _anim IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property IsPlaying As Boolean
            Get
                Return _playing
            End Get
        End Property

        Friend ReadOnly Property Duration As TimeSpan
            Get
                Return If(_anim Is Nothing, TimeSpan.Zero, _anim.Duration)
            End Get
        End Property

        '───────────────────────────────
        '  Load
        '───────────────────────────────
        Friend Sub LoadFromEmbeddedResource(resourceName As String)
            ' Looks the resource up in the assembly that contains this code, so a resource from
            ' another assembly needs the overload that takes an Assembly.
            LoadFromEmbeddedResource(Assembly.GetExecutingAssembly(), resourceName)
        End Sub

        Friend Sub LoadFromEmbeddedResource(asm As Assembly, resourceName As String)
            If asm Is Nothing Then Throw New ArgumentNullException(NameOf(asm))
            If String.IsNullOrWhiteSpace(resourceName) Then Throw New ArgumentException("Resource name cannot be empty.", NameOf(resourceName))

            ' The old animation is released before the stream is opened. If the resource is
            ' missing or parsing throws, the player ends up unloaded rather than still holding the
            ' previous animation.
            DisposeAnimation()
            Using s = asm.GetManifestResourceStream(resourceName)
                If s Is Nothing Then Throw New FileNotFoundException("Resource not found: " & resourceName)
                Using r As New StreamReader(s)
                    Dim json = r.ReadToEnd()
                    ' If Parse gives Nothing, IsLoaded stays False and every other member treats
                    ' the player as unloaded.
                    _anim = SkiaSharp.Skottie.Animation.Parse(json)
                End Using
            End Using

            ' After a load the player sits stopped and unlooped at frame zero, and that frame is
            ' already sought.
            _t = TimeSpan.Zero
            _playing = False
            _loop = False
            SeekCurrentFrame()
        End Sub

        '───────────────────────────────
        '  Playback Controls
        '───────────────────────────────
        Friend Sub Play(Optional looped As Boolean = False)
            ' Does nothing on an unloaded player. It leaves `_t` unchanged, so after a non-looped
            ' run has finished at the end, Play alone stops again on the next Tick; call Restart
            ' first to replay.
            If _anim Is Nothing Then Return
            _loop = looped
            _playing = True
        End Sub

        ''' <summary>
        ''' Playback stops without moving the position, and Tick returns False until Play is called
        ''' again.
        ''' </summary>
        Friend Sub [StopPlay]()
            _playing = False
        End Sub

        ''' <summary>
        ''' Leaves `_playing` as it is, so restarting during playback continues from zero.
        ''' </summary>
        Friend Sub Restart()
            _t = TimeSpan.Zero
            SeekCurrentFrame()
        End Sub

        '───────────────────────────────
        '  Advance time by deltaSeconds
        '  Return True if redraw needed
        '───────────────────────────────
        Friend Function Tick(deltaSeconds As Double) As Boolean
            ' False tells the caller that no redraw is needed, whether the player is unloaded or
            ' stopped.
            If _anim Is Nothing OrElse Not _playing Then Return False

            ' NaN, infinite or negative deltas become zero, so time never runs backwards. A zero
            ' delta still seeks and returns True.
            If Double.IsNaN(deltaSeconds) OrElse Double.IsInfinity(deltaSeconds) OrElse deltaSeconds < 0 Then deltaSeconds = 0
            _t += TimeSpan.FromSeconds(deltaSeconds)

            Dim dur = _anim.Duration
            ' An animation with zero length stops at once and asks for one redraw.
            If dur <= TimeSpan.Zero Then
                _playing = False
                SeekCurrentFrame()
                Return True
            End If

            If _t >= dur Then
                If _loop Then
                    ' Wrapping keeps the overshoot, even across several periods: with duration 2s,
                    ' a position of 2.5s becomes 0.5s and 5.5s becomes 1.5s.
                    Dim ticks = _t.Ticks Mod dur.Ticks
                    _t = TimeSpan.FromTicks(ticks)
                Else
                    ' Without looping, the position is clamped to the last frame and playback
                    ' stops, so the next Tick returns False.
                    _t = dur
                    _playing = False
                End If
            End If

            SeekCurrentFrame()
            Return True
        End Function

        '───────────────────────────────
        '  Manual seek 0..1
        '───────────────────────────────
        Friend Sub SeekNormalized(progress As Single)
            If _anim Is Nothing Then Return
            If Single.IsNaN(progress) OrElse Single.IsInfinity(progress) Then progress = 0F
            If progress < 0F Then progress = 0F
            If progress > 1F Then progress = 1F

            Dim dur = _anim.Duration
            If dur <= TimeSpan.Zero Then
                _t = TimeSpan.Zero
                SeekCurrentFrame()
                Return
            End If

            ' Example: a duration of 3s is 30,000,000 ticks; progress 0.5 gives 15,000,000 ticks,
            ' which is 1.5s. The two checks below keep rounding inside the range. Seeking does not
            ' change `_playing`.
            Dim ticks = CLng(CDbl(dur.Ticks) * CDbl(progress))
            If ticks < 0 Then ticks = 0
            If ticks > dur.Ticks Then ticks = dur.Ticks

            _t = TimeSpan.FromTicks(ticks)
            SeekCurrentFrame()
        End Sub

        '───────────────────────────────
        '  Render to canvas
        '───────────────────────────────
        Friend Sub Render(canvas As SkiaSharp.SKCanvas, dest As SkiaSharp.SKRect)
            ' Nothing is drawn for a missing canvas or for a destination with zero or negative
            ' width or height.
            If _anim Is Nothing OrElse canvas Is Nothing Then Exit Sub
            If dest.Width <= 0 OrElse dest.Height <= 0 Then Exit Sub

            ' Seeking right before drawing makes the rendered frame match `_t` as it stands when
            ' the draw happens.
            SeekCurrentFrame()

            ' No render flags are set.
            Dim flags As SkiaSharp.Skottie.AnimationRenderFlags = CType(0, SkiaSharp.Skottie.AnimationRenderFlags)
            _anim.Render(canvas, dest, flags)

        End Sub

        '───────────────────────────────
        '  Internal
        '───────────────────────────────
        Private Sub SeekCurrentFrame()
            If _anim Is Nothing Then Return
            ' The seek is made with no invalidation controller.
            _anim.SeekFrameTime(_t, CType(Nothing, InvalidationController))
        End Sub

        Private Sub DisposeAnimation()
            If _anim IsNot Nothing Then
                ' Finally clears the reference even if Dispose throws, so the exception still
                ' propagates but no released instance is left behind.
                Try : _anim.Dispose() : Finally : _anim = Nothing : End Try
            End If
        End Sub

        ''' <summary>
        ''' There is no disposed flag, so a later load works on this player again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeAnimation()
        End Sub

    End Class



End Namespace
