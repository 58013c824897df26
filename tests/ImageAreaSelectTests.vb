' Each test draws on a 40x30 picture and calls areaselection as a program would.
Public Class ImageAreaSelectTests
    ''' <summary>
    ''' Every test reuses this one selection, so amountoflines and linelength describe the latest
    ''' call that set them; a failing call can leave linelength from an earlier trace.
    ''' </summary>
    Private ReadOnly selection As New ImageAreaSelect()
    Private ReadOnly picture As New Bitmap(40, 30)
    ''' <summary>
    ''' Fill draws through g onto picture, and the same g goes to areaselection, so each call sees
    ''' all earlier drawing.
    ''' </summary>
    Private ReadOnly g As Graphics = Graphics.FromImage(picture)

    Private Sub Fill(color As Color, x As Integer, y As Integer, width As Integer, height As Integer)
        Using brush As New SolidBrush(color)
            g.FillRectangle(brush, x, y, width, height)
        End Using
    End Sub

    ''' <summary>
    ''' areaselection returns the index of the last outline point, so last + 1 points are read; a
    ''' return of -1 gives an empty list.
    ''' </summary>
    Private Function Outline(bordermode As Integer, tolerance As Integer, x As Integer, y As Integer, RGBorHSLmod As Integer, rcomp As Integer, gcomp As Integer, bcomp As Integer, backColor As Color) As List(Of Point)
        Dim last As Integer = selection.areaselection(g, 40, 30, bordermode, tolerance, x, y, RGBorHSLmod, rcomp, gcomp, bcomp, backColor)
        Return Enumerable.Range(0, last + 1).Select(Function(i) New Point(selection.resultX(i), selection.resultY(i))).ToList()
    End Function

    ' The bounds of the traced outline, or Rectangle.Empty when areaselection returns -1.
    Private Function Bounds(bordermode As Integer, tolerance As Integer, x As Integer, y As Integer, RGBorHSLmod As Integer, rcomp As Integer, gcomp As Integer, bcomp As Integer, backColor As Color) As Rectangle
        Dim points = Outline(bordermode, tolerance, x, y, RGBorHSLmod, rcomp, gcomp, bcomp, backColor)
        If points.Count = 0 Then Return Rectangle.Empty
        ' Outline points lie on pixel edges, so the right and bottom equal fill origin plus size:
        ' Fill(10, 5, 8, 6) yields FromLTRB(10, 5, 18, 11).
        Return Rectangle.FromLTRB(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), points.Max(Function(p) p.X), points.Max(Function(p) p.Y))
    End Function

    <Fact>
    Public Sub ExactColourTracesTheSquareByItsCorners()
        g.Clear(Color.White)
        Fill(Color.Red, 10, 5, 8, 6)
        ' Bordermode 0, tolerance 0, a click at (12, 7) inside the red square, no components
        ' chosen and no BackColor.
        Dim points = Outline(0, 0, 12, 7, 0, 0, 0, 0, Color.Empty)
        Assert.Equal(1, selection.amountoflines)
        ' linelength is the index of the last point, so it counts steps, not points.
        Assert.Equal(points.Count - 1, selection.linelength)
        ' The outline is closed: it ends on its starting point.
        Assert.Equal(points(0), points(points.Count - 1))
        Assert.Equal(Rectangle.FromLTRB(10, 5, 18, 11), Bounds(0, 0, 12, 7, 0, 0, 0, 0, Color.Empty))
        For Each corner In {New Point(10, 5), New Point(18, 5), New Point(18, 11), New Point(10, 11)}
            Assert.Contains(corner, points)
        Next
        ' A white comb whose outline is 90002 steps long: the trace stops after 90000 and still
        ' encloses the click.
        Using comb As New Bitmap(400, 447), combG As Graphics = Graphics.FromImage(comb)
            combG.Clear(Color.White)
            ' One hundred black strips, at x = 2, 6 and on to 398, leave white teeth; stopping at
            ' row 445 leaves row 446 white to join them.
            For x As Integer = 2 To 398 Step 4
                combG.FillRectangle(Brushes.Black, x, 0, 2, 446)
            Next
            ' The click at (1, 10) lies in the leftmost white column, and the result equals the
            ' step cap.
            Assert.Equal(90000, selection.areaselection(combG, 400, 447, 0, 0, 1, 10, 0, 0, 0, 0, Color.Empty))
            Assert.Equal(90000, selection.linelength)
        End Using
    End Sub

    <Fact>
    Public Sub BrightnessJoinsTwoRedsOnlyAtAWideTolerance()
        g.Clear(Color.White)
        Fill(Color.FromArgb(255, 0, 0), 10, 5, 4, 6)
        ' The two reds differ only in the red channel, by 25.
        Fill(Color.FromArgb(230, 0, 0), 14, 5, 4, 6)
        ' At tolerance 20 the area spans both halves; at 5 it stops at x = 14.
        Assert.Equal(Rectangle.FromLTRB(10, 5, 18, 11), Bounds(1, 20, 11, 7, 3, 0, 0, 0, Color.Empty))
        Assert.Equal(Rectangle.FromLTRB(10, 5, 14, 11), Bounds(1, 5, 11, 7, 3, 0, 0, 0, Color.Empty))
    End Sub

    <Fact>
    Public Sub RgbComponentsChosenDecideTheArea()
        g.Clear(Color.Black)
        Fill(Color.FromArgb(255, 0, 0), 10, 5, 4, 6)
        Fill(Color.FromArgb(255, 0, 200), 14, 5, 4, 6)
        ' With only rcomp set, both halves have red 255 and join; adding bcomp compares blue 0
        ' with 200 and splits them.
        Assert.Equal(Rectangle.FromLTRB(10, 5, 18, 11), Bounds(1, 10, 11, 7, 1, 1, 0, 0, Color.Empty))
        Assert.Equal(Rectangle.FromLTRB(10, 5, 14, 11), Bounds(1, 10, 11, 7, 1, 1, 0, 1, Color.Empty))
    End Sub

    <Fact>
    Public Sub BorderColourSelectsTheInsideOfAFrameOrTheFrameItself()
        g.Clear(Color.White)
        Fill(Color.Black, 5, 5, 16, 11)
        Fill(Color.White, 6, 6, 14, 9)
        ' The black frame covers 5..20 by 5..15; a click in the white interior gives the interior,
        ' one on the frame gives the frame's outer bounds.
        Assert.Equal(Rectangle.FromLTRB(6, 6, 20, 15), Bounds(2, 0, 10, 10, 0, 0, 0, 0, Color.Black))
        Assert.Equal(Rectangle.FromLTRB(5, 5, 21, 16), Bounds(2, 0, 5, 10, 0, 0, 0, 0, Color.Black))
        ' A frame near BackColor bounds the area only within the tolerance.
        Fill(Color.FromArgb(20, 20, 20), 5, 5, 16, 11)
        Fill(Color.White, 6, 6, 14, 9)
        ' At tolerance 0 the grey frame does not count as black, so the area reaches the whole
        ' 40x30 picture.
        Assert.Equal(Rectangle.FromLTRB(0, 0, 40, 30), Bounds(2, 0, 10, 10, 0, 0, 0, 0, Color.Black))
        Assert.Equal(Rectangle.FromLTRB(6, 6, 20, 15), Bounds(3, 10, 10, 10, 1, 1, 1, 1, Color.Black))
    End Sub

    <Fact>
    Public Sub HueSaturationLightnessFlagsChooseTheComparedFields()
        ' A red square with neighbours that differ from it in hue only (left), saturation only
        ' (top) and lightness only (right), on a ground that differs in all three.
        g.Clear(Color.FromArgb(30, 30, 90))
        Fill(Color.FromArgb(255, 0, 0), 15, 10, 8, 8)
        Fill(Color.FromArgb(0, 255, 0), 10, 10, 5, 8)
        Fill(Color.FromArgb(191, 64, 64), 15, 5, 8, 5)
        Fill(Color.FromArgb(128, 0, 0), 23, 10, 5, 8)
        ' Each tuple holds the hue, saturation and lightness flags, then the expected left, top
        ' and right; the bottom is always 18. A neighbour joins the square only when its differing
        ' field is not compared, so (1, 0, 0) drops just the left block.
        For Each c In {(1, 1, 1, 15, 10, 23), (1, 0, 0, 15, 5, 28), (0, 1, 0, 10, 10, 28), (0, 0, 1, 10, 5, 23),
                       (1, 1, 0, 15, 10, 28), (1, 0, 1, 15, 5, 23), (0, 1, 1, 10, 10, 23)}
            Assert.Equal(Rectangle.FromLTRB(c.Item4, c.Item5, c.Item6, 18), Bounds(1, 10, 18, 14, 2, c.Item1, c.Item2, c.Item3, Color.Red))
        Next
        ' Inverse: the area whose saturation differs from the ground's.
        Assert.Equal(Rectangle.FromLTRB(10, 10, 28, 18), Bounds(3, 10, 18, 14, 2, 0, 1, 0, Color.FromArgb(30, 30, 90)))
    End Sub

    <Fact>
    Public Sub NoEnclosingOutlineFailsAndKeepsTheLastLineLength()
        g.Clear(Color.White)
        Fill(Color.Red, 10, 5, 8, 6)
        ' The index of the last point from a successful trace, kept to compare with linelength
        ' after the failure.
        Dim last As Integer = Outline(0, 0, 12, 7, 0, 0, 0, 0, Color.Empty).Count - 1
        ' Below the square, the square's outline is found but does not enclose the point.
        Assert.Equal(-1, selection.areaselection(g, 40, 30, 1, 10, 12, 15, 3, 0, 0, 0, Color.Red))
        ' The failure resets amountoflines to 0 but leaves linelength from the earlier trace.
        Assert.Equal(0, selection.amountoflines)
        Assert.Equal(last, selection.linelength)
    End Sub

    <Fact>
    Public Sub ToleranceOutOfRangeOrAClickOutsideFailsAndLeavesTheGraphicsUsable()
        g.Clear(Color.White)
        Fill(Color.Red, 10, 5, 8, 6)
        ' Tolerance 150 returns -1 and sets amountoflines to 0.
        Assert.Equal(-1, selection.areaselection(g, 40, 30, 1, 150, 12, 7, 3, 0, 0, 0, Color.Empty))
        Assert.Equal(0, selection.amountoflines)
        ' Just right of the picture no outline is found; further out the trace throws.
        Assert.Equal(-1, selection.areaselection(g, 40, 30, 0, 0, 40, 7, 0, 0, 0, 0, Color.Empty))
        Assert.ThrowsAny(Of Exception)(Function() selection.areaselection(g, 40, 30, 0, 0, 41, 7, 0, 0, 0, 0, Color.Empty))
        ' After the failures and the exception, g still draws, and the widened square traces to
        ' FromLTRB(10, 5, 20, 11).
        Fill(Color.Red, 18, 5, 2, 6)
        Assert.Equal(Rectangle.FromLTRB(10, 5, 20, 11), Bounds(0, 0, 12, 7, 0, 0, 0, 0, Color.Empty))
    End Sub
End Class
