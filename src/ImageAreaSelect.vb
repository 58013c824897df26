''' <summary>
''' Finds the outline of a colour area in whatever a Graphics draws, starting from a clicked point.
''' areaselection turns the caller's options into a mode code through selectbyoptions. selectbymode
''' then takes the device context, builds the reference colour with convertcolor and the tolerance
''' ranges with makedelta, and scans upward from the click for pixels that match while the pixel
''' above them does not. From each such pixel in turn, searchpath traces a boundary, letting
''' analysis choose each step from neighbour tests made through comparison and compar, and it keeps
''' the first outline that contains the click. mode, clickcolor, the range fields and hdc are shared
''' state that every comparison reads, so pixel tests work only inside selectbymode. The result
''' stays in out for resultX, resultY, amountoflines and linelength until the next successful call.
''' </summary>
Public Class ImageAreaSelect


    Private Declare Function PtInRegion Lib "gdi32" (ByVal hRgn As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
    Private Declare Function CreatePolygonRgn Lib "gdi32" (ByRef lpPoint As POINTAPI, ByVal nCount As Integer, ByVal nPolyFillMode As Integer) As Integer
    ''' <summary>
    ''' GetPixel returns a device context pixel as a COLORREF with red in the low byte. Every read
    ''' in the class passes hdc and converts the result with ColorTranslator.FromOle.
    ''' </summary>
    Private Declare Function GetPixel Lib "gdi32" (ByVal hDC As IntPtr, ByVal x As Integer, ByVal y As Integer) As Integer
    Private Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure
    ''' <summary>
    ''' Rows 0 and 1 hold the x and y of each outline point, copied by selectbymode only on success.
    ''' The bound of 90000 matches the step cap in searchpath, which yields at most 90001 points,
    ''' indices 0 to 90000. Entries are not cleared between calls, so indices past the latest
    ''' linelength can still hold points of an earlier, longer outline.
    ''' </summary>
    Dim out(4, 90000) As Integer
    Const midlleofangle = 180, PI As Single = 3.1415927, e As Single = 2.71828

    ''' <summary>
    ''' Set only by areaselection. amountoflines1 is reset to 0 on every call and becomes 1 on
    ''' success, while linelength1 changes only on success and so keeps its previous value after a
    ''' failed call.
    ''' </summary>
    Private amountoflines1, linelength1 As Integer

    ''' <summary>
    ''' Reads point i of the latest successful outline, where i is meaningful from 0 to linelength.
    ''' resultY reads the same index from row 1.
    ''' </summary>
    Function resultX(ByVal i As Integer) As Integer
        Return out(0, i)
    End Function
    Function resultY(ByVal i As Integer) As Integer
        Return out(1, i)
    End Function

    ''' <summary>
    ''' 1 after a successful areaselection, and 0 before the first call or after a failed one.
    ''' </summary>
    ReadOnly Property amountoflines() As Integer
        Get
            Return amountoflines1
        End Get
    End Property
    ''' <summary>
    ''' The last index of the outline, one less than its number of points, and 0 until the first
    ''' success.
    ''' </summary>
    ReadOnly Property linelength() As Integer
        Get
            Return linelength1
        End Get
    End Property
    ''' <summary>
    ''' Traces the outline of the area around (x, y) and returns the last index of its points, or -1
    ''' when no outline encloses the point. RGBorHSLmod picks the match family: 1 for RGB component
    ''' ranges, 2 for hue, saturation and lightness, 3 for the RGB sum. Any other value leaves all
    ''' three flags at 0, and selectbyoptions then uses exact colour comparison.
    ''' </summary>
    Function areaselection(ByRef g As Graphics, ByVal sclwidth1 As Integer, ByVal sclheight1 As Integer, ByVal bordermode As Integer, ByVal tolerance As Integer, ByVal x As Integer, ByVal y As Integer, ByVal RGBorHSLmod As Integer, ByVal rcomp As Integer, ByVal gcomp As Integer, ByVal bcomp As Integer, ByVal BackColor As Color) As Integer
        Dim res As Integer
        Dim brightnessmode, intensitymode, huemode As Integer
        ' RGBorHSLmod holds one value, so at most one flag is set. The flags go to selectbyoptions
        ' in the order brightness, intensity, hue. Value 1 therefore arrives as Intensity (channel
        ' ranges), 2 as Hue (HSL ranges) and 3 as Brightness (channel sum).
        If RGBorHSLmod = 1 Then intensitymode = 1
        If RGBorHSLmod = 2 Then huemode = 1
        If RGBorHSLmod = 3 Then brightnessmode = 1
        ' The failure state is set before the search, so a failed search leaves amountoflines at 0
        ' and returns -1.
        amountoflines1 = 0
        areaselection = -1
        res = selectbyoptions(g, sclwidth1, sclheight1, bordermode, tolerance, x, y, brightnessmode, intensitymode, huemode, rcomp, gcomp, bcomp, BackColor)
        ' selectbymode returns 0 when it rejects the mode code or tolerance, and -1 when nothing
        ' encloses the click. A traced outline always has at least two points, so a real result is
        ' 1 or more and only then is it kept.
        If res > 0 Then
            linelength1 = res
            amountoflines1 = 1
            areaselection = res
        End If

    End Function

    ''' <summary>
    ''' The reference colour is set once per selectbymode call, and every comparison is made against
    ''' it.
    ''' </summary>
    Dim clickcolor As clickcolortype
    Private clickcolmin, clickcolmax As Integer
    ''' <summary>
    ''' The allowed difference of the R+G+B sum in codes 1 and 5, set by makedelta as a fraction of
    ''' the reference sum.
    ''' </summary>
    Dim clickcoldelta As Double
    ''' <summary>
    ''' Inclusive channel ranges from makedelta for codes 3, 6 and 8 to 19, each clamped to 0..255.
    ''' </summary>
    Dim ggmin, rrmin, bbmin, ggmax, rrmax, bbmax As Integer
    ''' <summary>
    ''' Inclusive ranges from makedelta for codes 4, 7 and 20 to 31. Hue is in degrees clamped to
    ''' 0..360, and saturation and lightness are clamped to 0..1.
    ''' </summary>
    Dim hmin, hmax, smin, smax, lmin, lmax As Double
    ''' <summary>
    ''' Tolerance as converted by selectbymode. percentdelta, sdelta and ldelta are fractions,
    ''' rgbdelta is on the 0..255 channel scale, and hdelta is in degrees.
    ''' </summary>
    Dim percentdelta, rgbdelta, hdelta, sdelta, ldelta As Double

    ''' <summary>
    ''' Sets up the comparison state, scans for top-edge pixels above (x, y), and traces from each
    ''' until one outline contains the click. modecode, tolerance and initcolor are read but never
    ''' assigned, while pixarg may be replaced by the clicked colour. Returns the last outline
    ''' index, -1 when nothing encloses the click, or 0 when the arguments are rejected.
    ''' </summary>
    Private Function selectbymode(ByRef g As Graphics, ByVal sclwidth1 As Integer, ByVal sclheight1 As Integer, ByVal x As Integer, ByVal y As Integer, ByRef modecode As Integer, ByRef pixarg As Color, ByRef tolerance As Integer, ByRef initcolor As Color) As Integer

        ' Both checks run before GetHdc, so an early exit holds no device context. The accepted
        ' ranges are codes 0 to 31 and tolerance -1 to 100.
        If modecode < 0 Or modecode > 31 Then Exit Function
        If tolerance < -1 Or tolerance > 100 Then Exit Function
        ' hdc is valid only until ReleaseHdc in the Finally at the end of this function, which runs
        ' on an exception too, and every pixel read in comparison, comparpre and the scan goes
        ' through it. Drawing on g is not allowed between GetHdc and ReleaseHdc.
        hdc = g.GetHdc
        Try
        ' mode must be set before the convertcolor call below, because convertcolor fills clickcolor
        ' according to mode.
        mode = modecode
        ' pixarg is BackColor from selectbyoptions, so the reference is BackColor in every
        ' BorderMode unless BackColor is Color.Empty. In that case the clicked pixel is read and
        ' written back through ByRef.
        If pixarg.IsEmpty Then pixarg = ColorTranslator.FromOle(GetPixel(hdc, x, y))
        convertcolor(clickcolor, pixarg)
        ' For tolerance 20, rgbdelta is 51, hdelta is 72, and sdelta and ldelta are 0.2.
        ' percentdelta below is also 0.2.
        rgbdelta = (255 * tolerance) / 100
        hdelta = (360 * tolerance) / 100
        sdelta = tolerance / 100
        ldelta = tolerance / 100
        Dim i As Integer
        Dim col As Color
        ' The start colour decides below whether an inverse code stays inverse. In BorderMode 1 it
        ' is BackColor; otherwise it is the clicked pixel.
        If initcolor.IsEmpty Then
            col = ColorTranslator.FromOle(GetPixel(hdc, x, y))
        Else
            col = initcolor
        End If
        ' testcolor is converted with the code as given, before any switch. Once the scan starts
        ' it is only reused as scratch.
        convertcolor(testcolor, col)
        percentdelta = tolerance / 100
        ' Ranges are built with the code as given. They are also correct for the forward code it
        ' may switch to, because each pair reads the same fields.
        makedelta()
        ' An inverse code matches pixels unlike the reference. When the start colour is itself
        ' like the reference, the inverse test fails on it and the code switches to its forward
        ' partner, so pixels like the reference are traced instead. Example: code 6, reference
        ' (100, 100, 100), tolerance 20 gives ranges 49..151 per channel. A start colour (120, 90,
        ' 110) lies inside, compar returns 0, and mode becomes 3.
        If compar(testcolor) = 0 Then
            ' Each inverse code maps to the forward code that reads the same clickcolor fields and
            ' the same makedelta ranges, so nothing is recomputed. Forward codes are not listed
            ' and keep their value.
            Select Case mode
                Case 2
                    mode = 0
                Case 5
                    mode = 1
                Case 6
                    mode = 3
                Case 7
                    mode = 4
                Case 14
                    mode = 8
                Case 15
                    mode = 9
                Case 16
                    mode = 10
                Case 17
                    mode = 11
                Case 18
                    mode = 12
                Case 19
                    mode = 13
                Case 26
                    mode = 20
                Case 27
                    mode = 21
                Case 28
                    mode = 22
                Case 29
                    mode = 23
                Case 30
                    mode = 24
                Case 31
                    mode = 25
            End Select
        End If
        ' These are exclusive limits for comparison and comparpre, taken from the caller rather
        ' than from the picture itself.
        sclwidth = sclwidth1
        sclheight = sclheight1
        ' Model is fresh and zeroed on every call, so visited marks never carry over from an
        ' earlier selection. They do carry over between candidates within this call, so a later
        ' trace ends where it meets a point an earlier trace marked. Indices run 0..sclwidth and
        ' 0..sclheight.
        ReDim Model(sclwidth, sclheight)
        ' candidates keeps one spare slot at the end. Entries 0 to UBound-1 are filled, which is why
        ' the loop below stops one short.
        ReDim candidates(0)
        ' The click point, which searchpath tests each traced outline against.
        xorigin = x
        yorigin = y
        Dim tempx, tempy As Integer

        tempx = x
        tempy = y
        ' Walks up the clicked column from row y down to -1, so candidates are stored nearest to
        ' the click first. tempx may drift sideways as the scan follows neighbouring columns.
        For tempy = tempy To -1 Step -1
            ' Row -1 is outside the picture, so scancolor is empty there and that row never yields
            ' a candidate.
            If tempy < 0 Then
                col = Color.Empty
            Else
                col = ColorTranslator.FromOle(GetPixel(hdc, tempx, tempy))
            End If
            convertcolor(scancolor, col)
            ' Row 0 has nothing above it, so testcolor is empty and never matches, and a matching
            ' pixel in row 0 counts as a top edge.
            If tempy < 1 Then
                col = Color.Empty
            Else
                col = ColorTranslator.FromOle(GetPixel(hdc, tempx, tempy - 1))
            End If
            convertcolor(testcolor, col)
            ' A candidate is a matching pixel whose upper neighbour does not match, that is, the
            ' top of a run of matching pixels in this column.
            If compar(scancolor) = 1 And compar(testcolor) = 0 Then
                ' Before recording a candidate, the scan checks for a neighbouring column where
                ' both this row and the row above match, trying right first and then left. If one
                ' is found, it moves there and keeps going up without recording. Example: click at
                ' (10, 50); (10, 30) matches and (10, 29) does not. If (11, 29) and (11, 30) both
                ' match, tempx becomes 11 and row 29 is checked in column 11.
                If comparpre(tempx + 1, tempy) = 1 Then
                    tempx = tempx + 1
                    GoTo nextrow
                End If
                If comparpre(tempx - 1, tempy) = 1 Then
                    tempx = tempx - 1
                    GoTo nextrow
                End If
                candidates(UBound(candidates)).x = tempx
                candidates(UBound(candidates)).y = tempy
                ReDim Preserve candidates(UBound(candidates) + 1)
            End If
