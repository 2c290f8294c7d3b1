' Stand-in for the user32 and gdi32 calls that ListBoxEx.GetBackground makes on Windows.
' BitBlt is gdi32's, which Mono maps to libgdiplus. GetDC has no Windows window to read here,
' so it hands out a device context that holds the window's client area as the window paints
' it, and ReleaseDC frees it.
Friend Enum TernaryRasterOperations
    SRCCOPY = &HCC0020
End Enum

Friend Class API
    Private Shared drawn As New Dictionary(Of IntPtr, Tuple(Of Graphics, Bitmap))

    Public Declare Function BitBlt Lib "gdi32" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, _
        ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, _
        ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean

    Public Shared Function GetDC(ByVal hWnd As IntPtr) As IntPtr
        Dim ctl As Control = Control.FromHandle(hWnd)
        Dim bmp As New Bitmap(ctl.ClientSize.Width, ctl.ClientSize.Height)
        ctl.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim hDC As IntPtr = g.GetHdc
        drawn(hDC) = Tuple.Create(g, bmp)
        Return hDC
    End Function

    Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
        Dim made As Tuple(Of Graphics, Bitmap) = drawn(hDC)
        drawn.Remove(hDC)
        made.Item1.ReleaseHdc(hDC)
        made.Item1.Dispose()
        made.Item2.Dispose()
        Return 1
    End Function
End Class
