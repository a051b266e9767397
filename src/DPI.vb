''' <summary>
''' Reads the desktop's horizontal and vertical pixels per inch once, in the shared constructor, and
''' keeps them in shared fields that every other method uses. Scale methods convert 96-dpi layout
''' units to device pixels, and UnScale methods convert back, mostly through Win32 MulDiv, which
''' multiplies into a 64-bit intermediate and rounds. Screen size queries return the monitor size in
''' 96-dpi units.
''' </summary>
Public Class DPI

    Private Const LOGPIXELSX As Int16 = 88
    Private Const LOGPIXELSY As Int16 = 90

    Public Const BaseDPI As Integer = 96

    Private Const SM_CXSCREEN As Int16 = 0
    Private Const SM_CYSCREEN As Int16 = 1

    ''' <summary>
    ''' These stay 0 if GetDC fails; MulDiv then returns -1 for UnScale and screen queries because
    ''' the divisor is zero.
    ''' </summary>
    Private Shared dpiX, dpiY As Integer

    <Runtime.InteropServices.DllImport("kernel32.dll")> _
    Private Shared Function MulDiv(ByVal nNumber As Integer, ByVal nNumerator As Integer, ByVal nDenominator As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32")> _
    Private Shared Function GetDC(ByVal hwnd As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("gdi32")> _
    Private Shared Function GetDeviceCaps(ByVal hdc As Integer, ByVal nIndex As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32")> _
    Private Shared Function ReleaseDC(ByVal hwnd As Integer, ByVal hdc As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32")> _
    Private Shared Function GetSystemMetrics(ByVal nIndex As Integer) As Integer
    End Function


    Shared Sub New()

        RESETMetrics()
    End Sub

    Public Shared Function GetDpiX() As Integer

        Return dpiX
    End Function

    Public Shared Function GetDpiY() As Integer

        Return dpiY
    End Function

    ''' <summary>
    ''' At 144 dpi, ScaleX(100) = 100*144/96 = 150, and UnScaleX(150) gives back 100.
    ''' </summary>
    Public Shared Function ScaleX(ByVal X As Integer) As Integer

        Return MulDiv(X, dpiX, BaseDPI)
    End Function

    Public Shared Function ScaleX_Float(ByVal X As Double) As Double

        Return (X * dpiX) / BaseDPI
    End Function

    Public Shared Function ScaleY(ByVal Y As Integer) As Integer

        Return MulDiv(Y, dpiY, BaseDPI)
    End Function

    Public Shared Function UnScaleX(ByVal X As Integer) As Integer

        Return MulDiv(X, BaseDPI, dpiX)
    End Function

    Public Shared Function UnScaleY(ByVal Y As Integer) As Integer

        Return MulDiv(Y, BaseDPI, dpiY)
    End Function

    Public Shared Function ScaledScreenWidth() As Integer

        ' A 2880-pixel-wide screen at 144 dpi reports 2880*96/144 = 1920.
        Return ScaledSystemMetricX(SM_CXSCREEN)
    End Function

    Public Shared Function ScaledScreenHeight() As Integer

        Return ScaledSystemMetricY(SM_CYSCREEN)
    End Function

    Public Shared Function IsResolutionAtLeast(ByVal cxMin As Integer, ByVal cyMin As Integer) As Boolean

        ' And evaluates both sides; when the test fails, the function ends without a Return and
        ' yields False.
        If ScaledScreenHeight() >= cyMin And ScaledScreenWidth() >= cxMin Then Return True
    End Function

    Public Shared Function PointsToPixels(ByVal pt As Integer) As Double

        ' A point is 1/72 inch, so 12 pt at 96 dpi gives 12*96/72 = 16 pixels.
        Return (pt * dpiY) / 72
    End Function

    Private Shared Function RESETMetrics() As Integer
        ' GetDC(0) gives the screen DC, which is released right after both reads; the function's
        ' return value is never set.
        Dim hDCDesktop As Integer = GetDC(0)

        If hDCDesktop Then
            dpiX = GetDeviceCaps(hDCDesktop, LOGPIXELSX)
            dpiY = GetDeviceCaps(hDCDesktop, LOGPIXELSY)
            ReleaseDC(0, hDCDesktop)
        End If
    End Function

    Private Shared Function ScaledSystemMetricX(ByRef nIndex As Integer) As Integer

        Return MulDiv(GetSystemMetrics(nIndex), BaseDPI, dpiX)
    End Function

    Private Shared Function ScaledSystemMetricY(ByRef nIndex As Integer) As Integer

        Return MulDiv(GetSystemMetrics(nIndex), BaseDPI, dpiY)
    End Function
End Class
