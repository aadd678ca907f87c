' Text, pen and brush, paths and clipping in the metafile.
Public Class StyleTests
    ''' <summary>
    ''' EMF record type numbers used by these tests. Other types appear as bare numbers.
    ''' </summary>
    Const EMR_CREATEPEN As Integer = 38, EMR_CREATEBRUSHINDIRECT As Integer = 39
    Const EMR_EXTCREATEFONTINDIRECTW As Integer = 82, EMR_EXTTEXTOUTW As Integer = 84

    ''' <summary>
    ''' The face name is 32 UTF-16 characters at byte 40 of the whole record. That is after the
    ''' 8-byte record header, the font handle and the LOGFONT fields before the name. Unused
    ''' characters are zeros, which are trimmed.
    ''' </summary>
    Private Shared Function Face(ByVal font As EmfRecord) As String
        Return System.Text.Encoding.Unicode.GetString(font.Bytes, 40, 64).TrimEnd(ChrW(0))
    End Function

    <Fact>
    Public Sub TextWithItsFontRotationAndAlignment()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.StartDraw(0, 0, 10, 10)
            b.FontName = "DejaVu Serif"
            b.FontSize = 20
            b.FontBold = True
            b.FontItalic = True
            b.FontUnderline = True
            b.FontStrikeout = True
            b.FontRotation = 45
            b.TextAlign = EmfBoxControl.EmfBox.TextAlignConstants.CenterBaseline
            b.TextUseCP = True
            b.FontTransparent = False
            b.DrawText(New PointF(5, 5), "Grüße")
            b.EndDraw()
            Dim r = h.Records()
            Dim font As EmfRecord = r.Last(Function(x) x.Type = EMR_EXTCREATEFONTINDIRECTW)
            ' Int(3) is the escapement in tenths of a degree, so 45 degrees gives 450. Int(5) is
            ' the weight.
            Assert.Equal(450, font.Int(3))
            Assert.True(font.Int(5) >= 700)
            ' The italic, underline and strikeout bytes are each 1, and the character-set byte is
            ' 0.
            Assert.Equal(&H10101, font.Int(6))
            Assert.Equal("DejaVu Serif", Face(font))
            Dim text As EmfRecord = r.Single(Function(x) x.Type = EMR_EXTTEXTOUTW)
            ' Int(10) is the byte offset of the string in the record. Five UTF-16 characters take
            ' 10 bytes.
            Assert.Equal("Grüße", System.Text.Encoding.Unicode.GetString(text.Bytes, text.Int(10), 10))
            ' The reference point (5,5) becomes (100,50) at 20 logical units per x unit and 10 per
            ' y unit.
            Assert.Equal({100, 50}, {text.Int(7), text.Int(8)})
            ' Type 22 sets text alignment: baseline 24, center 6, and 1 to update the current
            ' position.
            Assert.Equal(24 + 6 + 1, r.Last(Function(x) x.Type = 22).Int(0))
            ' Type 18 sets the background mode. A value of 2 is opaque, since FontTransparent is
            ' False.
            Assert.Equal(2, r.Last(Function(x) x.Type = 18).Int(0))
        End Using
    End Sub

    <Fact>
    Public Sub FontRotationIsNormalisedAndChangeFontKeepsWhatItIsNotGiven()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.FontRotation = -30
            ' Rotation is brought into 0..360: -30 becomes 330, and 725 becomes 5.
            Assert.Equal(330.0!, b.FontRotation)
            b.FontRotation = 725
            Assert.Equal(5.0!, b.FontRotation)
            b.ChangeFont("DejaVu Sans", 12, EmfBoxControl.EmfBox.BoolNopConstants.SetToTrue)
            ' Arguments left out keep their current values, so bold and size 12 from the line
            ' before stay.
            b.ChangeFont(bItalic:=EmfBoxControl.EmfBox.BoolNopConstants.SetToTrue)
            Assert.Equal(FontStyle.Bold Or FontStyle.Italic, b.FontStyle)
            b.ChangeFont(bBold:=EmfBoxControl.EmfBox.BoolNopConstants.SetToFalse)
            Assert.Equal(FontStyle.Italic, b.FontStyle)
            Assert.Equal(12.0!, b.FontSize)
            ' Setting FontStyle replaces all the style flags, so italic is cleared.
            b.FontStyle = FontStyle.Underline
            Assert.True(b.FontUnderline AndAlso Not b.FontItalic)
        End Using
    End Sub

    <Fact>
    Public Sub TextWidthAndHeightMeasureInUserUnits()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.FontName = "DejaVu Sans"
            b.FontSize = 10
            b.StartDraw(0, 0, 20, 10)
            Dim wide As Single = b.TextWidth("WWW"), narrow As Single = b.TextWidth("i")
            Dim high As Single = b.TextHeight("Wg")
            b.FontSize = 20
            Dim wider As Single = b.TextWidth("WWW")
            b.EndDraw()
            ' The bounds are loose because glyph sizes depend on the installed font.
            Assert.True(narrow > 0 AndAlso wide > narrow, wide & " " & narrow)
            Assert.True(wider > wide * 1.5, wider & " " & wide)
            Assert.InRange(high, 1.0!, 2.5!)
        End Using
    End Sub

    <Fact>
    Public Sub PenBrushAndModesReachTheMetafile()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.StartDraw(0, 0, 10, 10)
            b.ForeColor = Color.FromArgb(1, 2, 3)
            b.DrawWidth = 3
            b.DrawStyle = EmfBoxControl.EmfBox.DrawStyleConstants.Dash
            b.DrawMode = EmfBoxControl.EmfBox.DrawModeConstants.XorPen
            b.FillColor = Color.FromArgb(4, 5, 6)
            b.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
            b.FillBackColor = Color.FromArgb(7, 8, 9)
            b.PolyFillWinding = True
            b.DrawRectangle(1, 1, 2, 2)
            b.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Cross
            b.FillBackColor = Color.Empty
            b.BackColor = Color.FromArgb(10, 11, 12)
            b.GeometricPen = True
            b.GeometricEndCap = EmfBoxControl.EmfBox.EndCapConstants.Flat
            b.GeometricJoin = EmfBoxControl.EmfBox.JoinConstants.Miter
            b.GeometricMiterLimit = 4
            b.DrawRectangle(1, 1, 2, 2)
            b.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Transparent
            b.DrawRectangle(1, 1, 2, 2)
            b.EndDraw()
            Dim r = h.Records()
            Dim pen As EmfRecord = r.Last(Function(x) x.Type = EMR_CREATEPEN)
            ' The pen record holds style 1 (dash), width 3, and the color as a 0x00BBGGRR value,
            ' so RGB(1,2,3) becomes &H30201.
            Assert.Equal({1, 3, 0, &H30201}, {pen.Int(1), pen.Int(2), pen.Int(3), pen.Int(4)})
            Dim brushes = r.Where(Function(x) x.Type = EMR_CREATEBRUSHINDIRECT).Select(Function(x) {x.Int(1), x.Int(2), x.Int(3)}).ToList()
            ' Brush fields are style, color and hatch. A solid brush is style 0, and the cross
            ' hatch is style 2 with hatch 4.
            Assert.Contains({0, &H60504, 0}, brushes)
            Assert.Contains({2, &H60504, 4}, brushes)
            Dim ext As EmfRecord = r.Last(Function(x) x.Type = 95)
            ' Type 95 is the extended pen. Its style adds geometric (&H10000), miter join (&H2000)
            ' and flat end cap (&H200) to the dash style 1.
            Assert.Equal({&H10000 + &H2000 + &H200 + 1, 3, &H30201}, {ext.Int(5), ext.Int(6), ext.Int(8)})
            ' Type 58 is the miter limit, 20 the raster mix mode (7 is XOR pen), and 19 the
            ' polygon fill mode (2 is winding).
            Assert.Equal(4, r.Single(Function(x) x.Type = 58).Int(0))
            Assert.Equal(7, r.Last(Function(x) x.Type = 20).Int(0))
            Assert.Equal(2, r.Last(Function(x) x.Type = 19).Int(0))
            ' Type 25 sets the background color: FillBackColor first, then BackColor once
            ' FillBackColor is empty.
            Assert.Contains(&H90807, r.Where(Function(x) x.Type = 25).Select(Function(x) x.Int(0)))
            Assert.Equal(&HC0B0A, r.Last(Function(x) x.Type = 25).Int(0))
            ' Type 37 selects an object. A value with the high bit set is a stock object, and 5 is
            ' the null brush chosen for the transparent fill style.
            Assert.Equal(CInt(&H80000005), r.Where(Function(x) x.Type = 37).Last(Function(x) x.Int(0) < 0 AndAlso (x.Int(0) And &HFF) = 5).Int(0))
        End Using
    End Sub

    <Fact>
    Public Sub FillStyleBitmapAndBackFill()
        Using h As New Host(), pattern As New Bitmap(8, 8)
            pattern.SetPixel(0, 0, Color.Red)
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.BackFill = True
            b.BackColor = Color.Yellow
            b.FillStyleBitmap = pattern
            b.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
            b.StartDraw(0, 0, 10, 10)
            b.DrawRectangle(2, 2, 8, 8)
            b.EndDraw()
            Dim r = h.Records()
            Dim brush As EmfRecord = r.Single(Function(x) x.Type = 94)
            ' Type 94 is a DIB pattern brush. The bitmap header follows the record's own fields,
            ' so its width and height are at bytes 36 and 40.
            Assert.Equal({8, 8}, {BitConverter.ToInt32(brush.Bytes, 36), BitConverter.ToInt32(brush.Bytes, 40)})
            ' Type 76 is a bit-block transfer. Int(8) is its raster operation, here a pattern
            ' copy.
            Assert.Equal(&HF00021, r.Single(Function(x) x.Type = 76).Int(8))
            ' (5,5) lies outside the rectangle, which spans 40..160 by 20..80 pixels, so it shows
            ' the yellow back fill. (48,24) is inside, and since both are multiples of 8, it hits
            ' the pattern's red pixel (0,0).
            Assert.Equal({Color.Yellow.ToArgb(), Color.Red.ToArgb()},
                         h.ShownAt(New Point(5, 5), New Point(48, 24)))
        End Using
    End Sub

    <Fact>
    Public Sub PathsAndClippingInTheMetafile()
        Using h As New Host()
            Dim b As EmfBoxControl.EmfBox = h.Box
            b.StartDraw(0, 0, 10, 10)
            b.BeginPath()
            b.DrawRectangle(1, 1, 5, 5)
            b.CloseFigure()
            b.EndPath()
            b.FlattenPath()
            b.StrokePath()
            b.BeginPath() : b.DrawEllipse(1, 1, 5, 5) : b.EndPath() : b.FillPath()
            b.BeginPath() : b.DrawEllipse(1, 1, 5, 5) : b.EndPath() : b.StrokeAndFillPath()
            For Each m As EmfBoxControl.EmfBox.RegionConstants In [Enum].GetValues(GetType(EmfBoxControl.EmfBox.RegionConstants))
                b.BeginPath() : b.DrawEllipse(1, 1, 5, 5) : b.EndPath()
                b.SelectClipPath(m)
            Next
            b.EndDraw()
            Dim r = h.Records()
            Dim types = EmfRecord.Types(r)
            ' 59 to 65 are begin path, end path, close figure, fill path, stroke-and-fill path,
            ' stroke path and flatten path. 75 selects a clip region.
            For Each t As Integer In {59, 60, 61, 62, 63, 64, 65, 75}
                Assert.Contains(t, types)
            Next
            ' Type 67 selects the path as the clip area. Its mode, 1 to 5 (and, or, xor, diff,
            ' copy), comes from each RegionConstants value in turn.
            Assert.Equal({1, 2, 3, 4, 5}, r.Where(Function(x) x.Type = 67).Select(Function(x) x.Int(0)).ToArray())
        End Using
    End Sub
End Class
