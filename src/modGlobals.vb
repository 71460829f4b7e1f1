' Holds shared drawing helpers: outlining or filling a rectangle with rounded corners, a generic
' IIf, and rotating an image onto a new bitmap. The rounded-rectangle routines trace the same
' clockwise outline; one draws it and the other fills it.
Imports System.Drawing.Drawing2D
Module modGlobals
    Public Sub DrawRoundedRectangle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal d As Integer, ByVal p As Pen)
        Dim r As RectangleF
        Dim r1 As RectangleF
        'draws the four arcs
        r = New RectangleF(x, y, w, h)
        ' r1 is a d-by-d box, so d is the corner diameter. It moves from corner to corner by
        ' changing X, then Y, then X again, visiting the top-left, top-right, bottom-right and
        ' bottom-left corners in that order.
        r1 = New RectangleF(r.Location, New SizeF(d, d))
        'top left
        g.DrawArc(p, r1, 180, 90)
        'top
        g.DrawLine(p, x + d \ 2, y, x + w - d \ 2, y)
        ' top right
        r1.X = r.Right - d
        g.DrawArc(p, r1, 270, 90)
        'right
        g.DrawLine(p, x + w, y + d \ 2, x + w, y + h - d \ 2)
        'bottom right
        r1.Y = r.Bottom - d
        g.DrawArc(p, r1, 0, 90)
        'bottom
        g.DrawLine(p, x + d \ 2, y + h, x + w - d \ 2, y + h)
        'bottom left
        r1.X = r.Left
        g.DrawArc(p, r1, 90, 90)
        'left
        g.DrawLine(p, x, y + d \ 2, x, y + h - d \ 2)
    End Sub
    Public Sub FillRoundedRectangle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal d As Integer, ByVal b As Brush)
        Dim gp As New GraphicsPath
        Dim r, r1 As RectangleF
        r = New RectangleF(x, y, w, h)
        ' The segments are added clockwise, so GraphicsPath joins each one to the last and forms a
        ' single outline for FillPath.
        r1 = New RectangleF(r.Location, New SizeF(d, d))
        'top left
        gp.AddArc(r1, 180, 90)
        'top
        gp.AddLine(x + d \ 2, y, x + w - d \ 2, y)
        ' top right
        r1.X = r.Right - d
        gp.AddArc(r1, 270, 90)
        'right
        gp.AddLine(x + w, y + d \ 2, x + w, y + h - d \ 2)
        'bottom right
        r1.Y = r.Bottom - d
        gp.AddArc(r1, 0, 90)
        'bottom
        gp.AddLine(x + d \ 2, y + h, x + w - d \ 2, y + h)
        'bottom left
        r1.X = r.Left
        gp.AddArc(r1, 90, 90)
        'left
        gp.AddLine(x, y + d \ 2, x, y + h - d \ 2)
        'Fill it in
        g.FillPath(b, gp)
        ' Only the path is owned here; the brush and the Graphics belong to the caller.
        gp.Dispose()
    End Sub

    Public Function IIf(Of T)(ByVal condition As Boolean, ByVal truePart As T, _
       ByVal falsePart As T) As T
        ' Unlike an If expression, both parts are computed before the call, because they are
        ' ordinary arguments.
        If condition Then
            'return true part
            Return truePart
        Else
            'return false part
            Return falsePart
        End If
    End Function

    ''' <summary>
    ''' Rotate the Image
    ''' </summary>
    Public Sub RotateImage(ByRef imgSrc As Image, ByVal angle As Single, ByVal backColor As Color)
        Dim x() As Integer = New Integer(3) {}
        Dim y(3) As Integer
        ' Half the diagonal is the distance from the image center to each corner.
        Dim global_adj As Double = 0.5 * Math.Sqrt(Math.Pow(imgSrc.Height, 2) + Math.Pow(imgSrc.Width, 2))
        Dim global_angle As Double
        Dim hsigns As Integer = -1
        global_angle = Math.PI * angle / 180
        For i As Integer = 1 To 4
            Dim rectangle_angle As Double
            ' i \ 3 gives 0, 0, 1, 1 and hsigns gives -1, 1, -1, 1. With a = Atan(h / w), the
            ' corner angles are -a, a, pi - a and pi + a, which are top-right, bottom-right,
            ' bottom-left and top-left, each turned by the angle in degrees.
            rectangle_angle = Math.PI * (i \ 3) + hsigns * Math.Atan(imgSrc.Height / imgSrc.Width)
            x(i - 1) = CInt(global_adj * Math.Cos(global_angle + rectangle_angle) + (imgSrc.Width * 0.5))
            y(i - 1) = CInt(global_adj * Math.Sin(global_angle + rectangle_angle) + (imgSrc.Height * 0.5))
            hsigns *= -1
        Next
        ' DrawImage takes the upper-left, upper-right and lower-left corners. They are copied here
        ' because the sort below reorders x and y in place.
        Dim p(2) As Point : p(0) = New Point(x(3), y(3)) : p(1) = New Point(x(0), y(0)) : p(2) = New Point(x(2), y(2))
        System.Array.Sort(Of Integer)(x) : System.Array.Sort(Of Integer)(y)
        ' The sorted extremes give the bounding box. For an angle of 0 on a 4x3 image, the corners
        ' are (4,0), (4,3), (0,3) and (0,0), so the new bitmap is 4 by 3.
        Dim bmpDest As New Bitmap(x(3) - x(0), y(3) - y(0))
        Dim grDest As Graphics = Graphics.FromImage(bmpDest)
        grDest.InterpolationMode = InterpolationMode.HighQualityBicubic
        grDest.Clear(backColor)
        For i As Integer = 0 To 2
            ' Shifts the corners so the bounding box starts at the bitmap's origin.
            p(i).X -= x(0) : p(i).Y -= y(0)
        Next
        grDest.DrawImage(imgSrc, p)
        grDest.Dispose()
        ' Because imgSrc is ByRef, the caller's variable now refers to the new rotated bitmap.
        imgSrc = bmpDest
    End Sub

End Module
