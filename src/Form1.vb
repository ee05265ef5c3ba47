' Reads a table of points from a text or CSV file through the ODBC text driver and draws it as a
' scaled map in PictureBox1. Opening a file, from the menu or by pressing Enter in the file box,
' runs TablePlot. TablePlot fills the shared DataTable dt, adds x and y columns and checks for the
' required columns before it calls plotPoints. plotPoints turns latitude and longitude into metres
' from the centre of the data, fits them to the box and draws a grid, markers and labels. Resizing
' the form or changing the grid redraws from dt without reading the file again.
Option Explicit On

Public Class Form1

    Private gpsPoints() As GPSdata
    Private Structure GPSdata
        Dim num As Integer
        Dim latitude As Double
        Dim longitude As Double
        Dim xm As Double
        Dim ym As Double
        Dim xd As Integer
        Dim yd As Integer
    End Structure

    Private fileNum As Integer = FreeFile()
    Private con As System.Data.Odbc.OdbcConnection
    Private da As System.Data.Odbc.OdbcDataAdapter
    ''' <summary>
    ''' Starts empty, so resize or grid events that fire before a file is loaded see no rows and
    ''' draw nothing.
    ''' </summary>
    Private dt As New DataTable()

    ''' <summary>
    ''' Draws a fresh bitmap each time: it computes metre offsets from the degree extents, picks one
    ''' scale for both axes that fits the box less an 80 px margin, and then places each point so
    ''' the data centre lands on the box centre.
    ''' </summary>
    Private Sub plotPoints()
        Dim maxE As Double, minE As Double, meanE As Double
        Dim maxN As Double, minN As Double, meanN As Double
        Dim x As Double, y As Double
        Dim i As Integer
        Dim plotScale As Double, ratio As Double, ratio2 As Double
        Dim gx As Double, gy As Double
        Dim bgX As Integer = 80
        Dim bgY As Integer = 80
        Dim grid As Integer

        Dim count As Integer = dt.Rows.Count
        ' The grid spacing is in pixels. Text that is not a whole non-negative number makes Parse
        ' throw here.
        grid = UInteger.Parse(ComboBoxGrid.Text)

        ' A minimised window gives a zero-size box, and Bitmap rejects a zero width or height. A
        ' grid of 0 would never end the grid-line loops, and a table without rows has no extent.
        If grid = 0 OrElse count = 0 OrElse PictureBox1.Width <= 0 OrElse PictureBox1.Height <= 0 Then
            Exit Sub
        End If

        Dim bmp As New Bitmap(PictureBox1.Width, PictureBox1.Height)
        Dim fig As Graphics = Graphics.FromImage(bmp)
        Dim labelFont As New Font("MS UI Gothic", 10)

        maxE = dt.Compute("max(longitude)", Nothing)
        minE = dt.Compute("min(longitude)", Nothing)
        maxN = dt.Compute("max(latitude)", Nothing)
        minN = dt.Compute("min(latitude)", Nothing)
        '中央からの座標への変換
        meanE = (maxE + minE) / 2
        ' The centre is the midpoint of the bounding box, not the average of the points, so the
        ' cloud sits centred however the points are spread.
        meanN = (maxN + minN) / 2
        Debug.Print("Emax, Emin = " + maxE.ToString() + ", " + minE.ToString())
        Debug.Print("Nmax, Nmin = " + maxN.ToString() + ", " + minN.ToString())
        Debug.Print("Emean, Nmean = " + meanE.ToString() + ", " + meanN.ToString())

        'x,y座標への変換
        For i = 0 To count - 1
            x = dt.Rows(i).Item("longitude")
            y = dt.Rows(i).Item("latitude")
            ' 1 degree = 60 nautical miles = 60*1852 = 111120 meters
            dt.Rows(i).Item("x") = (x - meanE) * 60 * 1519.319352
            ' The y axis is flipped (mean minus latitude) so that north points up on the screen.
            ' Both axes are measured from the centre of the bounding box. For example, a point
            ' 0.001 degrees east of centre gets x ≈ 91.16 m.
            dt.Rows(i).Item("y") = (meanN - y) * 60 * 1854.38805
        Next

        maxE = dt.Compute("max(x)", Nothing)
        minE = dt.Compute("min(x)", Nothing)
        maxN = dt.Compute("max(y)", Nothing)
        minN = dt.Compute("min(y)", Nothing)
        ' Extents in metres. gx or gy is 0 when every point shares one longitude or one latitude.
        gx = maxE - minE
        gy = maxN - minN
        Debug.Print("Emax, Emin = " + maxE.ToString() + ", " + minE.ToString())
        Debug.Print("Nmax, Nmin = " + maxN.ToString() + ", " + minN.ToString())
        Debug.Print("Ewidth, Nheight = " + gx.ToString() + ", " + gy.ToString())

        ' Compares the aspect of the drawable area with the aspect of the data. For example, an
        ' 880x580 box leaves 800x500 (ratio 1.6). Data 400 m by 100 m has ratio 4, so width limits
        ' the plot and the scale is 800/400 = 2 px/m. The height then uses 200 px of the 500
        ' available. If gx is 0 but gy is not, ratio2 is 0 and height decides. If gy is 0, ratio2
        ' is infinite and width decides.
        ratio = (PictureBox1.Size.Width - bgX) / (PictureBox1.Size.Height - bgY)
        ratio2 = gx / gy
        If gx = 0 AndAlso gy = 0 Then
            ' A single point, or points that all lie on one spot, has no extent to fit. It is drawn
            ' in the middle at 1 px per metre.
            plotScale = 1
        ElseIf ratio > ratio2 Then
            plotScale = (PictureBox1.Size.Height - bgY) / gy
        Else
            plotScale = (PictureBox1.Size.Width - bgX) / gx
        End If
        Debug.Print("scale = " + plotScale.ToString())

        ' Grid lines start at pixel 0 and run to the form's size; the bitmap clips anything past
        ' the box.
        For i = 0 To Me.Size.Width Step grid
            fig.DrawLine(Pens.LightGray, i, 0, i, Me.Size.Height)
        Next
        For i = 0 To Me.Size.Height Step grid
            fig.DrawLine(Pens.LightGray, 0, i, Me.Size.Width, i)
        Next
        ' Converts one grid step back to metres; with grid 20 and scale 2 the label reads 10.00
        ' m/grid.
        fig.DrawString("Scale: " & (grid / plotScale).ToString("f2") & " m/grid", labelFont, Brushes.Black, 5, 10)
        For i = 0 To count - 1
            x = dt.Rows(i).Item("x")
            y = dt.Rows(i).Item("y")
            ' The two margin terms add up to half the box width, so x = 0 (the data centre) lands
            ' at the box middle, e.g. 440 in an 880 px box.
            x = x * plotScale + bgX / 2
            x = x + (PictureBox1.Size.Width - bgX) / 2
            y = y * plotScale + bgY / 2
            y = y + (PictureBox1.Size.Height - bgY) / 2
            ' Converting to Integer rounds to the nearest pixel.
            Dim xd As Integer = x
            Dim yd As Integer = y
            ' A 3x3 square centred on the rounded position.
            fig.FillRectangle(Brushes.Red, xd - 1, yd - 1, 3, 3)
            fig.DrawString(dt.Rows(i).Item("point"), labelFont, Brushes.Blue, xd + 2, yd + 2)
            Debug.Print("point=" & dt.Rows(i).Item("point") & ", x=" & x.ToString() & ", y=" & y.ToString())
        Next
        labelFont.Dispose()
        fig.Dispose()
        ' The new bitmap is assigned before the old one is disposed, so the box never shows a
        ' disposed image.
        Dim oldImage As Image = Me.PictureBox1.Image
        Me.PictureBox1.Image = bmp
        If oldImage IsNot Nothing Then
            oldImage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The file's folder becomes the ODBC data source and its file name becomes the table name. On
    ''' success the data is plotted; file and ODBC errors end in a message box.
    ''' </summary>
    Private Sub TablePlot()
        Dim selectSQL As String
        Dim connectionString As String

        Try
            connectionString = "Driver={Microsoft Text Driver (*.txt; *.csv)};Dbq=" _
            & System.IO.Path.GetDirectoryName(TextBoxFilename.Text) & ";Extensions=asc,csv,tab,txt;"
            con = New System.Data.Odbc.OdbcConnection(connectionString)

            ' A ']' would close the bracketed table name in the query early, so such names are
            ' turned away.
            If System.IO.Path.GetFileName(TextBoxFilename.Text).Contains("]") Then
                MsgBox("cannot fill data table, maybe filename error", MsgBoxStyle.Critical)
                Exit Sub
            End If
            selectSQL = "SELECT * FROM [" & System.IO.Path.GetFileName(TextBoxFilename.Text) & "]"
            da = New System.Data.Odbc.OdbcDataAdapter(selectSQL, con)
            ' A new table for each load drops the rows and columns of any earlier file.
            dt = New System.Data.DataTable()
            da.Fill(dt)
            ' The x and y columns hold metre values that are rewritten on every redraw. A file that
            ' is turned away has its rows cleared, so a later resize or Grid change draws nothing.
            If Not dt.Columns.Contains("x") Then
                dt.Columns.Add("x", GetType(Double))
                dt.Columns.Add("y", GetType(Double))
            End If
            If Not dt.Columns.Contains("point") Then
                dt.Clear()
                MsgBox("file format error, file does not contains 'point'", MsgBoxStyle.Critical)
                Exit Sub
            End If
            If Not dt.Columns.Contains("latitude") Then
                dt.Clear()
                MsgBox("file format error, file does not contains 'latitude'", MsgBoxStyle.Critical)
                Exit Sub
            End If
            If Not dt.Columns.Contains("longitude") Then
                dt.Clear()
                MsgBox("file format error, file does not contains 'longitude'", MsgBoxStyle.Critical)
                Exit Sub
            End If
            plotPoints()
        Catch et As IO.FileNotFoundException
            MsgBox("file not found", MsgBoxStyle.Critical)
        Catch odbcEx As Odbc.OdbcException
            MsgBox("cannot fill data table, maybe filename error", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' If the dialog is cancelled, whatever path is already in the box is loaded again.
    ''' </summary>
    Private Sub OpenOToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenOToolStripMenuItem.Click
        Dim fileNum As Integer = FreeFile()

        If TextBoxFilename.Text = "" Then
            ' Gives the dialog a starting location when no path has been entered yet.
            OpenFileDialog1.FileName = "C:\"
        Else
            OpenFileDialog1.FileName = TextBoxFilename.Text
        End If
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBoxFilename.Text = OpenFileDialog1.FileName
        End If

        If TextBoxFilename.TextLength = 0 Then
            Exit Sub
        End If

        TablePlot()

    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Sets a default grid of 20 px per line.
        ComboBoxGrid.Text = "20"
        ComboBoxGrid.Items.Add("10")
        ComboBoxGrid.Items.Add("15")
        ComboBoxGrid.Items.Add("20")
        ComboBoxGrid.Items.Add("30")
        ComboBoxGrid.Items.Add("40")
        ComboBoxGrid.Items.Add("50")
        ComboBoxGrid.Items.Add("100")
        ComboBoxGrid.Items.Add("150")
        ComboBoxGrid.Items.Add("200")
    End Sub

    ''' <summary>
    ''' Redraws from the loaded table with the new grid spacing; the file is not read again.
    ''' </summary>
    Private Sub ComboBoxGrid_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxGrid.SelectedValueChanged
        If dt.Rows.Count > 0 Then
            plotPoints()
        End If
    End Sub

    Private Sub Form1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        If dt.Rows.Count > 0 Then
            plotPoints()
        End If
    End Sub

    Private Sub ExitXToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitXToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Enter loads the typed path directly, without the dialog.
    ''' </summary>
    Private Sub TextBoxFilename_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxFilename.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                If TextBoxFilename.TextLength > 0 Then
                    TablePlot()
                End If
        End Select
    End Sub

    Private Sub TextBoxFilename_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBoxFilename.KeyPress
        ' Marks the Enter character as handled so the text box does nothing more with it; loading
        ' is done in KeyDown.
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
        End If
    End Sub

End Class
