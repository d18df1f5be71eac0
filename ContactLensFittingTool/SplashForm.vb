Imports System.ComponentModel

''' <summary>
''' Single-instance splash shown until the app is ready. It waits at least MinimumMs from ShowNow,
''' then fades over FadeMs and disposes itself.
''' </summary>
Public NotInheritable Class SplashForm
    Inherits Form

    ''' <summary>
    ''' The one live splash. ShowNow does nothing while this is set, and CloseNow clears it so a
    ''' later ShowNow can create a new one.
    ''' </summary>
    Private Shared _current As SplashForm
    Private Const MinimumMs As Integer = 2000
    Private Const FadeMs As Integer = 250
    Private ReadOnly _timer As New Timer With {.Interval = 15}
    ''' <summary>
    ''' Fade state: -1 means wait for the minimum, 0 means start fading on the next tick, and any
    ''' other value is the fade start time on _clock.
    ''' </summary>
    Private _fadeStart As Long = -1
    ''' <summary>
    ''' Shared clock restarted by ShowNow, so the minimum is measured from when the splash first
    ''' appears.
    ''' </summary>
    Private Shared ReadOnly _clock As New Stopwatch()

    Private Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = True
        Text = Program.ProductTitle
        TopMost = True
        BackColor = Color.White
        AutoScaleMode = AutoScaleMode.None
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        Try
            ' A missing icon must not stop the splash from showing.
            Icon = Program.AppIcon
        Catch
        End Try
        AddHandler _timer.Tick, AddressOf OnTick
        ' A click skips the minimum and starts the fade at once.
        AddHandler Click, Sub() Finish(Nothing, True)
    End Sub

    Public Shared Sub ShowNow()
        If _current IsNot Nothing Then Return
        Try
            _clock.Restart()
            Dim s = New SplashForm()
            ' The window is created first so that DeviceDpi is read from it before the size is
            ' computed.
            s.CreateHandle()
            Dim dpiScale = s.DeviceDpi / 96.0R
            Dim wa = Screen.PrimaryScreen.WorkingArea
            ' Scales the art's logical size to device pixels. At 144 DPI the scale is 1.5, so art
            ' 400 wide becomes 600.
            Dim splashSize = New Size(CInt(SplashArt.LogicalSize.Width * dpiScale),
                                      CInt(SplashArt.LogicalSize.Height * dpiScale))
            ' Centres the splash in the primary working area. With a 1920-wide area and a 600-wide
            ' splash, X is 660.
            s.Bounds = New Rectangle(wa.X + (wa.Width - splashSize.Width) \ 2,
                                     wa.Y + (wa.Height - splashSize.Height) \ 2,
                                     splashSize.Width, splashSize.Height)
            _current = s
            s.Show()
            s.Update()
        Catch ex As Exception
            Log.Warn($"Splash: {ex.Message}")
            ' A failed splash is only logged. Clearing _current lets Finish and CloseNow treat it
            ' as absent.
            _current = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Released when the user clicks or the app is ready: the splash runs
    ''' at least its minimum, then fades out and disposes.  When the main form
    ''' is supplied the splash stops being topmost and is owned by it.
    ''' </summary>
    Public Shared Sub Finish(main As Form, Optional immediately As Boolean = False)
        Dim s = _current
        If s Is Nothing OrElse s.IsDisposed Then Return
        If main IsNot Nothing Then
            s.TopMost = False
            s.Owner = main
        End If
        ' 0 tells OnTick to start the fade on its next tick instead of waiting for the minimum. A
        ' fade already under way goes on.
        If immediately AndAlso s._fadeStart < 0 Then s._fadeStart = 0
        s._timer.Start()
    End Sub

    Public Shared Sub CloseNow()
        Dim s = _current
        ' _current is cleared before closing, so calls made during Close or Dispose see no splash.
        _current = Nothing
        If s Is Nothing OrElse s.IsDisposed Then Return
        s._timer.Stop()
        s.Close()
        s.Dispose()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        If _fadeStart < 0 Then
            If _clock.ElapsedMilliseconds < MinimumMs Then Return
            _fadeStart = _clock.ElapsedMilliseconds
        ElseIf _fadeStart = 0 Then
            _fadeStart = _clock.ElapsedMilliseconds
        End If
        ' Fraction of the fade that has elapsed. 125 ms into a 250 ms fade gives 0.5, which is
        ' half opacity.
        Dim p = (_clock.ElapsedMilliseconds - _fadeStart) / FadeMs
        If p >= 1 Then
            CloseNow()
        Else
            Opacity = 1 - p
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        SplashArt.Draw(e.Graphics, ClientRectangle)
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' Intentional no-op: the artwork is painted over the whole client area.
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer belongs to no container, so it is disposed here.
        If disposing Then _timer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
