' A short program that shows an EmfBox, draws a sample with it and saves what it drew:
' every path on the command line that ends in .eps gets the EPS output (EPSFileName), any
' other gets the metafile (SaveEmf).
Public Class SampleForm
    Inherits Form

    ''' <summary>
    ''' The box fills the whole form, so the drawing's scale below spreads over the form's 420 by
    ''' 320 client area.
    ''' </summary>
    Private ReadOnly Box As New EmfBoxControl.EmfBox()
    Private ReadOnly Paths() As String

    Public Sub New(ByVal paths() As String)
        Me.Paths = paths
        Text = "EmfBox example"
        ClientSize = New Size(420, 320)
        Box.Dock = DockStyle.Fill
        Controls.Add(Box)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        For Each p As String In Paths
            ' The extension test ignores case. EPSFileName is set before StartDraw because
            ' StartDraw is where the EPS file is begun (see EachStartDrawBeginsItsEpsFileAgain).
            If p.ToLower().EndsWith(".eps") Then Box.EPSFileName = p
        Next
        ' X runs from 0 at the left to 14 at the right. Y runs from 10 at the top down to 0 at the
        ' bottom, so larger Y values are higher.
        Box.StartDraw(0, 10, 14, 0)
        Box.DrawWidth = 2
        Box.ForeColor = Color.Navy
        Box.DrawRectangle(0.5, 9.5, 13.5, 0.5)
        Box.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Solid
        Box.FillColor = Color.Gold
        Box.DrawEllipse(1, 9, 5, 6)
        Box.FillColor = Color.LightGreen
        ' The box spans 7 to 11 across and 5 to 9 up. The last two points lie on its edge: (11, 7)
        ' at the right middle and (9, 9) at the top middle.
        Box.DrawPie(7, 9, 11, 5, 11, 7, 9, 9)
        Box.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.DiagonalCross
        Box.FillColor = Color.Firebrick
        Box.DrawRoundRect(11, 9, 13.5, 6.5, 1, 1)
        Box.FillStyle = EmfBoxControl.EmfBox.FillStyleConstants.Transparent
        Box.ForeColor = Color.Red
        Box.DrawWidth = 1
        For x As Single = 1 To 13
            ' This runs thirteen times, for x = 1 to 13. Y stays between 1 and 4; for x = 1 it is
            ' 2.5 + 1.5 × sin 0.5 ≈ 3.22.
            Box.AddData(x, 2.5! + 1.5! * CSng(System.Math.Sin(x / 2)))
        Next
        ' This takes no points of its own and draws those gathered by AddData above.
        Box.DrawPolyline()
        Box.ForeColor = Color.Blue
        Box.DrawMarkers(0.2, EmfBoxControl.EmfBox.MarkerConstants.Circle)
        Box.ForeColor = Color.Black
        Box.FontName = "DejaVu Sans"
        Box.FontSize = 14
        Box.DrawText(1, 5, "EmfBox sample")
        Box.EndDraw()
        ' Saving comes only after EndDraw has finished the recording. Every path not ending in
        ' .eps is written as a metafile.
        For Each p As String In Paths
            If Not p.ToLower().EndsWith(".eps") Then Box.SaveEmf(p)
        Next
    End Sub
End Class

Module Program
    <STAThread()> _
    Sub Main(ByVal args() As String)
        Application.Run(New SampleForm(args))
    End Sub
End Module
