Public Class SmokeTests
    <Fact>
    Public Sub RecordsAndSaves()
        Using h As New Host()
            h.Box.StartDraw(0, 0, 10, 10)
            h.Box.DrawLine(1, 1, 9, 9)
            h.Box.EndDraw()
            Dim r = h.Records()
            Assert.Equal(1, r(0).Type)
            Assert.Equal(1, h.Reminders())
            Console.WriteLine(String.Join(",", h.Messages))
        End Using
    End Sub
End Class
