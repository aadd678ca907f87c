' Borders, registration, version and the toolbox bitmap.
Public Class ControlTests
    ''' <summary>
    ''' The form is refreshed, then messages are pumped five times with 20 ms pauses so the painting
    ''' reaches the screen. The shot then covers the box's full outer Width and Height, so the
    ''' border is included, unlike Host.ShownAt, which copies only the client area.
    ''' </summary>
    Private Shared Function Screen(ByVal h As Host) As Bitmap
        h.Form.Refresh()
        For i As Integer = 1 To 5
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
        Dim shot As New Bitmap(h.Box.Width, h.Box.Height)
        Using g As Graphics = Graphics.FromImage(shot)
            ' Location is in the form's client coordinates, so it is converted through the form to
            ' find the box's outer top-left corner on the screen.
            g.CopyFromScreen(h.Form.PointToScreen(h.Box.Location), Point.Empty, shot.Size)
        End Using
        Return shot
    End Function

    <Fact>
    Public Sub ColoredBordersArePaintedAlsoAfterAResize()
        Using h As New Host()
            h.Box.BorderColor = Color.Red
            h.Box.BorderExStyle = EmfBoxControl.EmfBox.BorderExStyleConstants.Colored
            Using shot As Bitmap = Screen(h)
                ' These are the outer left and right columns of the box, both at row 20.
                Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(0, 20).ToArgb())
                Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(shot.Width - 1, 20).ToArgb())
            End Using
            ' The border must be repainted at the new 150 by 80 size. Row 79, the new bottom edge,
            ' must then show both the border colour and the background, as a dash pattern does.
            h.Box.Size = New Size(150, 80)
            h.Box.BorderExStyle = EmfBoxControl.EmfBox.BorderExStyleConstants.ColoredDash
            Using shot As Bitmap = Screen(h)
                Assert.Equal(New Size(150, 80), shot.Size)
                Assert.Contains(Color.Red.ToArgb(), Enumerable.Range(0, 20).Select(Function(x) shot.GetPixel(x, 79).ToArgb()))
                Assert.Contains(h.Box.BackColor.ToArgb(), Enumerable.Range(0, 20).Select(Function(x) shot.GetPixel(x, 79).ToArgb()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EveryBorderStyleIsPainted()
        Using h As New Host()
            h.Box.BorderColor = Color.Blue
            ' Every extended style is tried with each of the three plain border styles.
            For Each s As EmfBoxControl.EmfBox.BorderExStyleConstants In [Enum].GetValues(GetType(EmfBoxControl.EmfBox.BorderExStyleConstants))
                For Each b As BorderStyle In {BorderStyle.None, BorderStyle.FixedSingle, BorderStyle.Fixed3D}
                    h.Box.BorderStyle = b
                    h.Box.BorderExStyle = s
                    Using shot As Bitmap = Screen(h)
                        Dim edge As Integer = shot.GetPixel(0, 30).ToArgb()
                        If s = EmfBoxControl.EmfBox.BorderExStyleConstants.None AndAlso b = BorderStyle.None Then
                            Assert.Equal(h.Box.BackColor.ToArgb(), edge)
                        ElseIf s >= EmfBoxControl.EmfBox.BorderExStyleConstants.Colored Then
                            Assert.NotEqual(h.Box.BackColor.ToArgb(), shot.GetPixel(0, 0).ToArgb())
                        Else
                            Assert.NotEqual(h.Box.BackColor.ToArgb(), edge)
                        End If
                    End Using
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub BorderStyleIsKeptUnderAnExtendedStyleAndEmptyColoursAreIgnored()
        Using h As New Host()
            h.Box.BorderExStyle = EmfBoxControl.EmfBox.BorderExStyleConstants.VisualStyle2
            h.Box.BorderStyle = BorderStyle.FixedSingle
            Assert.Equal(BorderStyle.FixedSingle, h.Box.BorderStyle)
            ' VisualStyle2 with FixedSingle makes the outer size 4 pixels larger than the client,
            ' 2 per side. After the extended style is cleared, FixedSingle's 2 remains, so the
            ' plain style was kept.
            Assert.Equal(New Size(4, 4), h.Box.Size - h.Box.ClientSize)
            h.Box.BorderExStyle = EmfBoxControl.EmfBox.BorderExStyleConstants.None
            Assert.Equal(New Size(2, 2), h.Box.Size - h.Box.ClientSize)
            h.Box.BorderColor = Color.Green
            ' Both Color.Empty assignments are ignored, so BorderColor stays Green and ForeColor
            ' keeps its default Black.
            h.Box.BorderColor = Color.Empty
            h.Box.ForeColor = Color.Empty
            Assert.Equal(Color.Green, h.Box.BorderColor)
            Assert.Equal(Color.Black, h.Box.ForeColor)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordsAreRejectedAndTheReminderStays()
        Using h As New Host()
            Assert.Equal("Password is not set.", h.Box.Password)
            For Each p As String In {"", "ENHMF", "ENHMFOKX", "ENHMFNO", "XNHMFOK"}
                h.Box.Password = p
                Assert.Equal("Password is not set.", h.Box.Password)
            Next
            h.Box.InternalLocation = False
            ' With InternalLocation off, a wrong value is placed where SaveSetting stores settings
            ' for EmfBoxControl. The Finally removes it so later tests do not see it.
            SaveSetting("EmfBoxControl", "Settings", "Password", "WRONGPW")
            Try
                h.Box.StartDraw(0, 0, 10, 10)
                h.Box.EndDraw()
                h.Box.Copy()
                h.Box.CopyBitmap()
                h.Box.SaveEmf(h.TempFile(".emf"))
                h.Box.SaveBitmap(h.TempFile(".bmp"))
                h.Box.EmfPicture.Dispose()
                h.Box.BmpPicture.Dispose()
            Finally
                DeleteSetting("EmfBoxControl", "Settings", "Password")
            End Try
            ' Six outputs give six reminders: Copy, CopyBitmap, SaveEmf, SaveBitmap, EmfPicture
            ' and BmpPicture. StartDraw and EndDraw show none.
            Assert.Equal(6, h.Reminders())
            Assert.Contains(h.Messages, Function(m) m.Contains("Copyメソッドが実行されました。"))
            Assert.Equal("Password is not set.", h.Box.Password)
        End Using
    End Sub

    <Fact>
    Public Sub VersionIsTheLibrarysMajorAndMinor()
        Using h As New Host()
            h.Box.Version = "9.9"
            ' The setter is ignored; the getter still reports the library's own major and minor
            ' version.
            Assert.Equal("3.3", h.Box.Version)
        End Using
    End Sub

    <Fact>
    Public Sub ToolboxBitmapIsFound()
        ' The ToolboxBitmap attribute must resolve, through the EmfBox type, to an image of 16 by
        ' 16.
        Dim attr = CType(Attribute.GetCustomAttribute(GetType(EmfBoxControl.EmfBox), GetType(ToolboxBitmapAttribute)), ToolboxBitmapAttribute)
        Using img As Image = attr.GetImage(GetType(EmfBoxControl.EmfBox))
            Assert.Equal(New Size(16, 16), img.Size)
        End Using
    End Sub
End Class
