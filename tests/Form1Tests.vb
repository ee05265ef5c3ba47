Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Public Class Form1Tests

    ' Reaches a Friend control or a Private member of Form1, which the tests can't name.
    Private Shared Function Member(form As GpsPlot.Form1, name As String) As Object
        Return GetType(GpsPlot.Form1).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    Private Shared Function OpenForm() As GpsPlot.Form1
        Dim form As New GpsPlot.Form1()
        form.Show()
        Application.DoEvents()
        Return form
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
        CType(Member(form, "ExitXToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Application.DoEvents()
        Assert.True(form.IsDisposed)
    End Sub

End Class
