''' <summary>
''' Drawing helpers for the slider button: a rounded rectangle and a transparent keyhole cut into a
''' button bitmap.
''' </summary>
Friend Module Procedures
    ''' <summary>
    ''' Joins four quarter arcs, each in a square of side 2(R + 1), with straight edges, then fills
    ''' the path with C and outlines it in one-pixel black.
    ''' </summary>
    Sub DrawPath(ByVal G As Graphics, ByVal Rect As Rectangle, ByVal C As Color, ByVal R As Integer)
        Dim r1 As New Rectangle(Rect.Location, New Size(2 * (R + 1), 2 * (R + 1)))
        Dim p As New Drawing2D.GraphicsPath
        p.StartFigure()
        p.AddArc(r1, 180, 90)
        p.AddLine(Rect.X + R, Rect.Y, Rect.Right - R, Rect.Y)
        r1.X = Rect.Right - 2 * R - 2
        p.AddArc(r1, 270, 90)
        p.AddLine(Rect.Right, Rect.Y + R, Rect.Right, Rect.Bottom - R)
        r1.Y = Rect.Bottom - 2 * R - 2
        p.AddArc(r1, 0, 90)
        p.AddLine(Rect.X + Rect.Width - R, Rect.Y + Rect.Height, Rect.X + R, Rect.Bottom)
        r1.X = Rect.Left
        p.AddArc(r1, 90, 90)
        p.CloseFigure()
        Using brush As New SolidBrush(C), pen As New Pen(Color.Black, 1)
            G.FillPath(brush, p)
            G.DrawPath(pen, p)
        End Using
        p.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces bmp1 with a copy of bmp0 whose centred ksize block is painted magenta, then made
    ''' transparent; magenta already in the image turns transparent too.
    ''' </summary>
    Sub SetKeyhole(ByVal bmp0 As Bitmap, ByRef bmp1 As Bitmap, ByVal ksize As Size)
        Dim i As Integer, j As Integer
        bmp1 = bmp0.Clone
        For i = 0 To ksize.Height - 1
            For j = 0 To ksize.Width - 1
                bmp1.SetPixel((bmp1.Width - ksize.Width) \ 2 + j, (bmp1.Height - ksize.Height) \ 2 + i, Color.Magenta)
            Next
        Next
        bmp1.MakeTransparent(Color.Magenta)
    End Sub

End Module
