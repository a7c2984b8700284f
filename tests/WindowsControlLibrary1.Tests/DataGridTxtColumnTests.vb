''' <summary>
''' Checks DataGridTxtColumn inside a shown UserDateGrid over a three-row table. It checks that note
''' cells draw text, and that each edit goes through the single DataGridTxt box, which is visible
''' during an edit and hidden after EndEdit. A committed edit must reach the DataTable and an
''' aborted one must not. The preferred height must grow with a line break. It measures that height
''' through the nested Column subclass, which can call the protected GetPreferredHeight with the
''' grid's Graphics.
''' </summary>
Public Class DataGridTxtColumnTests
    Private Class Column
        Inherits DataGridTxtColumn
        Public Function Height(text As String) As Integer
            Return GetPreferredHeight(DataGridTableStyle.DataGrid.CreateGraphics(), text)
        End Function
    End Class

    <Fact>
    Public Sub EditsTextInAMultiLineBox()
        Dim t As New DataTable("notes")
        t.Columns.Add("id")
        t.Columns.Add("note")
        For Each n In {"one", "two", "three"}
            t.Rows.Add(n, n)
        Next
        Dim notes = Function() t.Rows.Cast(Of DataRow).Select(Function(r) r(1))
        Dim col As New Column With {.MappingName = "note"}
        Dim ts As New DataGridTableStyle With {.MappingName = "notes"}
        ts.GridColumnStyles.Add(New DataGridTextBoxColumn With {.MappingName = "id"})
        ts.GridColumnStyles.Add(col)
        Dim g As New UserDateGrid With {.Dock = DockStyle.Fill}
        g.TableStyles.Add(ts)
        g.DataSource = t
        Dim f As New Form
        f.Controls.Add(g)
        f.Show()
        Dim shot As New Bitmap(g.Width, g.Height)
        g.DrawToBitmap(shot, New Rectangle(Point.Empty, g.Size))
        Dim cell = g.GetCellBounds(0, 1)
        ' Samples one row of pixels through the middle of row 0's note cell. Between 1 and width-1
        ' dark pixels means text was drawn without the whole cell being dark.
        Dim dark = Enumerable.Range(cell.Left, cell.Width).Count(Function(x) shot.GetPixel(x, cell.Top + cell.Height \ 2).GetBrightness() < 0.5)
        Assert.InRange(dark, 1, cell.Width - 1)
        Dim typeIn = Sub(text As String, abort As Boolean)
                         g.BeginEdit(col, 0)
                         Dim box = g.Controls.OfType(Of DataGridTxt).Single()
                         Assert.True(box.Visible)
                         box.Text = text
                         g.EndEdit(col, 0, abort)
                         Assert.False(box.Visible)
                     End Sub
        ' Moving onto the column without an edit writes nothing back.
        g.CurrentCell = New DataGridCell(0, 1)
        g.CurrentCell = New DataGridCell(1, 1)
        Assert.Equal({"one", "two", "three"}, notes())
        typeIn("one" & vbCrLf & "two", False)
        g.CurrentCell = New DataGridCell(2, 1)
        Assert.Equal({"one" & vbCrLf & "two", "two", "three"}, notes())
        typeIn("lost", True)
        ' The aborted edit leaves row 0 holding the two-line value committed before it.
        Assert.Equal("one" & vbCrLf & "two", t.Rows(0)(1))
        Assert.True(col.Height("a" & vbCrLf & "b") > col.Height("a"))
        f.Close()
    End Sub
End Class
