'==========================================================================================
' DpiScaling - stand-in for Control.LogicalToDeviceUnits and Control.DeviceDpi
' ---------------------------------------------------------------------------------------
' Newer Windows Forms gives every control these two members; Mono's Windows Forms has
' neither. This module stands in for both, so the controls keep calling them as written:
' LogicalToDeviceUnits scales a logical (96 DPI) size by the screen's DPI, and DeviceDpi
' gives the screen's DPI, unqualified or on a control.
'==========================================================================================
Public Module DpiScaling

    ''' <summary>The screen's DPI, read once from the desktop.</summary>
    Private ReadOnly ScreenDpi As Integer = ReadScreenDpi()

    Private Function ReadScreenDpi() As Integer
        Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            Return CInt(g.DpiX)
        End Using
    End Function

    ''' <summary>The screen's DPI.</summary>
    Public Function DeviceDpi() As Integer
        Return ScreenDpi
    End Function

    ''' <summary>The DPI of the screen the control is drawn on.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function DeviceDpi(control As Control) As Integer
        Return ScreenDpi
    End Function

    ''' <summary>A logical size at 96 DPI in device pixels: 28 at 144 DPI gives 42.</summary>
    Public Function LogicalToDeviceUnits(value As Integer) As Integer
        Return CInt(Math.Round(value * ScreenDpi / 96.0))
    End Function

End Module
