Imports System.Data.SqlClient

' Runs against the SQL Server stand-in of stubs/ that the README's test command starts on this port.
Public Class SqlServerTests
    Const Cn As String = "Data Source=127.0.0.1,14330;User ID=sa;Password=sa;Initial Catalog=master"

    Private Shared Function Query(sql As String, Optional key As String = Nothing) As DataTable
        Dim t As New DataTable
        ' The connection is never opened here; SqlDataAdapter.Fill opens a closed connection
        ' itself and closes it again after filling.
        Dim cmd As New SqlCommand(sql, New SqlConnection(Cn))
        ' The @key parameter is added only when a key is passed, so SQL without @key runs with no
        ' parameters.
        If key IsNot Nothing Then cmd.Parameters.AddWithValue("@key", key)
        Call New SqlDataAdapter(cmd).Fill(t)
        Return t
    End Function

    Private Shared Function Find(Of T As Control)(c As Control, test As Func(Of T, Boolean)) As T
        ' Depth-first search: each child that is a T and passes the test is returned, otherwise
        ' its own children are searched; Select is lazy, so FirstOrDefault stops at the first
        ' non-Nothing result, and Nothing comes back when no control matches.
        Return c.Controls.Cast(Of Control).Select(Function(x) If(TypeOf x Is T AndAlso test(x), CType(x, T), Find(x, test))).FirstOrDefault(Function(x) x IsNot Nothing)
    End Function

    ' Clicks a button of the form and answers the file dialog it opens with a file, or Cancel.
    Private Shared Sub Choose(f As Form, button As String, file As String)
        ' PerformClick below blocks until the modal dialog closes, so this timer, ticking inside
        ' the dialog's message loop, is what fills in and closes the dialog.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Text = "Select a picture file")
                                   If d Is Nothing Then Return
                                   ' Stopped before clicking, so later ticks do not act on another
                                   ' dialog with the same title.
                                   timer.Stop()
                                   ' The editable (DropDown) combo box is the file name box, which
                                   ' tells it apart from the other combo boxes of the dialog.
                                   If file IsNot Nothing Then Find(Of ComboBox)(d, Function(x) x.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                   Find(Of Button)(d, Function(x) x.Text = If(file Is Nothing, "Cancel", "Open")).PerformClick()
                               End Sub
        timer.Start()
        Find(Of Button)(f, Function(x) x.Text = button).PerformClick()
        ' Reached only after the dialog has closed and the button's handler has returned.
        timer.Dispose()
    End Sub

    Private Shared Function Bmp(width As Integer) As String
        Dim file = Path.Combine(Path.GetTempPath(), "wcl1-" & width & ".bmp")
        ' Each width gets its own file, so the test can tell the two loads apart by Image.Width
        ' and by the stored bytes.
        Call New Bitmap(width, 2).Save(file, Imaging.ImageFormat.Bmp)
        Return file
    End Function

    <Fact>
    Public Sub ImageFormAddsAndDeletesPictures()
        ' Starts from an empty table so the row counts below depend only on this test.
        Query("drop table if exists pics; create table pics (id text primary key, photo blob)")
        Dim f As New imageForm(PictureBoxSizeMode.Normal, False) With {.strConnection = Cn, .tablename = "pics",
            .imagefield = "photo", .imagekeyfield = "id", .imagekeyvalue = "k1"}
        f.Show()
        Dim pc = Find(Of PictureBox)(f, Function(x) True)
        ' Cancelling the dialog must leave the picture box empty and write no row.
        Choose(f, "添加图片", Nothing)
        Assert.Null(pc.Image)
        Assert.Equal(0, Query("select * from pics").Rows.Count)
        ' The second pass loads a different image under the same key, so the row count stays 1 and
        ' the stored bytes must match the latest file.
        For Each width In {3, 5}
            Dim file = Bmp(width)
            Choose(f, "添加图片", file)
            Assert.Equal(width, pc.Image.Width)
            Dim rows = Query("select * from pics where id=@key", "k1").Rows
            Assert.Equal(1, rows.Count)
            Assert.Equal(IO.File.ReadAllBytes(file), rows(0)("photo"))
        Next
        ' Deleting clears the picture and sets the photo column to DBNull, but the row with key k1
        ' remains.
        Find(Of Button)(f, Function(x) x.Text = "删除图片").PerformClick()
        Assert.Null(pc.Image)
        Assert.Equal(DBNull.Value, Query("select photo from pics where id=@key", "k1").Rows(0)(0))
        f.Close()
    End Sub

    <Fact>
    Public Sub IniformBuildsTheTypeTree()
        ' Each row's typeid names its parent's maptypeid and an empty typeid marks a root, giving
        ' the tree 01 > 0101 > 010101, 01 > 0102, and 02.
        Query("drop table if exists types; create table types (maptypeid text, typeid text, typename text);" &
              "insert into types values ('01', '', '01 Animals'), ('0101', '01', '0101 Cats'), ('010101', '0101', '010101 Lions')," &
              "('0102', '01', '0102 Dogs'), ('02', '', '02 Plants')")
        Dim tv As New TreeView
        Dim g As New getMPType With {.cnstr = Cn, .substr = "select * from types"}
        g.iniform(tv)
        Dim names = Function(n As TreeNodeCollection) n.Cast(Of TreeNode).Select(Function(x) x.Text)
        Assert.Equal({"01 Animals", "02 Plants"}, names(tv.Nodes))
        Assert.Equal({"0101 Cats", "0102 Dogs"}, names(tv.Nodes(0).Nodes))
        Assert.Equal({"010101 Lions"}, names(tv.Nodes(0).Nodes(0).Nodes))
        Assert.Empty(tv.Nodes(0).Nodes(0).Nodes(0).Nodes)
        Assert.Empty(tv.Nodes(1).Nodes)
        ' Calling iniform again on the same object, with a fresh TreeView, must rebuild the same
        ' children.
        Dim tv2 As New TreeView
        g.iniform(tv2)
        Assert.Equal({"0101 Cats", "0102 Dogs"}, names(tv2.Nodes(0).Nodes))
        Assert.Equal({"010101 Lions"}, names(tv2.Nodes(0).Nodes(0).Nodes))
    End Sub
End Class
