<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An EmfBox on a shown form. A timer closes every message box the control opens and keeps
''' its caption and text, so tests run behind the shareware reminder and the other messages.
''' </summary>
Friend Class Host
    Implements IDisposable

    Public Const Reminder As String = "拡張メタファイルボックスコントロール"
    Public ReadOnly Form As New Form()
    Public ReadOnly Box As New EmfBoxControl.EmfBox()
    Public ReadOnly Messages As New List(Of String)
    Private WithEvents Closer As New Timer() With {.Interval = 20}
    Private ReadOnly Files As New List(Of String)

    Public Sub New()
        Form.ClientSize = New Size(260, 180)
        Box.Location = New Point(20, 20)
        Box.ClientSize = New Size(200, 100)
        Form.Controls.Add(Box)
        Form.Show()
        Application.DoEvents()
        Closer.Start()
    End Sub

    Private Sub Closer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Closer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If f IsNot Form AndAlso f.Modal Then
                Dim field = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(f.Text & "|" & If(field Is Nothing, "", CStr(field.GetValue(f))))
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>How many of the closed message boxes were the shareware reminder.</summary>
    Public Function Reminders() As Integer
        Return Messages.Where(Function(m) m.StartsWith(Reminder & "|")).Count()
    End Function

    Public Function TempFile(ByVal ext As String) As String
        Dim p As String = Path.Combine(Path.GetTempPath(), "emfbox-" & Guid.NewGuid().ToString("N") & ext)
        Files.Add(p)
        Return p
    End Function

    ''' <summary>The finished drawing as EMF records, through SaveEmf.</summary>
    Public Function Records() As List(Of EmfRecord)
        Dim p As String = TempFile(".emf")
        Box.SaveEmf(p)
        Return EmfRecord.Read(p)
    End Function

    ''' <summary>The colours (ARGB) at these points of the control's client area on the screen.</summary>
    Public Function ShownAt(ByVal ParamArray points() As Point) As Integer()
        Box.Refresh()
        Application.DoEvents()
        Using shot As New Bitmap(Box.ClientSize.Width, Box.ClientSize.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                g.CopyFromScreen(Box.PointToScreen(Point.Empty), Point.Empty, shot.Size)
            End Using
            Return points.Select(Function(p) shot.GetPixel(p.X, p.Y).ToArgb()).ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Box.hdc() <> 0 Then Box.EndDraw()
        Closer.Stop()
        Form.Close()
        Form.Dispose()
        Application.DoEvents()
        For Each f As String In Files
            If File.Exists(f) Then File.Delete(f)
        Next
    End Sub
End Class

''' <summary>One record of an EMF file: its type and its parameters as 32-bit values.</summary>
Friend Class EmfRecord
    Public Type As Integer
    Public Bytes() As Byte

    Public Function Int(ByVal index As Integer) As Integer
        Return BitConverter.ToInt32(Bytes, 8 + 4 * index)
    End Function

    Public Shared Function Read(ByVal fileName As String) As List(Of EmfRecord)
        Dim b() As Byte = File.ReadAllBytes(fileName)
        Dim list As New List(Of EmfRecord)
        Dim off As Integer = 0
        Do While off + 8 <= b.Length
            Dim size As Integer = BitConverter.ToInt32(b, off + 4)
            Dim r As New EmfRecord With {.Type = BitConverter.ToInt32(b, off)}
            ReDim r.Bytes(size - 1)
            Array.Copy(b, off, r.Bytes, 0, size)
            list.Add(r)
            off += size
        Loop
        Return list
    End Function

    Public Shared Function Types(ByVal list As List(Of EmfRecord)) As List(Of Integer)
        Return list.Select(Function(r) r.Type).ToList()
    End Function
End Class