nextrow:
        Next tempy
        Dim found As Integer
        ' Candidates are tried in scan order, and the loop stops at the first whose outline
        ' encloses the click. With no candidates the body never runs and found stays 0.
        For i = 0 To UBound(candidates) - 1
            found = searchpath(candidates(i).x, candidates(i).y)
            If found > 0 Then Exit For
        Next i
        If found > 0 Then
            Dim lastindex As Integer
            ' lastindex is one less than the number of points. It is also the return value and the
            ' highest index resultX and resultY can read.
            lastindex = UBound(outlinepoints)
            ' Every point is copied. The step cap in searchpath keeps lastindex within the 90000
            ' bound of out.
            For i = 0 To lastindex
                out(0, i) = outlinepoints(i).x
                out(1, i) = outlinepoints(i).y
            Next i
            selectbymode = lastindex
        Else
            selectbymode = -1
        End If
        Finally
            g.ReleaseHdc(hdc)
        End Try
    End Function

    ''' <summary>
    ''' Points of the most recent trace. The last point is the one where the trace met a visited
    ''' point, or the 90001st point when the cap stopped it.
    ''' </summary>
    Private outlinepoints() As Point
    Private output() As POINTAPI
    ''' <summary>
    ''' One point type per outline point, built in searchpath for the GraphicsPath.
    ''' </summary>
    Dim regionTypes() As Byte
    Private xorigin, yorigin As Integer
    Private fPic11hDC As Bitmap
    ''' <summary>
    ''' Traces an outline from a top-edge pixel and returns 1 if the traced path contains the click
    ''' point (xorigin, yorigin), else 0. outlinepoints keeps the points either way, but
    ''' selectbymode copies them only on 1.
    ''' </summary>
    Private Function searchpath(ByVal x As Integer, ByVal y As Integer) As Integer
        ' The start point is entry 0, and each step appends one more.
        ReDim outlinepoints(0)
        outlinepoints(0).x = x
        outlinepoints(0).y = y
        Dim enclosed As Boolean
        Dim i As Long
        Dim direction As Short
        Dim counter As Integer
        ' The trace starts as if its last move was to the right, which suits a start pixel whose
        ' upper neighbour does not match.
        direction = 8
        ' -10 marks a visited point. Model starts at 0 everywhere, so any other value means the
        ' point has not been visited yet.
        Model(x, y) = -10
        counter = 0
        ' Each pass makes one move and records the new point. The loop ends on a revisit or at the
        ' cap.
        Do
            direction = analysis(direction, x, y)
            ' Move codes, with y growing downward: 1 down-right, 2 down, 3 down-left, 4 left, 5
            ' up-left, 6 up, 7 up-right, 8 right.
            Select Case direction
                Case 1 : x = x + 1 : y = y + 1
                Case 2 : y = y + 1
                Case 3 : x = x - 1 : y = y + 1
                Case 4 : x = x - 1
                Case 5 : x = x - 1 : y = y - 1
                Case 6 : y = y - 1
                Case 7 : x = x + 1 : y = y - 1
                Case 8 : x = x + 1
            End Select
            ReDim Preserve outlinepoints(UBound(outlinepoints) + 1)
            outlinepoints(UBound(outlinepoints)).x = x
            outlinepoints(UBound(outlinepoints)).y = y

            ' The point is appended before this check, so a trace ends with a repeat of the marked
            ' point it met. Meeting any marked point ends the trace, including one marked by an
            ' earlier candidate.
            If Model(x, y) = -10 Then Exit Do
            Model(x, y) = -10
            counter = counter + 1
            ' Caps the trace at 90000 steps. That gives at most 90001 points, indices 0 to 90000,
            ' which fits out.
            If counter >= 90000 Then Exit Do
        Loop

        Dim lastindex As Integer
        lastindex = UBound(outlinepoints)
        ' regionTypes gets the same length as outlinepoints, which the GraphicsPath constructor
        ' below needs.
        ReDim regionTypes(lastindex)


        For i = 0 To lastindex
            ' PathPointType.Line joins every point to the previous one by a straight line, so the
            ' path is a polygon through the traced points.
            regionTypes(i) = System.Drawing.Drawing2D.PathPointType.Line
        Next i
        Dim grPath As New System.Drawing.Drawing2D.GraphicsPath(outlinepoints, regionTypes)
        Dim rgn As New System.Drawing.Region(grPath)
        ' The Region uses the path's fill mode, which GraphicsPath sets to alternate by default.
        ' Where the outline crosses itself, a part covered twice therefore counts as outside.
        enclosed = rgn.IsVisible(xorigin, yorigin)
        ' Both objects hold GDI+ resources and are released at once, since only the Boolean is
        ' kept.
        rgn.Dispose()
        grPath.Dispose()
        Return IIf(enclosed, 1, 0)
    End Function

    ''' <summary>
    ''' Returns the next move code, 1 to 8 as in searchpath, for a trace standing at (x, y) whose
    ''' last move was Direction. Each case probes a fixed set of nearby positions with comparison,
    ''' where 1 means the position belongs to the area. The first branch whose pattern fits decides
    ''' the move, so a different probe order changes the outline that is traced.
    ''' </summary>
    Private Function analysis(ByVal Direction As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Select Case Direction
            Case 1
                If comparison(x, y) = 1 Then
                    If comparison(x, y - 1) = 1 Then
                        Return 6
                    ElseIf comparison(x + 1, y - 1) = 1 Then
                        If comparison(x + 1, y) = 1 Then
                            Return 8
                        Else
                            Return 7
                        End If
                    Else
                        Return 8
                    End If
                Else
                    If comparison(x - 1, y + 1) = 1 Then
                        Return 2
                    ElseIf comparison(x, y + 1) = 1 Then
                        Return 1
                    Else
                        Return 2
                    End If
                End If
            ' After a move down, it probes (x, y) and then (x-1, y). The first that matches picks
            ' a move to the right or downward; otherwise the trace moves left (4).
            Case 2
                If comparison(x, y) = 1 Then
                    If comparison(x + 1, y) = 1 Then
                        Return 8
                    ElseIf comparison(x + 1, y - 1) = 1 Then
                        Return 7
                    Else
                        Return 8
                    End If
                Else
                    If comparison(x - 1, y) = 1 Then
                        If comparison(x - 1, y + 1) = 1 Then
                            Return 2
                        ElseIf comparison(x, y + 1) = 1 Then
                            Return 1
                        Else
                            Return 2
                        End If
                    Else
                        If comparison(x - 1, y - 1) = 1 Then
                            Return 4
                        ElseIf comparison(x - 1, y) = 1 Then
                            Return 3
                        Else
                            Return 4
                        End If
                    End If
                End If
            Case 3
                If comparison(x, y) = 1 Then
                    Return 8
                Else
                    If comparison(x - 1, y) = 1 Then
                        If comparison(x - 1, y + 1) = 1 Then
                            Return 2
                        ElseIf comparison(x, y + 1) = 1 Then
                            Return 1
                        Else
                            Return 2
                        End If
                    Else
                        If comparison(x - 2, y - 1) = 1 Then
                            Return 4
                        ElseIf comparison(x - 2, y) = 1 Then
                            Return 3
                        Else
                            Return 4
                        End If
                    End If
                End If
            ' After a move left, it probes (x-1, y), then (x-1, y-1), then (x, y-2). The first
            ' that matches chooses between the downward, leftward and upward moves, with up (6) as
            ' the fallback.
            Case 4
                If comparison(x - 1, y) = 1 Then
                    If comparison(x - 1, y + 1) = 1 Then
                        Return 2
                    ElseIf comparison(x, y + 1) = 1 Then
                        Return 1
                    Else
                        Return 2
                    End If
                ElseIf comparison(x - 1, y - 1) = 1 Then
                    If comparison(x - 2, y - 1) = 1 Then
                        Return 4
                    ElseIf comparison(x - 2, y) = 1 Then
                        Return 3
                    Else
                        Return 4
                    End If
                ElseIf comparison(x, y - 2) = 1 Then
                    Return 6
                ElseIf comparison(x - 1, y - 2) = 1 Then
                    Return 5
                Else
                    Return 6
                End If
            Case 5
                If comparison(x - 1, y) = 1 Then
                    Return 2
                ElseIf comparison(x - 1, y - 1) = 1 Then
                    If comparison(x - 2, y - 1) = 1 Then
                        Return 4
                    ElseIf comparison(x - 2, y) = 1 Then
                        Return 3
                    Else
                        Return 4
                    End If
                ElseIf comparison(x, y - 2) = 1 Then
                    Return 6
                ElseIf comparison(x - 1, y - 2) = 1 Then
                    Return 5
                Else
                    Return 6
                End If
            ' After a move up, it tries to turn left via (x-1, y-1), then to keep going up via (x,
            ' y-1), then right via (x+1, y). The fallback is a move right (8).
            Case 6
                If comparison(x - 1, y - 1) = 1 Then
                    If comparison(x - 2, y - 1) = 1 Then
                        Return 4
                    ElseIf comparison(x - 2, y) = 1 Then
                        Return 3
                    Else
                        Return 4
                    End If
                ElseIf comparison(x, y - 1) = 1 Then
                    If comparison(x, y - 2) = 1 Then
                        Return 6
                    ElseIf comparison(x - 1, y - 2) = 1 Then
                        Return 5
                    Else
                        Return 6
                    End If
                ElseIf comparison(x + 1, y) = 1 Then
                    Return 8
                ElseIf comparison(x + 1, y - 1) = 1 Then
                    Return 7
                Else
                    Return 8
                End If
            Case 7
                If comparison(x - 1, y - 1) = 1 Then
                    Return 4
                ElseIf comparison(x, y - 1) = 1 Then
                    If comparison(x, y - 2) = 1 Then
                        Return 6
                    ElseIf comparison(x - 1, y - 2) = 1 Then
                        Return 5
                    Else
                        Return 6
                    End If
                ElseIf comparison(x + 1, y) = 1 Then
                    Return 8
                ElseIf comparison(x + 1, y - 1) = 1 Then
                    Return 7
                Else
                    Return 8
                End If
            ' Example at the start of a trace from (5, 20), where (5, 20) matches and (5, 19) does
            ' not. If (6, 20) matches, the move is 8 to (6, 20); otherwise, if (6, 19) matches, it
            ' is 7, up-right. If neither matches, it is still 8.
            Case 8
                If comparison(x, y) = 1 Then
                    If comparison(x, y - 1) = 0 Then
                        If comparison(x + 1, y) = 1 Then
                            Return 8
                        ElseIf comparison(x + 1, y - 1) = 1 Then
                            Return 7
                        Else
                            Return 8
                        End If
                    Else
                        If comparison(x, y - 2) = 1 Then
                            Return 6
                        ElseIf comparison(x - 1, y - 2) = 1 Then
                            Return 5
                        Else
                            Return 6
                        End If
                    End If
                Else
                    If comparison(x - 1, y + 1) = 1 Then
                        Return 2
                    ElseIf comparison(x, y + 1) = 1 Then
                        Return 1
                    Else
                        Return 2
                    End If
                End If
        End Select
    End Function
    ''' <summary>
    ''' Exclusive limits for comparison and comparpre, set on each selectbymode call.
    ''' </summary>
    Private sclwidth, sclheight As Integer
    ''' <summary>
    ''' Visited marks for searchpath: -10 for a visited point, 0 otherwise.
    ''' </summary>
    Private Model(,) As Integer
    ''' <summary>
    ''' Reads the pixel at (x, y) and returns compar's result for it. Positions at or past sclwidth
    ''' or sclheight return 0 without a pixel read, and negative positions go through compar as an
    ''' empty colour.
    ''' </summary>
    Private Function comparison(ByVal x As Integer, ByVal y As Integer) As Integer
        ' A fresh local on each call, so no field left over from another pixel can affect the
        ' comparison.
        Dim clickcolr As clickcolortype
        If x >= sclwidth Or y >= sclheight Then
            Return 0
        End If
        Dim col As Color
        If x < 0 Or y < 0 Then
            col = Color.Empty
        Else
            col = ColorTranslator.FromOle(GetPixel(hdc, x, y))
        End If

        convertcolor(clickcolr, col)
        Return compar(clickcolr)


    End Function

    ''' <summary>
    ''' Device context taken by selectbymode. comparison, comparpre and the scan read pixels through
    ''' it, so they can run only inside that call.
    ''' </summary>
    Private hdc As IntPtr
    ''' <summary>
    ''' Top-edge pixels found by the upward scan, nearest to the click first, each a start point for
    ''' searchpath.
    ''' </summary>
    Private candidates() As Point
    Private Rgbcolor As Integer
    ''' <summary>
    ''' The current comparison code, 0 to 31, read by convertcolor, compar and makedelta.
    ''' selectbymode may change it from an inverse to a forward code after testing the start colour.
    ''' </summary>
    Dim mode As Integer
    ''' <summary>
    ''' Scratch colours. testcolor holds the start colour and then the pixel above the scan
    ''' position, and scancolor holds the pixel at the scan position.
    ''' </summary>
    Dim testcolor, scancolor As clickcolortype
    ''' <summary>
    ''' Fills only the fields of clickcolr that the current mode compares, so mode must be set
    ''' before the call. Fields not filled keep whatever clickcolr held before.
    ''' </summary>
    Private Sub convertcolor(ByRef clickcolr As clickcolortype, ByRef pix As Color)
        Dim i As Integer
        ' An empty colour stands for a position outside the picture. -1000 is below every value a
        ' real colour produces here, which compar detects by sign.
        If pix.IsEmpty Then
            clickcolr.clickcol = -1000
            Exit Sub
        End If
        Select Case mode
            Case 0
                ' Codes 0 and 2 compare the packed value R + 256*G + 65536*B as a whole.
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)

            ' Codes 1 and 5 compare the sum R + G + B, from 0 to 765; for (10, 20, 30) it is 60.
            Case 1
                i = pix.R
                i = i + pix.G
                i = i + pix.B
                clickcolr.clickcol = i

            Case 2
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)

            ' Codes 3, 6 and 8 to 19 store only the channels their ranges test. clickcol gets the
            ' packed value so that compar's sign test sees a real colour.
            Case 3
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.rr = pix.R
                clickcolr.gg = pix.G
                clickcolr.bb = pix.B

            ' Codes 4, 7 and 20 to 31 use Color.GetHue in degrees and GetSaturation and
            ' GetBrightness from 0 to 1.
            Case 4
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.h = pix.GetHue
                clickcolr.s = pix.GetSaturation
                clickcolr.l = pix.GetBrightness

            Case 5
                i = pix.R
                i = i + pix.G
                i = i + pix.B
                clickcolr.clickcol = i


            Case 6
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.rr = pix.R
                clickcolr.gg = pix.G
                clickcolr.bb = pix.B


            Case 7
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.h = pix.GetHue
                clickcolr.s = pix.GetSaturation
                clickcolr.l = pix.GetBrightness

            Case 8
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.rr = pix.R
                clickcolr.gg = pix.G

            Case 9
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.rr = pix.R
                clickcolr.bb = pix.B

            Case 10
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.gg = pix.G
                clickcolr.bb = pix.B

            Case 11
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.rr = pix.R

            Case 12
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.gg = pix.G

            Case 13
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.bb = pix.B

            Case 14
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.rr = pix.R
                clickcolr.gg = pix.G

            Case 15
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.rr = pix.R
                clickcolr.bb = pix.B

            Case 16
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.gg = pix.G
                clickcolr.bb = pix.B

            Case 17
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.rr = pix.R

            Case 18
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.gg = pix.G

            Case 19
                clickcolr.clickcol = RGB(pix.R, pix.G, pix.B)
                clickcolr.bb = pix.B

            Case 20
                ' For codes 20 to 31, clickcol is set to 1 only so that compar's sign test treats
                ' the colour as real; its value is never compared.
                clickcolr.clickcol = 1
                clickcolr.h = pix.GetHue

            Case 21
                clickcolr.clickcol = 1
                clickcolr.s = pix.GetSaturation

            Case 22
                clickcolr.clickcol = 1
                clickcolr.l = pix.GetBrightness

            Case 23
                clickcolr.clickcol = 1
                clickcolr.h = pix.GetHue
                clickcolr.s = pix.GetSaturation

            Case 24
                clickcolr.clickcol = 1
                clickcolr.h = pix.GetHue
                clickcolr.l = pix.GetBrightness

            Case 25
                clickcolr.clickcol = 1
                clickcolr.s = pix.GetSaturation
                clickcolr.l = pix.GetBrightness

            Case 26
                clickcolr.clickcol = 1
                clickcolr.h = pix.GetHue

            Case 27
                clickcolr.clickcol = 1
                clickcolr.s = pix.GetSaturation

            Case 28
                clickcolr.clickcol = 1
                clickcolr.l = pix.GetBrightness

            Case 29
                clickcolr.clickcol = 1

                clickcolr.h = pix.GetHue
                clickcolr.s = pix.GetSaturation

            Case 30
                clickcolr.clickcol = 1
                clickcolr.h = pix.GetHue

                clickcolr.l = pix.GetBrightness

            Case 31
                clickcolr.clickcol = 1
                clickcolr.s = pix.GetSaturation
                clickcolr.l = pix.GetBrightness

        End Select

    End Sub

    ''' <summary>
    ''' Returns 1 when argum belongs to the area under the current mode and clickcolor, and 0
    ''' otherwise. Codes 1, 3, 4, 8 to 13 and 20 to 25 match inside the tolerance ranges, while
    ''' codes 5, 6, 7, 14 to 19 and 26 to 31 match outside them. Code 0 matches the exact reference
    ''' colour, and code 2 matches any other colour.
    ''' </summary>
    Private Function compar(ByRef argum As clickcolortype) As Integer
        Dim arg1, arg2 As Integer
        arg1 = Math.Sign(argum.clickcol)
        arg2 = Math.Sign(clickcolor.clickcol)
        ' convertcolor gives an empty colour -1000, and every other result is 0 or more. A negative
        ' value on either side matches only when both are negative. The reference is always built
        ' from a real colour, so positions outside the picture never match, and the picture edges
        ' act as a border.
        If arg1 < 0 Or arg2 < 0 Then
            If arg1 * arg2 > 0 Then
                compar = 1
            Else
                compar = 0
            End If
            Exit Function
        End If
        Select Case mode
            Case 0
                If argum.clickcol = clickcolor.clickcol Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 1
                ' Example: a reference sum of 300 with tolerance 20 gives clickcoldelta 60, so
                ' sums 240 to 360 match. A black reference gives a delta of 0, and only a sum of 0
                ' matches.
                If Math.Abs(argum.clickcol - clickcolor.clickcol) <= clickcoldelta Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 2
                ' For a real colour clickcol is 0 or more, never -1. The IIf therefore gives 1
                ' when the colours differ and 0 when they are equal.
                If argum.clickcol <> clickcolor.clickcol Then
                    compar = IIf(argum.clickcol = -1, 0, 1)
                Else
                    compar = IIf(argum.clickcol = -1, 1, 0)
                End If

            Case 3
                If argum.rr >= rrmin And argum.rr <= rrmax And argum.gg >= ggmin And argum.gg <= ggmax And argum.bb >= bbmin And argum.bb <= bbmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 4
                If argum.h >= hmin And argum.h <= hmax And argum.s >= smin And argum.s <= smax And argum.l >= lmin And argum.l <= lmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 5
                If Math.Abs(argum.clickcol - clickcolor.clickcol) <= clickcoldelta Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 6
                If argum.rr >= rrmin And argum.rr <= rrmax And argum.gg >= ggmin And argum.gg <= ggmax And argum.bb >= bbmin And argum.bb <= bbmax Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 7
                If argum.h >= hmin And argum.h <= hmax And argum.s >= smin And argum.s <= smax And argum.l >= lmin And argum.l <= lmax Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 8
                If argum.rr >= rrmin And argum.rr <= rrmax And argum.gg >= ggmin And argum.gg <= ggmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 9
                If argum.rr >= rrmin And argum.rr <= rrmax And argum.bb >= bbmin And argum.bb <= bbmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 10
                If argum.gg >= ggmin And argum.gg <= ggmax And argum.bb >= bbmin And argum.bb <= bbmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 11
                If argum.rr >= rrmin And argum.rr <= rrmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 12
                If argum.gg >= ggmin And argum.gg <= ggmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 13
                If argum.bb >= bbmin And argum.bb <= bbmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 14
                If argum.rr >= rrmin And argum.rr <= rrmax And argum.gg >= ggmin And argum.gg <= ggmax Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 15
                If argum.rr >= rrmin And argum.rr <= rrmax And argum.bb >= bbmin And argum.bb <= bbmax Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 16
                If argum.gg >= ggmin And argum.gg <= ggmax And argum.bb >= bbmin And argum.bb <= bbmax Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 17
                If argum.rr >= rrmin And argum.rr <= rrmax Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 18
                If argum.gg >= ggmin And argum.gg <= ggmax Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 19
                If argum.bb >= bbmin And argum.bb <= bbmax Then
                    compar = IIf(argum.clickcol = -1, 1, 0)
                Else
                    compar = IIf(argum.clickcol = -1, 0, 1)
                End If

            Case 20
                If argum.h >= hmin And argum.h <= hmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 21
                If argum.s >= smin And argum.s <= smax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 22
                If argum.l >= lmin And argum.l <= lmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 23
                If argum.h >= hmin And argum.h <= hmax And argum.s >= smin And argum.s <= smax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 24
                If argum.h >= hmin And argum.h <= hmax And argum.l >= lmin And argum.l <= lmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            Case 25
                If argum.s >= smin And argum.s <= smax And argum.l >= lmin And argum.l <= lmax Then
                    compar = 1
                Else
                    compar = 0
                End If

            ' Codes 26 to 31 return the inverse directly: inside the ranges gives 0, outside gives
            ' 1.
            Case 26
                If argum.h >= hmin And argum.h <= hmax Then
                    compar = 0
                Else
                    compar = 1
                End If

            Case 27
                If argum.s >= smin And argum.s <= smax Then
                    compar = 0
                Else
                    compar = 1
                End If

            Case 28
                If argum.l >= lmin And argum.l <= lmax Then
                    compar = 0
                Else
                    compar = 1
                End If

            Case 29
                If argum.h >= hmin And argum.h <= hmax And argum.s >= smin And argum.s <= smax Then
                    compar = 0
                Else
                    compar = 1
                End If

            Case 30
                If argum.h >= hmin And argum.h <= hmax And argum.l >= lmin And argum.l <= lmax Then
                    compar = 0
                Else
                    compar = 1
                End If

            Case 31
                If argum.s >= smin And argum.s <= smax And argum.l >= lmin And argum.l <= lmax Then
                    compar = 0
                Else
                    compar = 1
                End If


        End Select


    End Function

    ''' <summary>
    ''' Builds the tolerance ranges around clickcolor for the current mode, setting only the fields
    ''' that mode's compar branch reads. clickcolor and the deltas must be set first, as
    ''' selectbymode does. Codes 0 and 2 get no ranges because they compare exact values.
    ''' </summary>
    Private Sub makedelta()
        Select Case mode
            Case 1
                ' The delta is relative to the reference sum: 300 with tolerance 20 gives 60.
                clickcoldelta = clickcolor.clickcol * percentdelta
            Case 3
                ' Each bound is clamped to 0..255. With rgbdelta 51, a channel of 30 gives 0..81
                ' and one of 240 gives 189..255.
                rrmin = clickcolor.rr - rgbdelta
                If rrmin < 0 Then rrmin = 0
                rrmax = clickcolor.rr + rgbdelta
                If rrmax > 255 Then rrmax = 255
                ggmin = clickcolor.gg - rgbdelta
                If ggmin < 0 Then ggmin = 0
                ggmax = clickcolor.gg + rgbdelta
                If ggmax > 255 Then ggmax = 255
                bbmin = clickcolor.bb - rgbdelta
                If bbmin < 0 Then bbmin = 0
                bbmax = clickcolor.bb + rgbdelta
                If bbmax > 255 Then bbmax = 255
            Case 4
                ' Hue is clamped to 0..360, not wrapped. With hdelta 72, a hue of 20 gives 0..92
                ' and one of 330 gives 258..360, so the two ends of the hue circle do not join.
                hmin = clickcolor.h - hdelta
                hmax = clickcolor.h + hdelta
                If hmin < 0 Then hmin = 0
                If hmax > 360 Then hmax = 360
                ' With sdelta 0.2, a saturation of 0.9 gives 0.7..1.
                smin = clickcolor.s - sdelta
                smax = clickcolor.s + sdelta
                If smin < 0 Then smin = 0
                If smax > 1 Then smax = 1
                lmin = clickcolor.l - ldelta
                lmax = clickcolor.l + ldelta
                If lmin < 0 Then lmin = 0
                If lmax > 1 Then lmax = 1
            Case 5
                clickcoldelta = clickcolor.clickcol * percentdelta
            Case 6
                rrmin = clickcolor.rr - rgbdelta
                If rrmin < 0 Then rrmin = 0
                rrmax = clickcolor.rr + rgbdelta
                If rrmax > 255 Then rrmax = 255
                ggmin = clickcolor.gg - rgbdelta
                If ggmin < 0 Then ggmin = 0
                ggmax = clickcolor.gg + rgbdelta
                If ggmax > 255 Then ggmax = 255
                bbmin = clickcolor.bb - rgbdelta
                If bbmin < 0 Then bbmin = 0
                bbmax = clickcolor.bb + rgbdelta
                If bbmax > 255 Then bbmax = 255
            Case 7
                hmin = clickcolor.h - hdelta
                hmax = clickcolor.h + hdelta
                If hmin < 0 Then hmin = 0
                If hmax > 360 Then hmax = 360
                smin = clickcolor.s - sdelta
                smax = clickcolor.s + sdelta
                If smin < 0 Then smin = 0
                If smax > 1 Then smax = 1
                lmin = clickcolor.l - ldelta
                lmax = clickcolor.l + ldelta
                If lmin < 0 Then lmin = 0
                If lmax > 1 Then lmax = 1
            Case 8
                rrmin = clickcolor.rr - rgbdelta
                If rrmin < 0 Then rrmin = 0
                rrmax = clickcolor.rr + rgbdelta
                If rrmax > 255 Then rrmax = 255
                ggmin = clickcolor.gg - rgbdelta
                If ggmin < 0 Then ggmin = 0
                ggmax = clickcolor.gg + rgbdelta
                If ggmax > 255 Then ggmax = 255
            Case 9
                rrmin = clickcolor.rr - rgbdelta
                If rrmin < 0 Then rrmin = 0
                rrmax = clickcolor.rr + rgbdelta
                If rrmax > 255 Then rrmax = 255
                bbmin = clickcolor.bb - rgbdelta
                If bbmin < 0 Then bbmin = 0
                bbmax = clickcolor.bb + rgbdelta
                If bbmax > 255 Then bbmax = 255
            Case 10
                ggmin = clickcolor.gg - rgbdelta
                If ggmin < 0 Then ggmin = 0
                ggmax = clickcolor.gg + rgbdelta
                If ggmax > 255 Then ggmax = 255
                bbmin = clickcolor.bb - rgbdelta
                If bbmin < 0 Then bbmin = 0
                bbmax = clickcolor.bb + rgbdelta
                If bbmax > 255 Then bbmax = 255
            Case 11
                rrmin = clickcolor.rr - rgbdelta
                If rrmin < 0 Then rrmin = 0
                rrmax = clickcolor.rr + rgbdelta
                If rrmax > 255 Then rrmax = 255
            Case 12
                ggmin = clickcolor.gg - rgbdelta
                If ggmin < 0 Then ggmin = 0
                ggmax = clickcolor.gg + rgbdelta
                If ggmax > 255 Then ggmax = 255
            Case 13
                bbmin = clickcolor.bb - rgbdelta
                If bbmin < 0 Then bbmin = 0
                bbmax = clickcolor.bb + rgbdelta
                If bbmax > 255 Then bbmax = 255
            Case 14
                rrmin = clickcolor.rr - rgbdelta
                If rrmin < 0 Then rrmin = 0
                rrmax = clickcolor.rr + rgbdelta
                If rrmax > 255 Then rrmax = 255
                ggmin = clickcolor.gg - rgbdelta
                If ggmin < 0 Then ggmin = 0
                ggmax = clickcolor.gg + rgbdelta
                If ggmax > 255 Then ggmax = 255
            Case 15
                rrmin = clickcolor.rr - rgbdelta
                If rrmin < 0 Then rrmin = 0
                rrmax = clickcolor.rr + rgbdelta
                If rrmax > 255 Then rrmax = 255
                bbmin = clickcolor.bb - rgbdelta
                If bbmin < 0 Then bbmin = 0
                bbmax = clickcolor.bb + rgbdelta
                If bbmax > 255 Then bbmax = 255
            Case 16
                ggmin = clickcolor.gg - rgbdelta
                If ggmin < 0 Then ggmin = 0
                ggmax = clickcolor.gg + rgbdelta
                If ggmax > 255 Then ggmax = 255
                bbmin = clickcolor.bb - rgbdelta
                If bbmin < 0 Then bbmin = 0
                bbmax = clickcolor.bb + rgbdelta
                If bbmax > 255 Then bbmax = 255
            Case 17
                rrmin = clickcolor.rr - rgbdelta
                If rrmin < 0 Then rrmin = 0
                rrmax = clickcolor.rr + rgbdelta
                If rrmax > 255 Then rrmax = 255
            Case 18
                ggmin = clickcolor.gg - rgbdelta
                If ggmin < 0 Then ggmin = 0
                ggmax = clickcolor.gg + rgbdelta
                If ggmax > 255 Then ggmax = 255
            Case 19
                bbmin = clickcolor.bb - rgbdelta
                If bbmin < 0 Then bbmin = 0
                bbmax = clickcolor.bb + rgbdelta
                If bbmax > 255 Then bbmax = 255
            Case 20
                hmin = clickcolor.h - hdelta
                hmax = clickcolor.h + hdelta
                If hmin < 0 Then hmin = 0
                If hmax > 360 Then hmax = 360
            Case 21
                smin = clickcolor.s - sdelta
                smax = clickcolor.s + sdelta
                If smin < 0 Then smin = 0
                If smax > 1 Then smax = 1
            Case 22
                lmin = clickcolor.l - ldelta
                lmax = clickcolor.l + ldelta
                If lmin < 0 Then lmin = 0
                If lmax > 1 Then lmax = 1
            Case 23
                hmin = clickcolor.h - hdelta
                hmax = clickcolor.h + hdelta
                If hmin < 0 Then hmin = 0
                If hmax > 360 Then hmax = 360
                smin = clickcolor.s - sdelta
                smax = clickcolor.s + sdelta
                If smin < 0 Then smin = 0
                If smax > 1 Then smax = 1
            Case 24
                hmin = clickcolor.h - hdelta
                hmax = clickcolor.h + hdelta
                If hmin < 0 Then hmin = 0
                If hmax > 360 Then hmax = 360
                lmin = clickcolor.l - ldelta
                lmax = clickcolor.l + ldelta
                If lmin < 0 Then lmin = 0
                If lmax > 1 Then lmax = 1
            Case 25
                smin = clickcolor.s - sdelta
                smax = clickcolor.s + sdelta
                If smin < 0 Then smin = 0
                If smax > 1 Then smax = 1
                lmin = clickcolor.l - ldelta
                lmax = clickcolor.l + ldelta
                If lmin < 0 Then lmin = 0
                If lmax > 1 Then lmax = 1
                If lmax > 1 Then lmax = 1
            Case 26
                hmin = clickcolor.h - hdelta
                hmax = clickcolor.h + hdelta
                If hmin < 0 Then hmin = 0
                If hmax > 360 Then hmax = 360
            Case 27
                smin = clickcolor.s - sdelta
                smax = clickcolor.s + sdelta
                If smin < 0 Then smin = 0
                If smax > 1 Then smax = 1
            Case 28
                lmin = clickcolor.l - ldelta
                lmax = clickcolor.l + ldelta
                If lmin < 0 Then lmin = 0
                If lmax > 1 Then lmax = 1
            Case 29
                hmin = clickcolor.h - hdelta
                hmax = clickcolor.h + hdelta
                If hmin < 0 Then hmin = 0
                If hmax > 360 Then hmax = 360
                smin = clickcolor.s - sdelta
                smax = clickcolor.s + sdelta
                If smin < 0 Then smin = 0
                If smax > 1 Then smax = 1
            Case 30
                hmin = clickcolor.h - hdelta
                hmax = clickcolor.h + hdelta
                If hmin < 0 Then hmin = 0
                If hmax > 360 Then hmax = 360
                lmin = clickcolor.l - ldelta
                lmax = clickcolor.l + ldelta
                If lmin < 0 Then lmin = 0
                If lmax > 1 Then lmax = 1
            Case 31
                smin = clickcolor.s - sdelta
                smax = clickcolor.s + sdelta
                If smin < 0 Then smin = 0
                If smax > 1 Then smax = 1
                lmin = clickcolor.l - ldelta
                lmax = clickcolor.l + ldelta
                If lmin < 0 Then lmin = 0
                If lmax > 1 Then lmax = 1
        End Select


    End Sub

    ''' <summary>
    ''' One colour in the form the current mode compares; which fields carry meaning depends on
    ''' mode.
    ''' </summary>
    Private Structure clickcolortype
        ''' <summary>
        ''' Sign marker for compar: -1000 for an empty colour, otherwise 0 or more (the packed RGB
        ''' value, the channel sum, or 1).
        ''' </summary>
        Dim clickcol As Integer
        ''' <summary>
        ''' Channel values from 0 to 255.
        ''' </summary>
        Dim rr, gg, bb As Integer
        ''' <summary>
        ''' Hue in degrees from 0 to 360, saturation and lightness from 0 to 1.
        ''' </summary>
        Dim h, s, l As Double
    End Structure
    ''' <summary>
    ''' Turns the options into one code from 0 to 31 for selectbymode. BorderMode 0 gives exact
    ''' match (0), 1 gives the forward tolerance codes, 2 gives exact inverse (2), and any other
    ''' value gives the inverse tolerance codes. Brightness takes precedence over intensity, and
    ''' intensity over hue.
    ''' </summary>
    Private Function selectbyoptions(ByRef g As Graphics, ByVal sclwidth1 As Integer, ByVal sclheight1 As Integer, ByVal BorderMode As Integer, ByVal tolerance As Integer, ByVal x As Integer, ByVal y As Integer, ByVal Brightness As Integer, ByVal Intensity As Integer, ByVal Hue As Integer, ByVal rcomp As Integer, ByVal gcomp As Integer, ByVal bcomp As Integer, ByVal BackColor As Color) As Integer
        Dim initcolor As Color
        Dim modecode As Integer
        ' With BorderMode 1 the start colour given to selectbymode is BackColor as well. Otherwise
        ' it is Color.Empty, and selectbymode reads the clicked pixel.
        If BorderMode = 1 Then
            initcolor = BackColor
        Else
            initcolor = Color.Empty
        End If
        ' This clearing happens only for BorderMode 1 and 3. The ElseIf chains below give the same
        ' precedence in every mode on their own.
        If BorderMode = 1 Or BorderMode = 3 Then
            If Brightness = 1 Then
                Intensity = 0
                Hue = 0
            ElseIf Intensity = 1 Then
                Hue = 0
            End If
        End If
        If BorderMode = 0 Or BorderMode = 1 Then
            If BorderMode = 0 Then
                modecode = 0
            ElseIf Brightness = 1 Then
                modecode = 1
            ElseIf Intensity = 1 Then
                ' rcomp, gcomp and bcomp choose the channels to test, each 1 or 0. Any combination
                ' not listed, such as all three 0 or another value, leaves modecode at 0, which is
                ' exact match.
                If rcomp = 1 And gcomp = 1 And bcomp = 1 Then
                    modecode = 3
                ElseIf rcomp = 1 And gcomp = 1 And bcomp = 0 Then
                    modecode = 8
                ElseIf rcomp = 1 And gcomp = 0 And bcomp = 1 Then
                    modecode = 9
                ElseIf rcomp = 0 And gcomp = 1 And bcomp = 1 Then
                    modecode = 10
                ElseIf rcomp = 1 And gcomp = 0 And bcomp = 0 Then
                    modecode = 11
                ElseIf rcomp = 0 And gcomp = 1 And bcomp = 0 Then
                    modecode = 12
                ElseIf rcomp = 0 And gcomp = 0 And bcomp = 1 Then
                    modecode = 13
                End If
            ElseIf Hue = 1 Then
                ' Here rcomp stands for hue, gcomp for saturation and bcomp for lightness. Code 20
                ' tests hue only, and code 24 tests hue and lightness.
                If rcomp = 1 And gcomp = 1 And bcomp = 1 Then
                    modecode = 4
                ElseIf rcomp = 1 And gcomp = 1 And bcomp = 0 Then
                    modecode = 23
                ElseIf rcomp = 1 And gcomp = 0 And bcomp = 1 Then
                    modecode = 24
                ElseIf rcomp = 0 And gcomp = 1 And bcomp = 1 Then
                    modecode = 25
                ElseIf rcomp = 1 And gcomp = 0 And bcomp = 0 Then
                    modecode = 20
                ElseIf rcomp = 0 And gcomp = 1 And bcomp = 0 Then
                    modecode = 21
                ElseIf rcomp = 0 And gcomp = 0 And bcomp = 1 Then
                    modecode = 22
                End If
            End If
        ElseIf BorderMode = 2 Then
            ' Exact inverse: every colour other than the reference belongs to the area, unless
            ' selectbymode switches to 0 because the start colour equals the reference.
            modecode = 2
        ElseIf Brightness = 1 Then
            modecode = 5
        ElseIf Intensity = 1 Then
            If rcomp = 1 And gcomp = 1 And bcomp = 1 Then
                modecode = 6
            ElseIf rcomp = 1 And gcomp = 1 And bcomp = 0 Then
                modecode = 14
            ElseIf rcomp = 1 And gcomp = 0 And bcomp = 1 Then
                modecode = 15
            ElseIf rcomp = 0 And gcomp = 1 And bcomp = 1 Then
                modecode = 16
            ElseIf rcomp = 1 And gcomp = 0 And bcomp = 0 Then
                modecode = 17
            ElseIf rcomp = 0 And gcomp = 1 And bcomp = 0 Then
                modecode = 18
            ElseIf rcomp = 0 And gcomp = 0 And bcomp = 1 Then
                modecode = 19
            End If
        ElseIf Hue = 1 Then
            If rcomp = 1 And gcomp = 1 And bcomp = 1 Then
                modecode = 7
            ElseIf rcomp = 1 And gcomp = 1 And bcomp = 0 Then
                modecode = 29
            ElseIf rcomp = 1 And gcomp = 0 And bcomp = 1 Then
                modecode = 30
            ElseIf rcomp = 0 And gcomp = 1 And bcomp = 1 Then
                modecode = 31
            ElseIf rcomp = 1 And gcomp = 0 And bcomp = 0 Then
                modecode = 26
            ElseIf rcomp = 0 And gcomp = 1 And bcomp = 0 Then
                modecode = 27
            ElseIf rcomp = 0 And gcomp = 0 And bcomp = 1 Then
                modecode = 28
            End If
        End If


        ' BackColor is a ByVal parameter here, so when selectbymode writes the clicked colour into
        ' pixarg, the caller's value stays unchanged.
        selectbyoptions = selectbymode(g, sclwidth1, sclheight1, x, y, modecode, BackColor, tolerance, initcolor)

    End Function

    ''' <summary>
    ''' Returns 1 when the pixel at (bordfirstx, i) and the one above it both match. The upward scan
    ''' uses this to see whether a neighbouring column continues past the row where its own column
    ''' stopped. Columns outside 0..sclwidth-1 return 0.
    ''' </summary>
    Private Function comparpre(ByVal bordfirstx As Integer, ByVal i As Integer) As Integer
        Dim col As Color
        Dim res1, res2 As Integer
        Dim c1, c2 As clickcolortype
        comparpre = 0
        If bordfirstx >= sclwidth Or bordfirstx < 0 Then Exit Function
        ' Row 0 has no pixel above it and row -1 has none at all. Both read as empty colours, so
        ' at the top of the picture the result is 0.
        If i < 1 Then
            col = Color.Empty
        Else
            col = ColorTranslator.FromOle(GetPixel(hdc, bordfirstx, i - 1))
        End If
        convertcolor(c1, col)
        res1 = compar(c1)
        If i < 0 Then
            col = Color.Empty
        Else
            col = ColorTranslator.FromOle(GetPixel(hdc, bordfirstx, i))
        End If
        convertcolor(c2, col)
        res2 = compar(c2)
        If res1 = 1 And res2 = 1 Then comparpre = 1

    End Function
End Class
