''' <summary>
''' Tests getMPType.fillnode and UserDateGrid in isolation, without a database. The first test
''' checks that fillnode sets and clears Checked on every node of the given collection at all
''' depths. The second test hosts the grid in a form running its own message loop and uses a timer
''' to send keys. It checks that Enter moves to the next cell and that Ctrl+S still reaches the
''' form's menu.
''' </summary>
Public Class TreeAndGridTests
    <Fact>
    Public Sub FillnodeChecksEveryNodeBelow()
        Dim root As New TreeNode("root")
        root.Nodes.Add("a").Nodes.Add("a1").Nodes.Add("a11")
        root.Nodes.Add("b")
        Dim below = Function() New TreeNode() {root.Nodes(0), root.Nodes(0).Nodes(0), root.Nodes(0).Nodes(0).Nodes(0), root.Nodes(1)}
        ' Only root.Nodes is passed, so root itself must stay unchecked while all four nodes below
        ' change.
        getMPType.fillnode(Nothing, root.Nodes, True)
        Assert.All(below(), Sub(n) Assert.True(n.Checked))
        Assert.False(root.Checked)
        getMPType.fillnode(Nothing, root.Nodes, False)
        Assert.All(below(), Sub(n) Assert.False(n.Checked))
    End Sub

    <Fact>
    Public Sub EnterMovesToTheNextCell()
        Dim t As New DataTable
        t.Columns.Add("a") : t.Columns.Add("b") : t.Columns.Add("c")
        t.Rows.Add("1", "2", "3")
        Dim saved = 0
        ' The Ctrl+S menu item counts invocations, which shows whether the grid lets the shortcut
        ' through to the form.
        Dim f As New Form With {.Menu = New MainMenu({New MenuItem("Save", Sub() saved += 1, Shortcut.CtrlS)})}
        Dim g As New UserDateGrid With {.Dock = DockStyle.Fill, .DataSource = t}
        f.Controls.Add(g)
        Dim ticks = 0
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   ' With a 300 ms interval, tick 2 comes about 600 ms after
                                   ' Shown, by which time the form can be activated and focused.
                                   If ticks = 2 Then f.Activate() : g.Focus() : SendKeys.Send("{ENTER}")
                                   If ticks = 4 Then SendKeys.Send("^s")
                                   If ticks = 6 Or ticks > 20 Then timer.Stop() : f.Close()
                               End Sub
        AddHandler f.Shown, Sub() timer.Start()
        Application.Run(f)
        ' Row 0, column 1: Enter moved from the first cell one column to the right within the same
        ' row.
        Assert.Equal(New DataGridCell(0, 1), g.CurrentCell)
        Assert.Equal(1, saved)
    End Sub
End Class
