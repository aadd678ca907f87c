' The drawing saved, turned into pixels, copied and played elsewhere.
' Each output shows the shareware reminder, which the host closes.
Public Class OutputTests
    ''' <summary>
    ''' The drawing is a blue rectangle over the left half, with pen and fill both blue. Every
    ''' output below is measured against that layout.
    ''' </summary>
    Private Shared Sub Draw(ByVal h As Host)
        h.Box.StartDraw(0, 0, 10, 10)
        h.Box.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
        h.Box.FillColor = Color.Blue
        h.Box.ForeColor = Color.Blue
        h.Box.DrawRectangle(0, 0, 5, 10)
        h.Box.EndDraw()
    End Sub

    <Fact>
    Public Sub SaveEmfWritesAFileThatReadersOpen()
        Using h As New Host()
            Draw(h)
            Dim p As String = h.TempFile(".emf")
            h.Box.SaveEmf(p)
            Assert.Equal(1, h.Reminders())
            Using m As New Imaging.Metafile(p)
                Dim header = m.GetMetafileHeader()
                Assert.True(header.IsEmf())
                ' Exactly one rectangle record is in the file that a Metafile reader opened.
                Assert.Equal(43, EmfRecord.Read(p).Where(Function(r) r.Type = 43).Single().Type)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SaveBitmapInEveryOverload()
        Using h As New Host()
            Draw(h)
            Dim bmp As String = h.TempFile(".bmp"), png As String = h.TempFile(".png")
            h.Box.SaveBitmap(bmp)
            h.Box.SaveBitmap(png, Imaging.ImageFormat.Png)
            Using a As New Bitmap(bmp), b As New Bitmap(png)
                Assert.Equal(h.Box.ClientSize, a.Size)
                Assert.Equal(Imaging.ImageFormat.Png.Guid, b.RawFormat.Guid)
                ' The default size is the 200 by 100 client area. Here (50, 50) lies on the
                ' rectangle, and (150, 50) lies on the white default background.
                Assert.Equal(Color.Blue.ToArgb(), a.GetPixel(50, 50).ToArgb())
                Assert.Equal(Color.White.ToArgb(), b.GetPixel(150, 50).ToArgb())
            End Using
            h.Box.SaveBitmap(bmp, 40, 30)
            Using a As New Bitmap(bmp)
                Assert.Equal(New Size(40, 30), a.Size)
            End Using
            h.Box.SaveBitmap(bmp, Color.Red)
            Using a As New Bitmap(bmp)
                ' The colour argument replaces the background, so the right half comes out red.
                Assert.Equal(Color.Red.ToArgb(), a.GetPixel(150, 50).ToArgb())
            End Using
            h.Box.SaveBitmap(png, 20, 10, Imaging.ImageFormat.Png)
            h.Box.SaveBitmap(bmp, 20, 10, Color.Lime)
            Using a As New Bitmap(bmp), b As New Bitmap(png)
                ' At 20 by 10, x = 15 lies in the right half, which takes the lime background.
                Assert.Equal(Color.Lime.ToArgb(), a.GetPixel(15, 5).ToArgb())
                Assert.Equal(New Size(20, 10), b.Size)
            End Using
            ' Each of the six SaveBitmap calls gives one reminder.
            Assert.Equal(6, h.Reminders())
        End Using
    End Sub

    <Fact>
    Public Sub BmpPictureGivesTheDrawingAsPixels()
        Using h As New Host()
            ' There is no picture before anything has been drawn.
            Assert.Null(h.Box.BmpPicture)
            Draw(h)
            Using a As Bitmap = h.Box.BmpPicture, b As Bitmap = h.Box.BmpPicture(20, 10), c As Bitmap = h.Box.BmpPicture(Color.Yellow)
                Assert.Equal(h.Box.ClientSize, a.Size)
                ' At 20 by 10, (5, 5) lies within the blue left half.
                Assert.Equal(Color.Blue.ToArgb(), b.GetPixel(5, 5).ToArgb())
                Assert.Equal(Color.Yellow.ToArgb(), c.GetPixel(150, 50).ToArgb())
            End Using
            Assert.Equal(3, h.Reminders())
        End Using
    End Sub

    <Fact>
    Public Sub EmfPictureIsAMetafileOfTheDrawing()
        Using h As New Host()
            Assert.Null(h.Box.EmfPicture)
            Draw(h)
            ' libgdiplus draws a Metafile with a player of its own, which draws nothing of an EMF
            ' here; the picture is checked through its header, and DrawImage must not fail.
            Using m As Imaging.Metafile = h.Box.EmfPicture, target As New Bitmap(200, 100)
                Dim header As Imaging.MetafileHeader = m.GetMetafileHeader()
                Assert.True(header.IsEmf())
                ' The bounds are one pixel larger in each direction than the 200 by 100 client
                ' area.
                Assert.Equal(New Size(201, 101), header.Bounds.Size)
                Using g As Graphics = Graphics.FromImage(target)
                    g.DrawImage(m, New Rectangle(0, 0, 200, 100))
                End Using
            End Using
            Assert.Equal(1, h.Reminders())
        End Using
    End Sub

    <Fact>
    Public Sub CopyOffersTheEmfOnTheClipboard()
        Using h As New Host()
            Draw(h)
            h.Box.Copy()
            Assert.Equal(1, h.Reminders())
            Dim xclip As New Diagnostics.ProcessStartInfo("xclip", "-selection clipboard -t image/x-emf -o") With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using p As Diagnostics.Process = Diagnostics.Process.Start(xclip), ms As New MemoryStream()
                p.StandardOutput.BaseStream.CopyTo(ms)
                p.WaitForExit()
                Dim emf() As Byte = ms.ToArray()
                ' The data must be longer than 108 bytes, and the value at byte 48 must equal the
                ' data's total length.
                Assert.True(emf.Length > 108)
                Assert.Equal(&H464D4520, BitConverter.ToInt32(emf, 40))
                Assert.Equal(emf.Length, BitConverter.ToInt32(emf, 48))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CopyBitmapPutsThePixelsOnTheClipboard()
        Using h As New Host()
            Draw(h)
            h.Box.CopyBitmap(20, 10, Color.Red)
            Assert.Equal(1, h.Reminders())
            Assert.True(Clipboard.ContainsImage())
        End Using
    End Sub

    <Fact>
    Public Sub PlayToAGraphicsOrAnHdc()
        Using h As New Host(), target As New Bitmap(100, 100)
            ' Playing before any drawing exists leaves no message.
            h.Box.Play(Graphics.FromImage(target), New Rectangle(0, 0, 10, 10))
            Assert.Empty(h.Messages)
            Draw(h)
            Using g As Graphics = Graphics.FromImage(target)
                g.Clear(Color.White)
                h.Box.Play(g)
                h.Box.Play(g, New Rectangle(0, 0, 0, 10))
                h.Box.Play(g, 5, 5, 5, 10)
                ' These three calls together leave three messages.
                Assert.Equal(3, h.Messages.Count)
                ' The four plays fill the target's four 40 by 40 quadrants. They use PlayBounds,
                ' explicit corners, the PlayX and PlayY values through an hdc, and a rectangle
                ' through an hdc.
                h.Box.PlayBounds = New Rectangle(0, 0, 40, 40)
                h.Box.Play(g)
                h.Box.Play(g, 50, 0, 90, 40)
                h.Box.PlayX1 = 0 : h.Box.PlayY1 = 50 : h.Box.PlayX2 = 40 : h.Box.PlayY2 = 90
                Dim hdc As IntPtr = g.GetHdc()
                h.Box.Play(hdc.ToInt32())
                h.Box.Play(hdc.ToInt32(), New Rectangle(50, 50, 40, 40))
                g.ReleaseHdc()
            End Using
            For Each p As Point In {New Point(10, 20), New Point(60, 20), New Point(10, 70), New Point(60, 70)}
                Assert.Equal(Color.Blue.ToArgb(), target.GetPixel(p.X, p.Y).ToArgb())
                ' In each quadrant the left 20 pixels are blue. So x + 25 falls on the white right
                ' half.
                Assert.Equal(Color.White.ToArgb(), target.GetPixel(p.X + 25, p.Y).ToArgb())
            Next
            ' PlayGetRect sets PlayBounds to the client rectangle of the window whose handle it is
            ' given.
            h.Box.PlayGetRect(h.Box.Handle.ToInt32())
            Assert.Equal(New Rectangle(Point.Empty, h.Box.ClientSize), h.Box.PlayBounds)
            h.Box.PlayGetRect(h.Form.Handle.ToInt32())
            Assert.Equal(New Rectangle(Point.Empty, h.Form.ClientSize), h.Box.PlayBounds)
            ' Play counts as no output, so no reminder appears.
            Assert.Equal(0, h.Reminders())
        End Using
    End Sub
End Class
