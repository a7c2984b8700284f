<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PluginXTests
    ''' <summary>
    ''' The tests expect offsets relative to tag 0's meta at 100, so Int32-0 reads 100, Int16-4
    ''' reads 104 and Flag-32 reads 132. Lines starting with 2. or 3. read inside blocks.
    ''' </summary>
    Const Plug As String = "1.Int32-0-60" & vbLf & "1.Int16-4-60" & vbLf & "1.Float-8-60" & vbLf & "1.String-12-100-8" & vbLf &
        "1.Script-20-100" & vbLf & "1.Ident-24-100" & vbLf & "1.Index16-56-8-0-28-100-String-4" & vbLf & "1.Label-Bits-80" & vbLf &
        "1.Spacer-0-10" & vbLf & "1.*-0-1" & vbLf & "1.Flag-32-20-0|alpha-2|gamma" & vbLf & "1.Tab-0-Blocks" & vbLf &
        "1.Reflexive-40-20" & vbLf & "2.Int32-0-60" & vbLf & "1.Reflexive-48-20" & vbLf & "2.String-0-100-8" & vbLf &
        "2.Float-8-60" & vbLf & "2.Reflexive-12-4" & vbLf & "3.Int32-0-60" & vbLf

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly mapfile As String = Path.Combine(dir, "test.map")
    Private ReadOnly panel As New TabControl
    Private ReadOnly p As New PluginX.a

    ' Tag 0 (type bipd) has its meta at 100; block pointers are file offsets plus SecondaryMagic 1000.
    Public Sub New()
        Directory.CreateDirectory(dir)
        Dim w As New BinaryWriter(File.Create(mapfile))
        ' The map is 600 zero bytes, so any offset not written below reads as zero. An example is
        ' the count at 140 behind Reflexive-40, which shows as Nulled Out Reflexive.
        w.Write(New Byte(599) {})
        Dim at = Sub(o As Integer) w.Seek(o, SeekOrigin.Begin)
        at(100) : w.Write(123456) : w.Write(CShort(-321)) : at(108) : w.Write(2.5F) : w.Write("hello".ToCharArray())
        at(120) : w.Write(CShort(2)) : at(124) : w.Write(&H1002) : w.Write(CShort(1))
        ' Block count and pointer pairs: 148 holds 2 elements at 1300, which less SecondaryMagic
        ' 1000 is file offset 300 with a 20-byte stride (300 and 320). 156 holds the two 8-byte
        ' strings at 400 that Index16-56 lists.
        at(132) : w.Write(5) : at(148) : w.Write(2) : w.Write(1300) : w.Write(2) : w.Write(1400)
        at(300) : w.Write("first".ToCharArray()) : at(308) : w.Write(1.5F) : w.Write(1) : w.Write(1500)
        at(320) : w.Write("second".ToCharArray()) : at(328) : w.Write(7.25F) : w.Write(1) : w.Write(1504)
        at(400) : w.Write("aaaa".ToCharArray()) : at(408) : w.Write("bbbb".ToCharArray())
        at(500) : w.Write(11) : w.Write(22)
        w.Close()
        File.WriteAllText(Path.Combine(dir, "bipd.txt"), Plug)
        Dim m As New PluginX.Metas With {.Name = {"tag0", "gun", "rifle", "head"}, .Offset = {100, 0, 0, 0},
            .Ident = {&H1000, &H1001, &H1002, &H1003}, .TagType = {"bipd", "weap", "weap", "mode"}}
        Dim it As New PluginX.iteminfo With {.itemname = {"zero", "one", "two", "three"}}
        Dim mi As New PluginX.MapInfo With {.TagTypes = {"bipd", "weap", "mode"}, .MetaCount = 4, .ItemCount = 4,
            .SecondaryMagic = 1000, .SelectedTag = 0}
        ' Drawn is shared, so each test resets it before drawing, and the assembly attribute keeps
        ' the tests from running in parallel.
        PluginX.PluginData.Drawn = False
        p.setdata(m, it, mi)
        p.Plugin(mapfile, Path.Combine(dir, "bipd.txt"), panel)
    End Sub

    Private Function Ctl(tab As Integer, index As Integer) As Control
        Return panel.TabPages(tab).Controls(index)
    End Function

    ' Draws another plugin over the same map on a new panel, as for a newly selected tag.
    Private Function Draw(text As String, Optional into As TabControl = Nothing) As TabControl
        File.WriteAllText(Path.Combine(dir, "other.txt"), text)
        ' Only a new panel resets Drawn; redrawing into a given panel keeps the flag as it is.
        If into Is Nothing Then PluginX.PluginData.Drawn = False : into = New TabControl
        p.Plugin(mapfile, Path.Combine(dir, "other.txt"), into)
        Return into
    End Function

    <Fact>
    Public Sub DrawsEveryKindOfLine()
        Assert.True(panel.Enabled)
        Assert.Equal({"Main", "Blocks"}, panel.TabPages.Cast(Of TabPage).Select(Function(t) t.Text))
        ' Nine single controls come before the flag. Its checkboxes and labels alternate from
        ' control 9, so bit b is control 9 + 2b, and 64 controls follow.
        Assert.Equal(9 + 64, panel.TabPages(0).Controls.Count)
        Assert.Equal({"123456", "-321", "2.5"}, {Ctl(0, 0).Text, Ctl(0, 1).Text, Ctl(0, 2).Text})
        Assert.Equal("hello", Ctl(0, 3).Text.TrimEnd(ChrW(0)))
        Assert.Equal("two", Ctl(0, 4).Text)
        Assert.Equal({"weap", "rifle"}, {Ctl(0, 5).Text, Ctl(0, 6).Text})
        Assert.Equal({"gun", "rifle", "Nulled Out"}, CType(Ctl(0, 6), ComboBox).Items.Cast(Of String))
        Assert.Equal({"0 - aaaa", "1 - bbbb", "None"}, CType(Ctl(0, 7), ComboBox).Items.Cast(Of String))
        Assert.Equal("1 - bbbb", Ctl(0, 7).Text)
        Assert.Equal("Bits", Ctl(0, 8).Text)
        ' The Int32 5 at 132 is binary 101, so bits 0 and 2 are checked.
        Assert.Equal({True, False, True, False}, Enumerable.Range(0, 4).Select(Function(b) CType(Ctl(0, 9 + 2 * b), CheckBox).Checked))
        Assert.Equal({"0. alpha", "1. ", "2. gamma"}, {Ctl(0, 10).Text, Ctl(0, 12).Text, Ctl(0, 14).Text})
        Dim blocks = panel.TabPages(1).Controls
        Assert.Equal(6, blocks.Count)
        Assert.Equal("Nulled Out Reflexive", blocks(0).Text)
        Assert.Equal(2, CType(blocks(1), ComboBox).Items.Count)
        Assert.StartsWith("1 - second", CType(blocks(1), ComboBox).Items(1).ToString())
        ' first and 1.5 come from element 0 at 300 and 308, and 11 comes from the nested block at
        ' 500 that 1500 points to.
        Assert.Equal({"first", "1.5", "0", "11"}, {blocks(2).Text.TrimEnd(ChrW(0)), blocks(3).Text, blocks(4).Text, blocks(5).Text})
    End Sub

    <Fact>
    Public Sub DrawsOtherPluginsAndShowsAFailedPass()
        ' The first 14 lines end with the level-2 line under the empty Reflexive-40, so the Blocks
        ' tab holds only its label.
        Dim shorter = Draw(String.Join(vbLf, Plug.Split(CChar(vbLf)).Take(14)))
        Assert.Equal({"Nulled Out Reflexive"}, shorter.TabPages(1).Controls.Cast(Of Control).Select(Function(c) c.Text))
        Dim idents As TabControl = Nothing
        Assert.Equal(0, MessageBoxes.Count(Sub() idents = Draw("1.Index16-56-8-0-28-100-Ident")))
        ' Read as Idents, the strings aaaa and bbbb match no tag's Ident, so both elements list as
        ' Nulled Out and no message box appears.
        Assert.Equal({"0 - Nulled Out", "1 - Nulled Out", "None"}, CType(idents.TabPages(0).Controls(0), ComboBox).Items.Cast(Of String))
        Dim failed As TabControl = Nothing
        ' Offset 9999 lies past the 600-byte map; the test expects one message box and a disabled
        ' panel.
        Assert.Equal(1, MessageBoxes.Count(Sub() failed = Draw("1.Int32-0-60" & vbLf & "1.Int32-9999-60")))
        Assert.False(failed.Enabled)
    End Sub

    <Fact>
    Public Sub ChoosingABlockElementRedrawsItsValues()
        ' The plugin is also written as plugins\bipd.txt under StartupPath, bipd being tag 0's
        ' type, before an element is chosen.
        Dim plugins = Path.Combine(Application.StartupPath, "plugins")
        Directory.CreateDirectory(plugins)
        File.WriteAllText(Path.Combine(plugins, "bipd.txt"), Plug)
        Dim combo = CType(Ctl(1, 1), ComboBox)
        combo.SelectedIndex = 1
        Assert.True(panel.Enabled)
        Assert.Equal(1, combo.SelectedIndex)
        Assert.Equal(6, panel.TabPages(1).Controls.Count)
        ' Element 1 sits at 320: second, 7.25 and, through 1504, the 22 at 504.
        Assert.Equal({"second", "7.25", "22"}, {Ctl(1, 2).Text.TrimEnd(ChrW(0)), Ctl(1, 3).Text, Ctl(1, 5).Text})
        Assert.Equal("123456", Ctl(0, 0).Text)
    End Sub

    <Fact>
    Public Sub IdentTypeChangeRefillsNames()
        Dim types = CType(Ctl(0, 5), ComboBox)
        types.SelectedIndex = types.FindStringExact("mode")
        Assert.Equal({"head", "Nulled Out"}, CType(Ctl(0, 6), ComboBox).Items.Cast(Of String))
        Assert.Equal("head", Ctl(0, 6).Text)
        types.SelectedIndex = types.FindStringExact("weap")
        Assert.Equal({"gun", "rifle", "Nulled Out"}, CType(Ctl(0, 6), ComboBox).Items.Cast(Of String))
        ' A redraw that reads another type into an Ident on a tab that is not selected.
        Const identOnTab2 = "1.Int32-0-60" & vbLf & "1.Tab-0-Other" & vbLf & "1.Ident-24-100"
        Dim other = Draw(identOnTab2)
        Using w As New BinaryWriter(File.OpenWrite(mapfile))
            ' &H1003 is the Ident of head, whose type is mode, so the redraw into the same panel
            ' must show mode and head on the second tab.
            w.Seek(124, SeekOrigin.Begin) : w.Write(&H1003)
        End Using
        Assert.Equal(0, MessageBoxes.Count(Sub() Draw(identOnTab2, other)))
        Assert.Equal({"mode", "head"}, {other.TabPages(1).Controls(0).Text, other.TabPages(1).Controls(1).Text})
        Assert.Equal({"head", "Nulled Out"}, CType(other.TabPages(1).Controls(1), ComboBox).Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub SavesEveryFieldAtItsOffset()
        Ctl(0, 0).Text = "777" : Ctl(0, 1).Text = "-5" : Ctl(0, 2).Text = "3.75" : Ctl(0, 3).Text = "abc"
        ' Index 3 is the item three, so the test expects 3 at 120.
        CType(Ctl(0, 4), ComboBox).SelectedIndex = 3
        ' Index 2 is the final entry, Nulled Out for the Ident and None for the Index16, and the
        ' asserts expect -1 at 124 and -1S at 128.
        CType(Ctl(0, 6), ComboBox).SelectedIndex = 2
        CType(Ctl(0, 7), ComboBox).SelectedIndex = 2
        CType(Ctl(0, 9), CheckBox).Checked = False
        ' Unchecking bit 0 and checking bit 1 turns 5 (binary 101) into 6 (binary 110) at 132.
        CType(Ctl(0, 11), CheckBox).Checked = True
        Ctl(1, 2).Text = "xy" : Ctl(1, 3).Text = "9.5" : Ctl(1, 5).Text = "44"
        p.Plugins(mapfile)
        Dim r As New BinaryReader(File.OpenRead(mapfile))
        Try
            Assert.Equal(777, r.ReadInt32Of(100))
            r.BaseStream.Seek(104, SeekOrigin.Begin)
            Assert.Equal(-5S, r.ReadInt16())
            r.ReadInt16()
            Assert.Equal(3.75F, r.ReadSingle())
            ' abc is padded with zeros to fill the 8-byte string at 112, followed by the Script
            ' value 3 at 120.
            Assert.Equal({97, 98, 99, 0, 0, 0, 0, 0, 3, 0, 0, 5}, r.ReadBytes(12).Select(Function(b) CInt(b)))
            Assert.Equal(-1, r.ReadInt32())
            Assert.Equal(-1S, r.ReadInt16())
            Assert.Equal(6, r.ReadInt32Of(132))
            r.BaseStream.Seek(300, SeekOrigin.Begin)
            Assert.Equal({120, 121, 0, 0, 0, 0, 0, 0}, r.ReadBytes(8).Select(Function(b) CInt(b)))
            Assert.Equal(9.5F, r.ReadSingle())
            Assert.Equal(44, r.ReadInt32Of(500))
        Finally
            r.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SaveKeepsFieldsItCannotWriteAndGoesOn()
        Dim before = File.ReadAllBytes(mapfile)
        ' 5000000000 does not fit an Int32, and 40000 does not fit an Int16.
        Ctl(0, 0).Text = "5000000000" : Ctl(0, 1).Text = "40000"
        CType(Ctl(0, 4), ComboBox).SelectedIndex = -1 : Ctl(0, 4).Text = "no such item"
        CType(Ctl(0, 6), ComboBox).SelectedIndex = -1 : Ctl(0, 6).Text = "no such tag"
        Ctl(1, 5).Text = "44"
        ' Two message boxes are expected, yet saving goes on. Bytes 100 to 105 and 120 to 123 keep
        ' their old values, the unknown tag name leaves -1 at 124, and the block field still
        ' writes 44 at 500.
        Assert.Equal(2, MessageBoxes.Count(Sub() p.Plugins(mapfile)))
        Dim after = File.ReadAllBytes(mapfile)
        Assert.Equal(before.Skip(100).Take(6), after.Skip(100).Take(6))
        Assert.Equal(before.Skip(120).Take(4), after.Skip(120).Take(4))
        Assert.Equal(-1, BitConverter.ToInt32(after, 124))
        Assert.Equal(44, BitConverter.ToInt32(after, 500))
    End Sub

    <Fact>
    Public Sub PadsAStringAheadOfABlockToItsOwnLength()
        Dim before = File.ReadAllBytes(mapfile)
        ' The string at 100 is 8 bytes long, and the map past 108 must stay byte for byte as it
        ' was.
        Dim other = Draw("1.String-0-100-8" & vbLf & "1.Reflexive-48-20-100" & vbLf & "2.Int32-0-60" & vbLf)
        other.TabPages(0).Controls(0).Text = "ab"
        p.Plugins(mapfile)
        Dim after = File.ReadAllBytes(mapfile)
        Assert.Equal({97, 98, 0, 0, 0, 0, 0, 0}, after.Skip(100).Take(8).Select(Function(b) CInt(b)))
        Assert.Equal(before.Skip(108), after.Skip(108))
        other.TabPages(0).Controls(0).Text = "éabcdefg"
        p.Plugins(mapfile)
        after = File.ReadAllBytes(mapfile)
        ' é has no ASCII form and comes back as ?, and the eight characters fill the field
        ' exactly.
        Assert.Equal("?abcdefg", Text.Encoding.ASCII.GetString(after, 100, 8))
        Assert.Equal(before.Skip(108), after.Skip(108))
    End Sub
End Class

Module MessageBoxes
    ' Closes each message box that act shows, and returns how many there were.
    Function Count(act As Action) As Integer
        Dim seen As New List(Of Form)
        ' A Windows Forms timer ticks on the UI thread, which a modal box keeps pumping, so ticks
        ' arrive while act waits in a box. Each modal form is counted once through seen and then
        ' closed.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal AndAlso Not seen.Contains(x)).ToList()
                                       seen.Add(f) : f.Close()
                                   Next
                               End Sub
        timer.Start()
        act()
        timer.Dispose()
        Return seen.Count
    End Function
End Module

Module ReaderAt
    <Runtime.CompilerServices.Extension>
    Function ReadInt32Of(r As BinaryReader, offset As Long) As Integer
        r.BaseStream.Seek(offset, SeekOrigin.Begin)
        Return r.ReadInt32()
    End Function
End Module
