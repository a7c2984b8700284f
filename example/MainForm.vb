' Example caller of the library: the plugin editor over sample.map, and the type tree, the
' pictures grid and the picture dialog over SQL Server (here the stand-in of stubs/).
' Start: mono Example.exe [connection string], with MONO_IOMAP=all.
Public Class MainForm
    Inherits Form

    Private ReadOnly cn As String
    Private ReadOnly editor As New PluginX.a
    Private ReadOnly tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly tree As New TreeView With {.Dock = DockStyle.Top, .Height = 150, .CheckBoxes = True}
    Private ReadOnly grid As New UserDateGrid With {.Dock = DockStyle.Fill}
    Private ReadOnly pictures As New DataTable("pics")

    Shared Sub Main(ByVal args() As String)
        Application.Run(New MainForm(If(args.Length > 0, args(0), "Data Source=127.0.0.1,14330;User ID=sa;Password=sa")))
    End Sub

    Sub New(ByVal connection As String)
        cn = connection
        Text = "WindowsControlLibrary1 example"
        Size = New Size(900, 600)
        Dim save As New Button With {.Text = "Save", .Dock = DockStyle.Bottom}
        Dim picture As New Button With {.Text = "Picture...", .Dock = DockStyle.Bottom}
        Dim left As New Panel With {.Dock = DockStyle.Fill}
        Dim right As New Panel With {.Dock = DockStyle.Right, .Width = 350}
        ' WinForms docks from the last control in a collection to the first. The bottom-docked
        ' Save button therefore takes its strip before the tabs fill the rest, and on the right
        ' the picture button and tree take their strips before the grid fills.
        left.Controls.AddRange(New Control() {tabs, save})
        right.Controls.AddRange(New Control() {grid, tree, picture})
        Controls.AddRange(New Control() {left, right})
        AddHandler save.Click, Sub() editor.Plugins(Application.StartupPath & "\sample.map")
        AddHandler picture.Click, AddressOf ShowPicture
        ' Checks set in code raise AfterCheck with TreeViewAction.Unknown, so only a user's click
        ' calls fillnode, and checks changed in code never re-enter this handler.
        AddHandler tree.AfterCheck, Sub(s, e) If e.Action <> TreeViewAction.Unknown Then getMPType.fillnode(e.Node, e.Node.Nodes, e.Node.Checked)
        AddHandler Load, AddressOf Fill
    End Sub

    ''' <summary>
    ''' Runs on Load, after the constructor has built the controls it fills. The metas arrays are
    ''' parallel by tag index: tag 0 is sample, a unit with offset 16 and Ident 1, and tags 1 and 2
    ''' are the weap tags.
    ''' </summary>
    Private Sub Fill(ByVal sender As Object, ByVal e As EventArgs)
        ' Tag 0 is the unit drawn from plugins\unit.txt; its Ident field names one of the weapons.
        Dim metas As New PluginX.Metas With {.Name = {"sample", "pistol", "rifle"}, .Offset = {16, 0, 0},
            .Ident = {1, 2, 3}, .TagType = {"unit", "weap", "weap"}}
        Dim items As New PluginX.iteminfo With {.itemname = {"idle", "walk", "run"}}
        Dim info As New PluginX.MapInfo With {.TagTypes = {"unit", "weap"}, .MetaCount = 3, .ItemCount = 3, .SelectedTag = 0}
        editor.setdata(metas, items, info)
        editor.Plugin(Application.StartupPath & "\sample.map", Application.StartupPath & "\plugins\unit.txt", tabs)

        Try
            ' The count query only probes for the types table. Any SqlException, including one for
            ' another cause, leads to creating and seeding both tables, so the seeding happens
            ' against a database that lacks them.
            Execute("select count(*) from types")
        Catch ex As SqlException
            Execute("create table types (maptypeid nvarchar(20), typeid nvarchar(20), typename nvarchar(50))")
            For Each t In {New String() {"01", "", "01 Vehicles"}, New String() {"0101", "01", "0101 Cars"}, New String() {"02", "", "02 Buildings"}}
                Execute("insert into types (maptypeid, typeid, typename) values (@p0, @p1, @p2)", t)
            Next
            Execute("create table pics (id nvarchar(20) primary key, note ntext, photo image)")
            Execute("insert into pics (id, note) values (@p0, @p1)", "car", "A car" & vbCrLf & "with two lines")
        End Try
        Dim types As New getMPType With {.cnstr = cn, .substr = "select maptypeid, typeid, typename from types"}
        types.iniform(tree)

        ' A DataGrid applies a table style only when its MappingName equals the bound table's
        ' name, here pics.
        Dim style As New DataGridTableStyle With {.MappingName = "pics"}
        style.GridColumnStyles.Add(New DataGridTextBoxColumn With {.MappingName = "id", .HeaderText = "id"})
        style.GridColumnStyles.Add(New DataGridTxtColumn With {.MappingName = "note", .HeaderText = "note", .Width = 200})
        grid.TableStyles.Add(style)
        LoadPictures()
        grid.DataSource = pictures
    End Sub

    Private Sub Execute(ByVal sql As String, ByVal ParamArray values() As String)
        Using c As New SqlConnection(cn)
            c.Open()
            Dim cmd As New SqlCommand(sql, c)
            ' Parameters are bound by position as @p0, @p1 and so on, matching the placeholders
            ' the callers write.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub LoadPictures()
        ' pictures has no primary key, so without Clear each reload would append every row again
        ' beside the old ones.
        pictures.Clear()
        Call New SqlDataAdapter("select id, note, photo from pics", cn).Fill(pictures)
    End Sub

    Private Sub ShowPicture(ByVal sender As Object, ByVal e As EventArgs)
        ' CurrentRowIndex is -1 when the grid has no current row.
        If grid.CurrentRowIndex < 0 Then Return
        Dim row As DataRowView = pictures.DefaultView(grid.CurrentRowIndex)
        Dim dialog As New imageForm(PictureBoxSizeMode.Zoom, False, 500, 530) With {.strConnection = cn,
            .tablename = "pics", .imagefield = "photo", .imagekeyfield = "id", .imagekeyvalue = CStr(row("id"))}
        dialog.datagridclick(row)
        dialog.ShowDialog(Me)
        ' Reloading after the modal dialog closes brings into the grid any change made to pics
        ' while the dialog was open.
        LoadPictures()
    End Sub
End Class
