''' <summary>
''' Hands imageForm.datagridclick and getImage.a single-row tables whose photo column holds a 4-by-3
''' PNG, DBNull or bytes that are no image. A decoded picture must show its 4-pixel width or 3-pixel
''' height, and anything else must leave Image null. Rows go in both as DataRow and as DataRowView,
''' and each bad value follows a good picture so that the clearing shows. The form test also checks
''' the size and size mode given to the constructor, and that only the button captioned 关闭 is usable
''' and hides the form.
''' </summary>
Public Class PictureTests
    Private Shared Function Png() As Byte()
        Dim ms As New MemoryStream
        Call New Bitmap(4, 3).Save(ms, Imaging.ImageFormat.Png)
        Return ms.ToArray()
    End Function

    Private Shared Function Row(value As Object) As DataRow
        Dim t As New DataTable
        t.Columns.Add("photo", GetType(Object))
        ' The column is typed Object so that it can hold a byte array or DBNull; Rows.Add returns
        ' the new row.
        Return t.Rows.Add(value)
    End Function

    Private Shared Function Picture(f As Form) As PictureBox
        Return f.Controls.OfType(Of PictureBox).Single()
    End Function

    <Fact>
    Public Sub ImageFormShowsARowsPicture()
        Dim f As New imageForm(PictureBoxSizeMode.StretchImage, True, 200, 250) With {.imagefield = "photo"}
        f.datagridclick(Row(Png()))
        Assert.Equal(4, Picture(f).Image.Width)
        f.datagridclick(CType(Nothing, DataRow))
        Assert.Null(Picture(f).Image)
        f.datagridclick(Row(Png()).Table.DefaultView(0))
        Assert.Equal(3, Picture(f).Image.Height)
        For Each bad In {DBNull.Value, New Byte() {1, 2, 3}}
            f.datagridclick(Row(Png()))
            f.datagridclick(Row(bad).Table.DefaultView(0))
            Assert.Null(Picture(f).Image)
        Next
        f.Show()
        Assert.Equal(PictureBoxSizeMode.StretchImage, Picture(f).SizeMode)
        Assert.Equal(New Size(200, 250), f.Size)
        For Each b In f.Controls.OfType(Of Button).Where(Function(x) x.Text <> "关闭")
            Assert.False(b.Visible Or b.Enabled)
        Next
        f.Controls.OfType(Of Button).Single(Function(x) x.Text = "关闭").PerformClick()
        Assert.False(f.Visible)
    End Sub

    <Fact>
    Public Sub GetImagePutsARowsPictureInAPictureBox()
        Dim pc As New PictureBox
        Dim g As New getImage
        g.a(Row(Png()), "photo", pc)
        Assert.Equal(4, pc.Image.Width)
        For Each bad In {DBNull.Value, New Byte() {1, 2, 3}}
            g.a(Row(bad), "photo", pc)
            Assert.Null(pc.Image)
            g.a(Row(Png()).Table.DefaultView(0), "photo", pc)
            Assert.Equal(3, pc.Image.Height)
            g.a(Row(bad).Table.DefaultView(0), "photo", pc)
            Assert.Null(pc.Image)
        Next
    End Sub
End Class
