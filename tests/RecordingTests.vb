' What is drawn between StartDraw and EndDraw reaches the metafile: shapes, data series,
' markers, groups, clearing, scales and the recording DC.
Public Class RecordingTests
    ''' <summary>
    ''' Record type numbers from the EMF format. Other types are written as bare numbers further
    ''' down. EmfRecord.Int(0) is the first field after a record's type and size.
    ''' </summary>
    Const EMR_POLYGON As Integer = 3, EMR_POLYLINE As Integer = 4, EMR_MOVETOEX As Integer = 27
    Const EMR_ELLIPSE As Integer = 42, EMR_RECTANGLE As Integer = 43, EMR_LINETO As Integer = 54

    <Fact>
    Public Sub DrawingIsKeptSizedByScaleFactorAndShown()
        Using h As New Host()
            ' Range 0..10 by 0..5 with scale factor 2. Judged by the frame and the LINETO points
            ' checked below, the box is 200 x 100 pixels, and the recording is twice that size.
            h.Box.StartDraw(New RectangleF(0, 0, 10, 5), 2)
            Assert.NotEqual(0, h.Box.hdc())
            h.Box.ForeColor = Color.Red
            h.Box.DrawWidth = 4
            h.Box.DrawLine(0, 2.5, 10, 2.5)
            h.Box.EndDraw()
            Assert.Equal(0, h.Box.hdc())
            ' In the header, Int(4..7) is the frame rectangle (left, top, right, bottom). So
            ' Int(6) and Int(7) are its right and bottom edges.
            Dim header As EmfRecord = h.Records()(0)
            ' The frame is in 0.01 mm of the 96 dpi reference screen: 400 x 200 pixels.
            Assert.Equal(400, CInt(header.Int(6) * 96 / 2540))
            Assert.Equal(200, CInt(header.Int(7) * 96 / 2540))
            ' The picture is shown at box size, so y 2.5 of 0..5 lands on row 50. The 4-pixel-wide
            ' red line there leaves row 20 white.
            Assert.Equal({Color.Red.ToArgb(), Color.White.ToArgb()},
                         h.ShownAt(New Point(100, 50), New Point(100, 20)))
        End Using
    End Sub

    <Fact>
    Public Sub StartDrawRefusesAnEmptyRangeOrScaleAndKeepsTheDrawing()
        Using h As New Host()
            h.Box.StartDraw(0, 0, 10, 10)
            h.Box.DrawLine(1, 1, 2, 2)
            h.Box.EndDraw()
            ' These three calls give a zero width, a zero height and a zero scale factor. Each is
            ' refused with a message, no recording DC is opened, and the first drawing is left as
            ' it was.
            h.Box.StartDraw(1, 0, 1, 10)
            h.Box.StartDraw(0, 3, 10, 3)
            h.Box.StartDraw(0, 0, 10, 10, 0)
            Assert.Equal(3, h.Messages.Count)
            Assert.Equal(0, h.Box.hdc())
            Assert.Contains(EMR_LINETO, EmfRecord.Types(h.Records()))
        End Using
    End Sub

    <Fact>
    Public Sub EveryShapeWritesItsRecord()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.StartDraw(0, 0, 20, 10)
            b.DrawLine(New PointF(1, 1), New PointF(2, 2))
            b.DrawMoveTo(New PointF(3, 3)) : b.DrawLineTo(New PointF(4, 4))
            b.DrawRectangle(New RectangleF(1, 1, 2, 2))
            b.DrawRoundRect(New RectangleF(1, 1, 4, 4), New SizeF(1, 1))
            b.DrawEllipse(New RectangleF(5, 5, 2, 2))
            b.DrawCircle(10, 5, 2)
            b.DrawCircle(10, 5, 2, 0, 1.5)
            b.DrawCircle(10, 5, 2, 0, 1.5, 0.5, True)
            b.DrawArc(New RectangleF(1, 1, 4, 4), New PointF(5, 3), New PointF(3, 1))
            b.DrawArcTo(New RectangleF(1, 1, 4, 4), New PointF(5, 3), New PointF(3, 1))
            b.DrawChord(New RectangleF(1, 1, 4, 4), New PointF(5, 3), New PointF(3, 1))
            b.DrawPie(New RectangleF(1, 1, 4, 4), New PointF(5, 3), New PointF(3, 1))
            b.DrawPixel(New PointF(1, 1), Color.Blue)
            b.DrawPixel(New PointF(1, 1))
            b.DrawPixel(1, 1)
            b.DrawPixel(1, 1, Color.Red)
            b.FloodFillBorder(New PointF(2, 2), Color.Black)
            b.FloodFillBorder(2, 2, Color.Black)
            b.FloodFillSurface(2, 2, Color.White)
            b.FloodFillSurface(New PointF(2, 2), Color.White)
            b.EndDraw()
            Dim types = EmfRecord.Types(h.Records())
            ' 44, 45, 55, 46 and 47 are round rectangle, arc, arc-to, chord and pie; 15 is a set
            ' pixel and 53 a flood fill.
            For Each t As Integer In {EMR_MOVETOEX, EMR_LINETO, EMR_RECTANGLE, 44, EMR_ELLIPSE, 45, 55, 46, 47, 15, 53}
                Assert.Contains(t, types)
            Next
            ' Each of these appears twice. The ellipse comes from DrawEllipse and from the plain
            ' DrawCircle. The arc comes from DrawArc and from DrawCircle with angles. The pie
            ' comes from DrawPie and from DrawCircle with the final True.
            For Each t As Integer In {EMR_ELLIPSE, 45, 47}
                Assert.Equal(2, types.Where(Function(x) x = t).Count())
            Next
            ' One set-pixel record for each of the four DrawPixel overloads, and one flood-fill
            ' record for each of the four fill calls.
            Assert.Equal(4, types.Where(Function(x) x = 15).Count())
            Assert.Equal(4, types.Where(Function(x) x = 53).Count())
        End Using
    End Sub

    <Fact>
    Public Sub RoundRectanglesGivenBottomFirstAreShownAsTheOthers()
        Using h As New Host()
            ' The y range runs from 20 at the top to 0 at the bottom, so the second round
            ' rectangle, given with its larger y first, is upside down in user units.
            h.Box.StartDraw(0, 20, 30, 0)
            h.Box.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
            h.Box.FillColor = Color.Red
            h.Box.DrawRoundRect(2, 2, 12, 14, 6, 6)
            h.Box.DrawRoundRect(16, 14, 26, 2, 6, 6)
            h.Box.EndDraw()
            ' Each is x 13 (107) to 80 (173), y 30 to 90 in pixels, its corners 20 x 15 pixels round.
            Dim red As Integer = Color.Red.ToArgb(), white As Integer = Color.White.ToArgb()
            ' The second shape starts at x 16, which is 107 pixels, about 94 pixels right of the
            ' first. Both corner probes lie inside the bounds but outside the rounded corners. The
            ' two middle probes are on the top and bottom edges, and the last is below the shape.
            For Each x As Integer In {0, 94}
                Assert.Equal({white, white, red, red, white},
                             h.ShownAt(New Point(x + 15, 32), New Point(x + 78, 88), New Point(x + 46, 32),
                                       New Point(x + 46, 88), New Point(x + 46, 95)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DataSeriesAreDrawnAsPolylinesBeziersAndPolygons()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.StartDraw(0, 0, 10, 10)
            b.AddData(1, 1, 2, 2, 3, 1)
            b.DrawPolyline()
            b.DrawPolylineTo()
            b.DrawPolygon()
            b.AddData(New PointF(4, 4))
            b.DrawPolyBezier()
            b.RemoveData(0)
            b.DrawPolyBezierTo()
            b.EndDraw()
            Dim r = h.Records()
            Dim poly As EmfRecord = r.First(Function(x) x.Type = EMR_POLYLINE)
            ' Int(4) is the point count. The points follow from Int(5), at 20 logical units per x
            ' unit and 10 per y unit: (1,1) becomes (20,10) and (3,1) becomes (60,10).
            Assert.Equal(3, poly.Int(4))
            Assert.Equal({20, 10, 40, 20, 60, 10}, Enumerable.Range(5, 6).Select(Function(i) poly.Int(i)).ToArray())
            ' 6, 2 and 5 are polyline-to, poly-Bezier and poly-Bezier-to. Only the 32-bit record
            ' types are accepted, in call order.
            Assert.Equal({EMR_POLYLINE, 6, EMR_POLYGON, 2, 5}, r.Select(Function(x) x.Type).Where(Function(t) t >= 2 AndAlso t <= 6).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub DataRulesInsertRemoveSetAndClear()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            ' An odd count of numbers pairs as many as it can, so the trailing 3 is dropped and
            ' two points remain.
            b.AddData(1, 10, 2, 20, 3)
            Assert.Equal(2, b.DataCount)
            b.InsertData(1, New PointF(5, 50))
            ' Index 3 is past the end of the three points, so nothing is inserted and the count
            ' stays 3.
            b.InsertData(3, 9, 90)
            Assert.Equal(3, b.DataCount)
            Assert.Equal(New PointF(5, 50), b.DataPoint(1))
            b.RemoveData(0)
            ' Removing at an index that does not exist is ignored. After removing index 0 the data
            ' is (5,50), (2,20).
            b.RemoveData(7)
            Assert.Equal(5, b.DataX(0))
            Assert.Equal(20, b.DataY(1))
            b.SetData(Enumerable.Range(0, 150).Select(Function(i) New PointF(i, -i)).ToArray())
            Assert.Equal(150, b.DataCount)
            b.AddData(1, 2)
            ' The added point is at index 150, which can then be overwritten.
            b.DataPoint(150) = New PointF(7, 8)
            Assert.Equal(8, b.DataY(150))
            b.ClearData()
            Assert.Equal(0, b.DataCount)
            ' With DataClear set, each data-series draw empties the data after drawing.
            b.DataClear = True
            b.StartDraw(0, 0, 10, 10)
            b.AddData(1, 1, 2, 2)
            b.DrawPolyline()
            Assert.Equal(0, b.DataCount)
            b.EndDraw()
        End Using
    End Sub

    <Fact>
    Public Sub TooFewPointsRaiseError5EvenWithoutADrawing()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            ' Without a drawing and without data, the point count is checked first. Two points
            ' still fail for a Bezier, which needs four.
            Assert.Throws(Of ArgumentException)(Sub() b.DrawPolyline())
            b.AddData(1, 1)
            Assert.Throws(Of ArgumentException)(Sub() b.DrawPolygon())
            Assert.Throws(Of ArgumentException)(Sub() b.DrawPolyBezierTo())
            b.AddData(2, 2)
            Assert.Throws(Of ArgumentException)(Sub() b.DrawPolyBezier())
            Assert.Equal(5, Err.Number)
        End Using
    End Sub

    <Fact>
    Public Sub MarkersOfEveryKindAndTheNoDataMessageOnce()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.StartDraw(0, 0, 10, 10)
            b.DrawMarkers(1, EmfBoxControl.EmfBox.MarkerConstants.Circle)
            ' A second call with no data gives no second message.
            b.DrawMarkers(1, EmfBoxControl.EmfBox.MarkerConstants.Circle)
            Assert.Equal(1, h.Messages.Count)
            For Each m As EmfBoxControl.EmfBox.MarkerConstants In [Enum].GetValues(GetType(EmfBoxControl.EmfBox.MarkerConstants))
                b.DrawMarker(New PointF(5, 5), 1, m)
            Next
            b.AddData(1, 1, 2, 2)
            b.DrawMarkers(0.5, EmfBoxControl.EmfBox.MarkerConstants.Square)
            b.EndDraw()
            Dim types = EmfRecord.Types(h.Records())
            ' One ellipse and one rectangle come from the markers drawn one by one. The other two
            ' rectangles are the squares at the two data points.
            Assert.Equal(1, types.Where(Function(t) t = EMR_ELLIPSE).Count())
            Assert.Equal(3, types.Where(Function(t) t = EMR_RECTANGLE).Count())
            Assert.Equal(3, types.Where(Function(t) t = EMR_POLYGON).Count())
            Assert.Equal(4, types.Where(Function(t) t = EMR_LINETO).Count())
        End Using
    End Sub

    <Fact>
    Public Sub GroupsWriteBeginAndEndComments()
        Using h As New Host()
            h.Box.StartDraw(0, 0, 10, 10)
            h.Box.BeginGroup()
            h.Box.DrawLine(1, 1, 2, 2)
            h.Box.EndGroup()
            h.Box.EndDraw()
            ' Type 70 is a GDI comment. Int(0) is its data size, Int(1) the public-comment
            ' identifier, and Int(2) the kind: 2 begins a group and 3 ends it. The begin comment
            ' is 28 bytes because it also holds an output rectangle and a description length.
            Dim c = h.Records().Where(Function(r) r.Type = 70).ToList()
            Assert.Equal(2, c.Count)
            Assert.Equal({&H1C, &H43494447, 2}, {c(0).Int(0), c(0).Int(1), c(0).Int(2)})
            Assert.Equal({8, &H43494447, 3}, {c(1).Int(0), c(1).Int(1), c(1).Int(2)})
        End Using
    End Sub

    <Fact>
    Public Sub ClearDrawDropsTheDrawing()
        Using h As New Host()
            h.Box.StartDraw(0, 0, 10, 10)
            h.Box.DrawLine(1, 1, 2, 2)
            h.Box.EndDraw()
            h.Box.ClearDraw()
            Assert.Null(h.Box.EmfPicture)
            ' After ClearDraw there is no picture left to resume.
            Assert.False(h.Box.ResumeDraw())
            Assert.Equal(0, h.Reminders())
        End Using
    End Sub

    <Fact>
    Public Sub ScalesAndUnitConversions()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            ' With no scale set yet, a pixel converts to 0.
            Assert.Equal(0.0!, b.PixelsToX(50))
            b.ClientWidth = 200
            b.ClientHeight = 100
            b.StartDraw(0, 10, 20, 0, 2)
            Assert.Equal(New RectangleF(0, 10, 20, -10), b.ScaleBounds)
            ' The box is 200 x 100 pixels over 20 by -10 units. So 50 pixels is 5 units across and
            ' -5 units down, and 5 units is 50 pixels.
            Assert.Equal(5.0!, b.PixelsToX(50))
            Assert.Equal(-5.0!, b.PixelsToY(50))
            Assert.Equal(50, b.PixelsFromX(5))
            ' Two y units are -20 pixels, which is -2 x units at 10 pixels each. After the change
            ' below, one x unit is 20 pixels, which is 2 y units at 10 pixels each.
            Assert.Equal(-2.0!, b.IsotropicX(2))
            b.ChangeScale(New RectangleF(100, 0, 10, 10))
            Assert.Equal({100.0!, 0.0!, 10.0!, 10.0!}, {b.ScaleLeft, b.ScaleTop, b.ScaleWidth, b.ScaleHeight})
            Assert.Equal(20, b.PixelsFromX(1))
            Assert.Equal(2.0!, b.IsotropicY(1))
            b.DrawLine(100, 0, 110, 10)
            b.ChangeScale(0, 0, 0.5, 0.25)
            Assert.Equal(New RectangleF(0, 0, 0.5, 0.25), b.ScaleBounds)
            b.EndDraw()
            Dim line As EmfRecord = h.Records().First(Function(r) r.Type = EMR_LINETO)
            ' With scale factor 2 the logical size is 400 x 200. The line's end (110,10) is the
            ' bottom-right of the 100..110 by 0..10 scale, so it becomes (400,200).
            Assert.Equal({400, 200}, {line.Int(0), line.Int(1)})
        End Using
    End Sub
End Class
