Imports System.Data
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Xunit

Public Class Form1Tests

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ' Three points, much wider than high: 1 and 2 on one latitude, 3 north of their middle.
    Private Shared ReadOnly Points As String() =
        {"point,latitude,longitude", "1,35.0000,139.000", "2,35.0000,139.004", "3,35.0005,139.002"}

    ' Reaches a Friend control or a Private field of Form1, which the tests can't name.
    Private Shared Function Member(form As GpsPlot.Form1, name As String) As Object
        ' A VB WithEvents control shows up through reflection as a non-public property, so the
        ' property lookup comes first. A plain field such as dt falls through to GetField, and a
        ' name that is neither makes GetValue fail on Nothing.
        Dim control = GetType(GpsPlot.Form1).GetProperty(name, Hidden)
        If control IsNot Nothing Then Return control.GetValue(form)
        Return GetType(GpsPlot.Form1).GetField(name, Hidden).GetValue(form)
    End Function

    Private Shared Function OpenForm() As GpsPlot.Form1
        Dim form As New GpsPlot.Form1()
        ' Show followed by DoEvents lets the messages that the new window has queued be handled
        ' before a test reads its controls or plot.
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Private Shared Function CsvFile(ParamArray lines As String()) As String
        ' Each file gets its own random folder, so every call can keep the name points.csv without
        ' clashing with earlier files.
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim name = Path.Combine(folder, "points.csv")
        File.WriteAllLines(name, lines)
        Return name
    End Function

    ' Types a path into Source and presses Enter. Gives the text of the message box that this
    ' opened, closed by a timer, or Nothing.
    Private Shared Function Load(form As GpsPlot.Form1, name As String) As String
        Dim message As String = Nothing
        Dim source As TextBox = Member(form, "TextBoxFilename")
        source.Text = name
        ' This Windows Forms timer ticks on the UI thread while the modal box pumps messages. That
        ' is the only thing that closes the box and lets the key press below return.
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick,
                Sub()
                    ' The box is taken to be whichever open form is not a Form1, and its text
                    ' comes from that form's private msgbox_text field.
                    Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(open) TypeOf open IsNot GpsPlot.Form1)
                    ' Ticks that come before any box is open do nothing, and the timer keeps
                    ' ticking.
                    If box Is Nothing Then Return
                    message = box.GetType().GetField("msgbox_text", Hidden).GetValue(box)
                    box.Close()
                End Sub
            closer.Start()
            ' The protected OnKeyDown is invoked to raise KeyDown as Enter without needing focus.
            ' If no box opens, the call returns, the timer is disposed and message stays Nothing.
            GetType(Control).GetMethod("OnKeyDown", Hidden).Invoke(source, {New KeyEventArgs(Keys.Enter)})
        End Using
        Return message
    End Function

    Private Shared Function Plot(form As GpsPlot.Form1) As Bitmap
        Return CType(Member(form, "PictureBox1"), PictureBox).Image
    End Function

    Private Shared Function IsColour(plot As Bitmap, x As Integer, y As Integer, colour As Color) As Boolean
        Return plot.GetPixel(x, y).ToArgb() = colour.ToArgb()
    End Function

    ' The row of the dot's middle that touches the left margin, 40 px in.
    Private Shared Function LeftMarginDotRow(image As Bitmap) As Integer
        ' Column 40 is scanned from the top for the first red pixel. Adding 1 steps from the dot's
        ' top edge to its middle row. First throws if the column has no red at all.
        Return Enumerable.Range(0, image.Height).First(Function(row) IsColour(image, 40, row, Color.Red)) + 1
    End Function

    <Fact>
    Public Sub StartShowsGridPresetAndChoices()
        Dim form = OpenForm()
        Dim grid As ComboBox = Member(form, "ComboBoxGrid")
        Assert.Equal("GPS plotter", form.Text)
        Assert.Equal("20", grid.Text)
        Assert.Equal({"10", "15", "20", "30", "40", "50", "100", "150", "200"}, grid.Items.Cast(Of String)())
        form.Close()
    End Sub

    <Fact>
    Public Sub FileExitClosesWindow()
        Dim form = OpenForm()
        ' DoEvents lets the close finish before the test checks that the shown form was disposed.
        CType(Member(form, "ExitXToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Application.DoEvents()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub EnterInSourcePlotsEachPointFittedNorthUp()
        Dim form = OpenForm()
        Assert.Null(Load(form, CsvFile(Points)))
        Dim image = Plot(form)
        ' Points 1 and 2 touch the 40 px side margins at one height, below the middle; point 3
        ' sits in the middle, as far above it.
        Dim y = LeftMarginDotRow(image)
        ' Pixel rows grow downward. The latitudes span 35.0000 to 35.0005 around a middle of
        ' 35.00025, so points 1 and 2 lie 0.00025 degrees south of it and are drawn below the
        ' middle.
        Assert.True(y > image.Height \ 2)
        Assert.True(IsColour(image, image.Width - 40, y, Color.Red))
        ' Height - y mirrors the dot row about the middle, which is where point 3 lands, 0.00025
        ' degrees north.
        Assert.True(IsColour(image, image.Width \ 2, image.Height - y, Color.Red))
        ' A single point has no extent to fit and sits in the middle.
        Assert.Null(Load(form, CsvFile("point,latitude,longitude", "1,35.6812,139.7671")))
        Assert.True(IsColour(Plot(form), Plot(form).Width \ 2, Plot(form).Height \ 2, Color.Red))
        form.Close()
    End Sub

    <Fact>
    Public Sub AnotherGridRedrawsWithThatSpacing()
        Dim form = OpenForm()
        Load(form, CsvFile(Points))
        ' Column 20 lies on a line of the 20-pixel grid but not of the 50-pixel one, while column
        ' 50 lies on the latter.
        Assert.True(IsColour(Plot(form), 20, 33, Color.LightGray))
        CType(Member(form, "ComboBoxGrid"), ComboBox).SelectedItem = "50"
        Assert.True(IsColour(Plot(form), 50, 33, Color.LightGray))
        Assert.False(IsColour(Plot(form), 20, 33, Color.LightGray))
        ' Loading a file while the grid reads 0 returns, and does not hang.
        CType(Member(form, "ComboBoxGrid"), ComboBox).Text = "0"
        ' Wait returns False after 5 seconds, so a load that never finishes fails the test instead
        ' of blocking it.
        Assert.True(Task.Run(Sub() Load(form, CsvFile(Points))).Wait(5000))
        form.Close()
    End Sub

    <Fact>
    Public Sub ResizeRedrawsToTheNewSize()
        Dim form = OpenForm()
        Load(form, CsvFile(Points))
        form.Size = New Size(500, 400)
        Application.DoEvents()
        Dim box As PictureBox = Member(form, "PictureBox1")
        ' The image must be rebuilt at the new box size. Point 2 should still touch the right
        ' margin on the row found at the left.
        Assert.Equal(box.Size, box.Image.Size)
        Assert.True(IsColour(box.Image, box.Width - 40, LeftMarginDotRow(box.Image), Color.Red))
        form.Close()
    End Sub

    <Fact>
    Public Sub PointsAreMetresFromTheCentre()
        Dim form = OpenForm()
        Load(form, CsvFile(Points))
        ' The private dt field is reached through Member's GetField fallback.
        Dim rows = CType(Member(form, "dt"), DataTable).Rows
        ' 0.004 degrees of longitude at 35 degrees north, and 0.0005 degrees of latitude.
        Assert.Equal(364.64, rows(1)("x") - rows(0)("x"), 2)
        ' Point 3 is north of point 1 yet has the smaller y, so y grows southward while x grows
        ' eastward. The 2 rounds each side to two decimals before comparing.
        Assert.Equal(55.63, rows(0)("y") - rows(2)("y"), 2)
        form.Close()
    End Sub

    <Fact>
    Public Sub RejectedFilesGiveTheirMessageAndNoNewPlot()
        Dim form = OpenForm()
        Load(form, CsvFile(Points))
        Dim image = Plot(form)
        ' The message is compared word for word, so its wording has to stay exactly as shown.
        Assert.Equal("file format error, file does not contains 'latitude'",
                     Load(form, CsvFile("point,lat,longitude", "1,35,139", "2,35.1,139.1", "3,35.2,139.3")))
        form.Size = New Size(500, 400)
        Assert.Equal("file format error, file does not contains 'longitude'", Load(form, CsvFile("point,latitude", "1,35")))
        form.Size = New Size(600, 450)
        Assert.Equal("cannot fill data table, maybe filename error", Load(form, CsvFile(Points) & ".missing"))
        Assert.Equal("cannot fill data table, maybe filename error", Load(form, Path.Combine(Path.GetTempPath(), "a]b.csv")))
        ' Same checks object identity. Neither the rejected files nor the resizes between them
        ' replaced the bitmap drawn for the first, good file.
        Assert.Same(image, Plot(form))
        form.Close()
    End Sub

End Class
