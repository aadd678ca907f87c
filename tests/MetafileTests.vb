' Pictures in the drawing, loading a metafile, appending and resuming.
Public Class MetafileTests
    Const EMR_RECTANGLE As Integer = 43, EMR_ELLIPSE As Integer = 42, EMR_SAVEDC As Integer = 33

    ''' <summary>
    ''' A fresh recording holds a solid left-half rectangle or a right-side ellipse, with pen and
    ''' fill in the same colour. It is saved to a temporary file and the path is returned. The box
    ''' still holds the finished drawing, which ResumeDraw relies on.
    ''' </summary>
    Private Shared Function Saved(ByVal h As Host, ByVal fill As Color, ByVal left As Boolean) As String
        h.Box.StartDraw(0, 0, 10, 10)
        h.Box.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
        h.Box.FillColor = fill
        h.Box.ForeColor = fill
        If left Then h.Box.DrawRectangle(0, 0, 5, 10) Else h.Box.DrawEllipse(6, 1, 9, 9)
        h.Box.EndDraw()
        Dim p As String = h.TempFile(".emf")
        h.Box.SaveEmf(p)
        Return p
    End Function

    <Fact>
    Public Sub DrawPictureOfABitmapPutsItsPixelsInTheDrawing()
        Using h As New Host(), pic As New Bitmap(4, 2)
            ' The 4 by 2 bitmap is red at its top-left pixel and lime at its bottom-right one.
            pic.SetPixel(0, 0, Color.Red) : pic.SetPixel(3, 1, Color.Lime)
            h.Box.StartDraw(0, 0, 10, 10)
            h.Box.DrawPicture(pic, 0, 0, 4, 4, EmfBoxControl.EmfBox.RasterOpConstants.SrcCopy, EmfBoxControl.EmfBox.StretchBltConstants.ColorOnColor)
            h.Box.DrawPicture(pic, New RectangleF(5, 5, 4, 4), EmfBoxControl.EmfBox.RasterOpConstants.SrcInvert, EmfBoxControl.EmfBox.StretchBltConstants.Halftone)
            h.Box.EndDraw()
            Dim r = h.Records()
            Dim blts = r.Where(Function(x) x.Type = 81).ToList()
            Assert.Equal(2, blts.Count)
            ' Four units of 10 across 200 pixels is 80, and four units of 10 down 100 is 40; these
            ' match the last two values. The values 4 and 2 are the bitmap's size.
            Assert.Equal({0, 0, 4, 2, &HCC0020, 80, 40}, {blts(0).Int(4), blts(0).Int(5), blts(0).Int(8), blts(0).Int(9), blts(0).Int(15), blts(0).Int(16), blts(0).Int(17)})
            Assert.Equal(&H660046, blts(1).Int(15))
            Assert.Equal({3, 4}, r.Where(Function(x) x.Type = 21).Select(Function(x) x.Int(0)).ToArray())
            ' Each source pixel covers 80 / 4 = 20 by 40 / 2 = 20 screen pixels. So (5, 5) lies in
            ' the red pixel, and (75, 35) lies in pixel (3, 1), which spans 60 to 79 by 20 to 39.
            Assert.Equal({Color.Red.ToArgb(), Color.Lime.ToArgb()},
                         h.ShownAt(New Point(5, 5), New Point(75, 35)))
        End Using
    End Sub

    <Fact>
    Public Sub DrawPictureOfAMetafileJoinsItsRecords()
        Using h As New Host()
            Dim p As String = Saved(h, Color.Blue, True)
            Using m As New Imaging.Metafile(p)
                h.Box.StartDraw(0, 0, 10, 10)
                ' The saved metafile's records are joined twice, each time adding its own SAVEDC
                ' and rectangle. Both calls cover the same sort of area: corners (5, 0) to (10,
                ' 10), and a RectangleF at 0, 0 that is 5 wide and 10 high.
                h.Box.DrawPicture(m, 5, 0, 10, 10)
                h.Box.DrawPicture(m, New RectangleF(0, 0, 5, 10))
                h.Box.EndDraw()
            End Using
            Dim types = EmfRecord.Types(h.Records())
            Assert.Equal(2, types.Where(Function(t) t = EMR_SAVEDC).Count())
            Assert.Equal(2, types.Where(Function(t) t = EMR_RECTANGLE).Count())
            ' The right-hand copy spans 100 to 200, and its blue rectangle fills that copy's left
            ' half, 100 to 150. So 110 is blue and 160 is white.
            Assert.Equal({Color.Blue.ToArgb(), Color.Blue.ToArgb(), Color.White.ToArgb()},
                         h.ShownAt(New Point(20, 50), New Point(110, 50), New Point(160, 50)))
        End Using
    End Sub

    <Fact>
    Public Sub DrawPicturePlacesItsRectangleLikeTheOtherFigures()
        Using h As New Host(), pic As New Bitmap(4, 2)
            Dim p As String = Saved(h, Color.Blue, True)
            Using m As New Imaging.Metafile(p)
                h.Box.StartDraw(0, 10, 10, 0)
                ' With Y running up, (1, 9) to (5, 6) becomes x 20 to 100 and y 10 to 40, which is
                ' an origin of 20, 10 and a size of 80 by 30. The metafile copy spans 120 to 200,
                ' and its blue rectangle fills 120 to 160.
                h.Box.DrawPicture(pic, 1, 9, 5, 6)
                h.Box.DrawPicture(m, 6, 9, 10, 1)
                h.Box.EndDraw()
            End Using
            Dim blt = h.Records().Single(Function(x) x.Type = 81)
            Assert.Equal({20, 10, 80, 30}, {blt.Int(4), blt.Int(5), blt.Int(16), blt.Int(17)})
            Assert.Equal({Color.Blue.ToArgb(), Color.White.ToArgb()},
                         h.ShownAt(New Point(130, 50), New Point(170, 50)))
            ' With the extra argument 2, the same corners (1, 1) to (5, 5) give values twice the
            ' unscaled 20, 10, 80 and 40.
            h.Box.StartDraw(0, 0, 10, 10, 2)
            h.Box.DrawPicture(pic, 1, 1, 5, 5)
            h.Box.EndDraw()
            blt = h.Records().Single(Function(x) x.Type = 81)
            Assert.Equal({40, 20, 160, 80}, {blt.Int(4), blt.Int(5), blt.Int(16), blt.Int(17)})
        End Using
    End Sub

    ''' <summary>Run as a program, the tests load the EMF file args(0) and save it as args(1).</summary>
    Public Shared Sub Main(ByVal args() As String)
        ' The loaded file is saved again at once, so the copy must match the original byte for
        ' byte.
        Using h As New Host()
            h.Box.LoadEmf(args(0))
            h.Box.SaveEmf(args(1))
        End Using
    End Sub

    <Fact>
    Public Sub LoadEmfIsTheFirstThingOfANewProgram()
        Using h As New Host()
            Dim p As String = Saved(h, Color.Blue, True), copy As String = h.TempFile(".emf")
            ' The running host process is started again with the test assembly as its program.
            ' This makes Main, and so LoadEmf, the first thing the new process does.
            Dim start As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName,
                String.Format("""{0}"" ""{1}"" ""{2}""", GetType(Host).Assembly.Location, p, copy)) With {.UseShellExecute = False}
            Using child As Process = Process.Start(start)
                Assert.True(child.WaitForExit(60000))
            End Using
            Assert.Equal(File.ReadAllBytes(p), File.ReadAllBytes(copy))
        End Using
    End Sub

    <Fact>
    Public Sub AnEmfOfAnotherProgramIsShownSavedAndAppended()
        ' LibreOffice's export of a red rectangle, a blue circle and green text: MM_ANISOTROPIC,
        ' a 108-byte header and EMF+ comments, which the drawings it joins leave out.
        Using h As New Host()
            Dim p As String = Path.Combine(Path.GetDirectoryName(GetType(Host).Assembly.Location), "shapes-libreoffice.emf")
            h.Box.LoadEmf(p)
            ' The second pass checks the drawing after AppendDraw and EndDraw have recorded it
            ' again. The ten records of type 3 stay, but the three comment records carrying that
            ' value are gone.
            For i As Integer = 1 To 2
                Assert.Equal({Color.Red.ToArgb(), Color.Blue.ToArgb(), Color.White.ToArgb()},
                             h.ShownAt(New Point(40, 20), New Point(150, 60), New Point(150, 10)))
                Dim r = h.Records(), types = EmfRecord.Types(r)
                Assert.Equal(10, types.Where(Function(t) t = 3).Count())
                Assert.Equal(If(i = 1, 3, 0), r.Where(Function(x) x.Type = 70 AndAlso x.Int(1) = &H2B464D45).Count())
                Assert.Contains(62, types)
                Assert.Contains(84, types)
                h.Box.AppendDraw(0, 0, 10, 10)
                h.Box.EndDraw()
            Next
            ' Drawn into the right half, it is placed through its map mode, then the rectangle.
            Using m As New Imaging.Metafile(p)
                h.Box.StartDraw(0, 0, 10, 10)
                h.Box.DrawPicture(m, 5, 0, 10, 10)
                h.Box.EndDraw()
            End Using
            ' In the right half, x is halved and shifted by 100, and y is unchanged. So the red at
            ' 40 moves to 120, the blue at 150 moves to about 175, and 40 is left white.
            Assert.Equal({Color.White.ToArgb(), Color.Red.ToArgb(), Color.Blue.ToArgb()},
                         h.ShownAt(New Point(40, 20), New Point(120, 20), New Point(174, 60)))
        End Using
    End Sub

    <Fact>
    Public Sub LoadEmfShowsTheFileAndIsRefusedWhileRecording()
        Using h As New Host()
            Dim p As String = Saved(h, Color.Blue, True)
            h.Box.ClearDraw()
            h.Box.LoadEmf(p)
            Assert.Equal({Color.Blue.ToArgb()},
                         h.ShownAt(New Point(50, 50)))
            Assert.Equal(1, EmfRecord.Types(h.Records()).Where(Function(t) t = EMR_RECTANGLE).Count())
            Dim other As String = Saved(h, Color.Red, False)
            h.Box.StartDraw(0, 0, 10, 10)
            ' LoadEmf is refused while recording, so the saved result holds only the new line and
            ' no rectangle from the file.
            h.Box.LoadEmf(p)
            h.Box.DrawLine(0, 0, 1, 1)
            h.Box.EndDraw()
            Dim types = EmfRecord.Types(h.Records())
            Assert.DoesNotContain(EMR_RECTANGLE, types)
            Assert.Contains(54, types)
        End Using
    End Sub

    <Fact>
    Public Sub AppendDrawReplaysTheDrawingAtTheNewScaleAndGoesOn()
        Using h As New Host()
            Dim p As String = Saved(h, Color.Blue, True)
            h.Box.ClearDraw()
            h.Box.LoadEmf(p)
            ' The loaded drawing is replayed at 0 to 20, so its rectangle now covers only the left
            ' quarter.
            h.Box.AppendDraw(0, 0, 20, 20)
            Assert.Equal(20.0!, h.Box.ScaleWidth)
            h.Box.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
            h.Box.FillColor = Color.Red
            h.Box.ForeColor = Color.Red
            h.Box.DrawRectangle(10, 0, 20, 20)
            ' The second AppendDraw restores 0 to 10, which puts the blue rectangle back on the
            ' left half and the red one on the right. The factor 2 doubles the drawing's width in
            ' the header: 400 = 200 × 2 pixels, converting hundredths of a millimetre at 2540 per
            ' 96 pixels.
            h.Box.AppendDraw(New RectangleF(0, 0, 10, 10), 2)
            h.Box.EndDraw()
            Dim r = h.Records()
            Assert.Equal(2, r.Where(Function(x) x.Type = EMR_RECTANGLE).Count())
            Assert.Equal(400, CInt(r(0).Int(6) * 96 / 2540))
            Assert.Equal({Color.Blue.ToArgb(), Color.Red.ToArgb()},
                         h.ShownAt(New Point(50, 50), New Point(150, 50)))
        End Using
    End Sub

    <Fact>
    Public Sub ResumeDrawGoesOnWithTheFinishedDrawing()
        Using h As New Host()
            ' With nothing drawn there is nothing to resume. After Saved, ResumeDraw reopens the
            ' recording, so the finished rectangle and the new ellipse end up in one drawing.
            Assert.False(h.Box.ResumeDraw())
            Saved(h, Color.Blue, True)
            Assert.True(h.Box.ResumeDraw())
            Assert.NotEqual(0, h.Box.hdc())
            h.Box.FillColor = Color.Red
            h.Box.ForeColor = Color.Red
            h.Box.DrawEllipse(6, 1, 9, 9)
            h.Box.EndDraw()
            Dim types = EmfRecord.Types(h.Records())
            Assert.Equal(1, types.Where(Function(t) t = EMR_RECTANGLE).Count())
            Assert.Equal(1, types.Where(Function(t) t = EMR_ELLIPSE).Count())
            Assert.Equal({Color.Blue.ToArgb(), Color.Red.ToArgb()},
                         h.ShownAt(New Point(50, 50), New Point(150, 50)))
        End Using
    End Sub
End Class
