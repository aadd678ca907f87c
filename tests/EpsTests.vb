' The EPS output, with its pens, brushes and paths: with EPSFileName set, the drawing is also
' written as PostScript.
Public Class EpsTests
    ''' <summary>
    ''' A new temporary file is set as EPSFileName before StartDraw, the draw action runs, and
    ''' EndDraw finishes the file before it is read. The host's client area is 200 by 100 and X
    ''' spans 0 to 10. With the default y1 = 0 and y2 = 10, the point (x, y) is written as (20x, 100
    ''' − 10y), so (1, 1) becomes "20 90".
    ''' </summary>
    Private Shared Function Eps(ByVal h As Host, ByVal draw As Action(Of EmfBoxControl.EmfBox),
                                Optional ByVal y1 As Single = 0, Optional ByVal y2 As Single = 10) As String()
        Dim p As String = h.TempFile(".eps")
        h.Box.EPSFileName = p
        h.Box.StartDraw(0, y1, 10, y2)
        draw(h.Box)
        h.Box.EndDraw()
        Return File.ReadAllLines(p)
    End Function

    <Fact>
    Public Sub DrawingIsWrittenAsEps()
        Using h As New Host()
            Dim lines = Eps(h, Sub(b)
                                   b.ForeColor = Color.Red
                                   b.DrawWidth = 2
                                   b.DrawStyle = EmfBoxControl.EmfBox.DrawStyleConstants.Dot
                                   b.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
                                   b.FillColor = Color.Blue
                                   b.DrawRectangle(1, 1, 2, 2)
                                   b.DrawEllipse(2, 2, 4, 4)
                                   b.DrawText(1, 1, "a(b)\c")
                                   b.DrawLine(0, 0, 10, 10)
                               End Sub)
            Assert.Equal("%!PS-Adobe-3.0 EPSF-3.0", lines(0))
            ' The bounding box is the host box's 200 by 100 client area.
            Assert.Equal("%%BoundingBox: 0 0 200 100", lines(1))
            ' DrawWidth 2 is 2 × 72 / 96 = 1.5 points. Red is written as "1 0 0", the Dot style as
            ' "[3 3]" and the blue fill as "0 0 1". The rectangle's corners (1, 1) and (2, 1)
            ' become 20 90 and 40 90. A Solid fill uses eofill, and the line's end (10, 10)
            ' becomes 200 0. The text's parentheses and backslash are escaped.
            For Each l As String In {"1.5 setlinewidth", "1 0 0 setrgbcolor", "[3 3] 0 setdash", "0 0 1 setrgbcolor",
                                     "20 90 moveto", "40 90 lineto", "eofill", "200 0 lineto", "(a\(b\)\\c) show"}
                Assert.Contains(l, lines)
            Next
            ' Exactly eight Bézier segments are expected across the whole output.
            Assert.Equal(8, lines.Count(Function(l) l.EndsWith(" curveto")))
            ' The last line drawn is the plain DrawLine, so the file ends with its stroke.
            Assert.Equal("stroke", lines.Last())
        End Using
    End Sub

    <Fact>
    Public Sub FontNamesFollowTheStyleAndTheEventChoosesThem()
        Using h As New Host()
            h.Box.FontName = "DejaVu Sans"
            h.Box.FontBold = True
            Dim lines = Eps(h, Sub(b) b.DrawText(1, 1, "x"))
            ' With no handler attached, bold DejaVu Sans is written as Times-Bold.
            Assert.Contains(lines, Function(l) l.StartsWith("/Times-Bold "))
            AddHandler h.Box.EPSFontChanged, Sub(name As String, ByRef list As String)
                                                  ' The list comes back ByRef as four names: regular,
                                                  ' bold, italic and bold italic. An empty list is
                                                  ' returned for any other font.
                                                  list = If(name = "DejaVu Sans", "Sans|SansB|SansI|SansBI", "")
                                              End Sub
            h.Box.FontItalic = True
            lines = Eps(h, Sub(b) b.DrawText(1, 1, "x"))
            ' Bold and italic together pick the fourth name in the handler's list.
            Assert.Contains(lines, Function(l) l.StartsWith("/SansBI "))
            h.Box.FontName = "DejaVu Serif"
            h.Box.FontBold = False
            lines = Eps(h, Sub(b) b.DrawText(1, 1, "x"))
            ' When the handler returns an empty list, the font's own name is written, followed by
            ' the style suffix.
            Assert.Contains(lines, Function(l) l.StartsWith("/DejaVu Serif-Italic "))
        End Using
    End Sub

    <Fact>
    Public Sub AlignedAndRotatedText()
        Using h As New Host()
            Dim lines = Eps(h, Sub(b)
                                   b.TextAlign = EmfBoxControl.EmfBox.TextAlignConstants.RightBottom
                                   ' The rotation is written as "30 rotate". Each alignment is
                                   ' written with its own show procedure: right for RightBottom,
                                   ' center for CenterBaseline.
                                   b.FontRotation = 30
                                   b.DrawText(5, 5, "r")
                                   b.TextAlign = EmfBoxControl.EmfBox.TextAlignConstants.CenterBaseline
                                   ' The tab is escaped as \t inside the PostScript string.
                                   b.DrawText(5, 5, "c" & vbTab)
                               End Sub)
            Assert.Contains("30 rotate", lines)
            Assert.Contains("(r) emfboxshowright", lines)
            Assert.Contains("(c\t) emfboxshowcenter", lines)
            Assert.Equal(2, lines.Where(Function(l) l.EndsWith(" rmoveto")).Count() + lines.Where(Function(l) l = "(c\t) emfboxshowcenter").Count())
        End Using
    End Sub

    <Fact>
    Public Sub PathsAreWrittenFromTheGdiPath()
        Using h As New Host()
            Dim lines = Eps(h, Sub(b)
                                   b.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
                                   b.BeginPath()
                                   b.DrawMoveTo(1, 1)
                                   b.DrawLineTo(5, 1)
                                   b.DrawLineTo(5, 5)
                                   b.CloseFigure()
                                   b.EndPath()
                                   b.FillPath()
                                   b.BeginPath()
                                   b.DrawEllipse(1, 1, 3, 3)
                                   b.EndPath()
                                   b.SelectClipPath(EmfBoxControl.EmfBox.RegionConstants.RegionCopy)
                                   b.SelectClipPath(EmfBoxControl.EmfBox.RegionConstants.RegionReset)
                               End Sub)
            ' The triangle (1, 1), (5, 1), (5, 5) becomes 20 90, 100 90 and 100 50. It is closed,
            ' and a gsave follows before the fill.
            Dim start As Integer = Array.IndexOf(lines, "20 90 moveto")
            Assert.True(start > 0, String.Join(vbLf, lines))
            Assert.Equal({"100 90 lineto", "100 50 lineto", "closepath", "gsave"}, lines.Skip(start + 1).Take(4).ToArray())
            Assert.Contains("eofill", lines)
            ' RegionCopy writes initclip and then eoclip after the ellipse path, whose curves come
            ' before it. RegionReset writes the file's last initclip.
            Dim clip As Integer = Array.IndexOf(lines, "initclip")
            Assert.True(lines.Take(clip).Count(Function(l) l.EndsWith("curveto")) >= 4)
            Assert.Equal("eoclip", lines(clip + 1))
            Assert.Equal("initclip", lines.Last())
        End Using
    End Sub

    <Fact>
    Public Sub PathsAndPathTextAreWhereTheFiguresAre()
        ' Under Y1 <> 0 the path's points are placed like those of a plain figure (20 10 moveto),
        ' and a round rectangle in a path keeps its four rounded corners.
        Using h As New Host()
            ' With y1 = 10 and y2 = 0, (x, y) is written as (20x, 10y), so (1, 1) becomes 20 10.
            ' This happens for both the plain rectangle and the one in the path. The round
            ' rectangle starts at 50 30, which is (2.5, 3): half a unit in from the right end of
            ' its top edge. Its four corners give the four curveto lines, and a closepath follows
            ' the last one.
            Dim lines = Eps(h, Sub(b)
                                   b.DrawRectangle(1, 1, 3, 3)
                                   b.BeginPath()
                                   b.DrawRectangle(1, 1, 3, 3)
                                   b.DrawRoundRect(1, 1, 3, 3, 1, 1)
                                   b.EndPath()
                                   b.StrokePath()
                               End Sub, 10, 0)
            Assert.Equal(2, lines.Count(Function(l) l = "20 10 moveto"))
            Assert.Contains("50 30 moveto", lines)
            Assert.Equal(4, lines.Count(Function(l) l.EndsWith(" curveto")))
            Assert.Equal("closepath", lines(Array.FindLastIndex(lines, Function(l) l.EndsWith(" curveto")) + 1))
            ' Text at Y = 2 of 0 to 10 lies in the upper half of the EPS page, inside a path too.
            lines = Eps(h, Sub(b)
                               b.BeginPath()
                               b.DrawText(1, 2, "T")
                               b.EndPath()
                               b.StrokePath()
                           End Sub)
            ' Each lineto line's second field is its EPS y value. Text at Y = 2 of 0 to 10 sits
            ' near 80, so its outline must stay between 60 and 100, which is Y from 4 up to 0.
            Dim ys = lines.Where(Function(l) l.EndsWith("lineto")).Select(Function(l) CInt(l.Split(" "c)(1))).ToArray()
            Assert.NotEmpty(ys)
            Assert.All(ys, Sub(y) Assert.InRange(y, 60, 100))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeScaleAndAppendDrawPlaceTheEpsFiguresByTheNewBounds()
        Using h As New Host()
            Dim lines = Eps(h, Sub(b)
                                   ' In the 0 to 20 scale, both ends of the first line fall on the
                                   ' page corners, 0 100 and 200 0. After AppendDraw, the second
                                   ' line's ends (0, 10) and (10, 30) fall on the same corners,
                                   ' hence two of each.
                                   b.ChangeScale(0, 0, 10, 20)
                                   b.DrawLine(0, 0, 10, 20)
                                   b.AppendDraw(0, 10, 10, 30)
                                   b.DrawLine(0, 10, 10, 30)
                               End Sub)
            Assert.Equal(2, lines.Count(Function(l) l = "0 100 moveto"))
            Assert.Equal(2, lines.Count(Function(l) l = "200 0 lineto"))
        End Using
    End Sub

    <Fact>
    Public Sub EachStartDrawBeginsItsEpsFileAgain()
        ' A second file gets the unchanged pen again, and StartDraw during a recording closes the
        ' file before it opens it anew.
        Using h As New Host()
            Dim line As Action(Of EmfBoxControl.EmfBox) = Sub(b)
                                                              b.DrawWidth = 2
                                                              b.DrawLine(0, 0, 10, 10)
                                                          End Sub
            Eps(h, line)
            ' The second file still has DrawWidth 2 from the first recording, so its pen is
            ' written again as 1.5, along with the default black and an empty dash pattern.
            Dim lines = Eps(h, line)
            For Each l As String In {"1.5 setlinewidth", "0 0 0 setrgbcolor", "[] 0 setdash"}
                Assert.Contains(l, lines)
            Next
            h.Box.StartDraw(0, 0, 10, 10)
            h.Box.DrawLine(1, 1, 2, 2)
            ' Calling StartDraw while recording leaves no message. The file written is the second
            ' one, holding one header and the (0, 0) end of the last line, written as 0 100.
            h.Box.StartDraw(0, 0, 10, 10)
            line(h.Box)
            h.Box.EndDraw()
            Assert.Empty(h.Messages)
            lines = File.ReadAllLines(h.Box.EPSFileName)
            Assert.Equal(1, lines.Count(Function(l) l.StartsWith("%!PS")))
            Assert.Contains("0 100 moveto", lines)
        End Using
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeCreatedShowsItsMessage()
        Using h As New Host()
            ' The file cannot be created, so EndDraw leaves exactly one message, which names the
            ' path. Afterwards a Nothing assignment reads back as an empty string.
            h.Box.EPSFileName = "/nonexistent/dir/x.eps"
            h.Box.StartDraw(0, 0, 10, 10)
            h.Box.DrawLine(1, 1, 2, 2)
            h.Box.EndDraw()
            Assert.Single(h.Messages)
            Assert.Contains("/nonexistent/dir/x.eps", h.Messages(0))
            Assert.False(File.Exists("/nonexistent/dir/x.eps"))
            h.Box.EPSFileName = Nothing
            Assert.Equal("", h.Box.EPSFileName)
        End Using
    End Sub
End Class
