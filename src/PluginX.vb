' Builds a Windows Forms editor for one tag's binary data in a map file from a text plugin, then
' writes the edited values back. Class a keeps copies of the map header, tag table and item names
' given to setdata. Plugin parses the plugin lines into the Shared PluginData arrays, resolves
' nested count-and-pointer blocks to file offsets, and draws or refreshes one control per field on
' tab pages, logging each control's kind and file offset. Changing a block combo runs
' ReflexiveSelectionChange, which stores the chosen elements and reruns Plugin in place, while
' Plugins replays the logged records in control order to write values. All parsing and control
' state is Shared, so setdata must come first and Plugins works only after Plugin has drawn.
Imports System.Windows.Forms
Imports System.IO
Public Class PluginX

    ''' <summary>
    ''' Map header values plus the panel and path of the current view. The code below reads only
    ''' currentpanel, currentpath, TagTypes, MetaCount, ItemCount, SecondaryMagic and SelectedTag
    ''' from it.
    ''' </summary>
    Public Structure MapInfo
        Dim currentpanel As TabControl
        Dim currentpath As String

        ''' <summary>
        ''' Every tag type name, listed in the type combo of each Ident field.
        ''' </summary>
        Dim TagTypes() As String

        Dim TagsStart As Object
        Dim ExternalMap As Integer
        Dim MapName As String
        Dim Scanned As Boolean
        Dim Version As Integer
        Dim FileSize As Integer
        Dim IndexOffset As Long
        Dim CombinedSize As Long
        ''' <summary>
        ''' Declared without a type, so it is an Object; it bounds every loop over the Metas arrays.
        ''' </summary>
        Dim MetaCount
        Dim MetaStart As Long
        Dim MetaSize As Long
        Dim ItemCount As Integer
        Dim SizeofItemStrings As Integer
        Dim ItemsOffset As Integer
        Dim ItemsStringsOffset As Integer
        Dim FileCount As Integer
        Dim FileTableOffset As Integer
        Dim FileTableSize As Integer
        Dim FilesIndex As Integer
        Dim Signature As Integer
        Dim PrimaryMagic As Long
        ''' <summary>
        ''' Subtracted from each pointer read from the file to turn it into a file offset, both for
        ''' blocks and for Index16 lists.
        ''' </summary>
        Dim SecondaryMagic As Long
        Dim Open As Boolean
        Dim TagTypeCount As Integer
        Dim TagsOffset As Long
        ''' <summary>
        ''' Index into the Metas arrays of the tag being edited; Offset(SelectedTag) is where that
        ''' tag's top-level fields start.
        ''' </summary>
        Dim SelectedTag As Integer
        Dim ScenarioName As String
        Dim MetaNameOffset() As Long
        Dim MetaNameLength() As Long
        Dim SRNameIndex As Integer
    End Structure
    ''' <summary>
    ''' Parallel arrays indexed by tag number, so Name(n), Offset(n), Ident(n) and TagType(n) all
    ''' describe tag n. FindByID maps a stored ID back to that n.
    ''' </summary>
    Public Structure Metas
        Dim Name() As String
        Dim NameMaxLength() As Integer
        Dim NameOffset() As Integer
        Dim Offset() As Integer
        Dim Size() As Integer
        Dim Ident() As Integer
        Dim TagType() As String

        Dim CurrentItems()
        Dim CurrentItemsOff()
        Dim Meta() As Byte


    End Structure
    ''' <summary>
    ''' itemname holds the names that Script fields pick by the Int16 index stored in the file.
    ''' </summary>
    Public Structure iteminfo
        Dim itemname()
        Dim itemnameoffset()
    End Structure



    ''' <summary>
    ''' Every member is Shared, with one slot per plugin line or per control, so this state is
    ''' global across instances of a and survives between Plugin passes. Slots run from 0 to 100000.
    ''' Plugin resets some arrays at each pass and leaves others, such as ReflexPosition, to carry
    ''' the user's choices into the next pass.
    ''' </summary>
    Public Class PluginData


        ''' <summary>
        ''' Indexed by the line number of a Reflexive line: ReflexiveCount is its element count,
        ''' ReflexiveOffset the file offset of the chosen element, MainReflexiveOffset that of
        ''' element 0, and ReflexPosition the chosen element. RefLoc is indexed by layer instead.
        ''' </summary>
        Public Class Reflexives
            Public Shared ReflexiveCount(100000)
            Public Shared RefLoc(100000)
            Public Shared ReflexiveOffset(100000)
            Public Shared MainReflexiveOffset(100000)
            Public Shared ReflexPosition(100000)
        End Class
        ''' <summary>
        ''' Field kind, the text between the dot and the first dash of each line, such as Int16 or
        ''' Reflexive.
        ''' </summary>
        Public Shared Type(100000)
        ''' <summary>
        ''' Nesting depth, taken from the number before the dot. A Reflexive at layer n is resolved
        ''' inside the nearest Reflexive above it at layer n - 1.
        ''' </summary>
        Public Shared Layer(100000)
        ''' <summary>
        ''' Pages in the order they were added: page 0 is Main, and each Tab line adds the next one.
        ''' </summary>
        Public Shared TabXXX(10000) As TabPage
        ''' <summary>
        ''' Second dash-separated field: the byte offset inside the current block for value fields,
        ''' or the text of a Label line.
        ''' </summary>
        Public Shared Location(100000)
        ''' <summary>
        ''' Third field: the control width for most kinds, the element size for Reflexive and
        ''' Index16, a row count for "*", a pixel gap for Spacer, and the page title for Tab.
        ''' </summary>
        Public Shared ChunkSize(100000)
        ''' <summary>
        ''' Fourth to eighth fields, set only when the line has them. What each one means depends on
        ''' Type, as the drawing code below shows.
        ''' </summary>
        Public Shared OtherStuff(100000)
        Public Shared OtherOtherStuff(100000)
        Public Shared OtherCrap(100000)
        Public Shared OtherOtherCrap(100000)
        Public Shared OtherShit(100000)
        ''' <summary>
        ''' Each whole line split on "-", so a Flag line can carry any number of "bit|name" pairs
        ''' after its third field.
        ''' </summary>
        Public Shared Split(100000)() As String
        ''' <summary>
        ''' False makes the next pass create and add controls. True makes it find the controls
        ''' already on the pages by their position and update them.
        ''' </summary>
        Public Shared Drawn As Boolean


        ''' <summary>
        ''' The tag that was drawn last; a different SelectedTag makes Plugin clear the panel and
        ''' draw from scratch.
        ''' </summary>
        Public Shared selected As Integer

        Public Class Sections
            Public Shared First(100000)
            Public Shared Last(100000)
            Public Shared Position(100000)
        End Class
        ''' <summary>
        ''' One record per control counted, in the order Plugin counts them. Type, ReflexiveOffset
        ''' (the file offset of the value), ReflexiveControlLoc (the plugin line) and ControlNumber
        ''' (the position on its page) are what Plugins writes from. The arrays indexed by
        ''' ReflexCount locate the block combos.
        ''' </summary>
        Public Class Controls
            Public Shared ControlNumber(100000)
            Public Shared ReflexiveControlNumber(100000)
            Public Shared ReflexiveControlLoc(100000)
            Public Shared ReflexiveControlLoc2(100000)
            Public Shared ReflexiveTab(100000)
            Public Shared ReflexCount
            Public Shared Type(100000)
            Public Shared ReflexiveOffset(100000)
            Public Shared Ident(100000)
            Public Shared Count
        End Class
        ''' <summary>
        ''' ControlCount(n) is the running number of controls counted on page n, which is also the
        ''' position of the next control on that page.
        ''' </summary>
        Public Class Tabs
            Public Shared ControlCount(10000)
        End Class

    End Class
    Public Class a
        Dim item As iteminfo
        Dim plug As New PluginData
        Dim my As Metas
        ''' <summary>
        ''' Copies filled by setdata. The values Plugin stores into map, such as currentpanel, stay
        ''' in this copy.
        ''' </summary>
        Dim map As MapInfo


        ''' <summary>
        ''' The structures are copied by value, so a later change to the caller's MapInfo, such as a
        ''' new SelectedTag, reaches this object only through another call. The arrays inside them
        ''' are shared references. This must run before Plugin, which reads all three.
        ''' </summary>
        Sub setdata(ByRef tags As Metas, ByRef items As iteminfo, ByRef info As MapInfo)
            map = info
            my = tags
            item = items
        End Sub
        ''' <summary>
        ''' Parses the plugin text file, then draws or refreshes one control per field on tabbed
        ''' pages of pluginpanel. Values are read from filename at offsets relative to the selected
        ''' tag's meta. Any exception ends the pass with its message shown and the panel left
        ''' disabled.
        ''' </summary>
        Sub Plugin(ByVal filename As String, ByVal pathofplugin As String, ByRef pluginpanel As TabControl)
            ' Declared before the Try so the Catch can close whichever stream was opened.
            Dim fs As FileStream = Nothing, mapstream As FileStream = Nothing
            Try
                ' Disabled for the whole pass. Within Plugin only the done path turns it back on,
                ' so an empty plugin or an exception leaves it disabled.
                pluginpanel.Enabled = False
                If PluginData.selected <> map.SelectedTag Then
                    PluginData.selected = map.SelectedTag
                    PluginData.Drawn = False
                    ' Clearing removes the old pages, and Drawn set to False makes this pass
                    ' create new ones.
                    pluginpanel.Controls.Clear()
                    ' Lets the cleared panel repaint before the longer drawing work starts.
                    Application.DoEvents()

                End If
                ' OpenOrCreate turns a missing plugin path into an empty file, which the length
                ' check below treats as nothing to draw.
                fs = New System.IO.FileStream(pathofplugin, IO.FileMode.OpenOrCreate)
                ' Opened with read and write sharing; this method only reads it, through br.
                mapstream = New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                If fs.Length < 1 Then
                    fs.Close()
                    mapstream.Close()
                    Exit Sub
                End If

                ' Untyped, so these are Objects, and any arithmetic or comparison that mixes
                ' plugin strings with numbers is late-bound. For example, a Location of "12" plus
                ' an offset of 4000 gives the number 4012.
                Dim I, z, ps, sep, j, k, f
                Dim strlines As String
                Dim Split() As String
                Dim rest As String
                Dim offset
                Dim fieldline, element
                Dim elementshift As Integer
                Dim code, labelindex, codestr, SD
                Dim layer, Reflexive2
                Dim ahead, back
                Dim elementlabels() As Object
                Dim tabcol, tabrow

                I = 0
                PluginData.Controls.Count = 0
                PluginData.Controls.Type = New Object(100000) {}
                If Not PluginData.Drawn Then
                    ' Kept for ReflexiveSelectionChange and Plugins, which redraw and save against
                    ' this panel and file later.
                    map.currentpanel = pluginpanel
                    map.currentpath = filename
                    PluginData.TabXXX(I) = New TabPage
                    PluginData.TabXXX(I).Text = "Main"
                    PluginData.TabXXX(I).BackColor = Color.White
                    PluginData.TabXXX(I).AutoScroll = True
                    pluginpanel.BackColor = Color.Gray
                    PluginData.TabXXX(I).BorderStyle = BorderStyle.FixedSingle
                    pluginpanel.TabPages.Add(PluginData.TabXXX(I))

                End If

                ' Main is page 0, so I - 1 now points at it.
                I += 1
                Dim sr As New System.IO.StreamReader(fs)
                Dim br As BinaryReader = New BinaryReader(mapstream)


                ' The counters restart at zero at each pass. On a redraw they must rise in the
                ' same steps as on the first draw, so that Controls(ControlCount(...)) finds the
                ' same control again.
                PluginData.Tabs.ControlCount = New Object(100000) {}
                PluginData.Tabs.ControlCount(I - 1) = 0
                ' Lines and optional fields of a longer plugin parsed earlier are dropped, so the
                ' pass ends after this plugin's last line.
                PluginData.Type = New Object(100000) {}
                PluginData.OtherStuff = New Object(100000) {}
                PluginData.OtherOtherStuff = New Object(100000) {}
                PluginData.OtherCrap = New Object(100000) {}
                PluginData.OtherOtherCrap = New Object(100000) {}
                PluginData.OtherShit = New Object(100000) {}

                ' ps ends as the number of lines parsed, and line n fills slot n of every array.
                ps = 0
                tabrow = 0
                Do
                    ' ReadLine gives Nothing at the end of the file and Trim turns that into "",
                    ' so the end of the file and a blank line both stop parsing. Lines after a
                    ' blank line are never read.
                    strlines = Trim(sr.ReadLine())

                    If strlines = "" Then
                        Exit Do
                    End If

                    Split = strlines.Split("-"c)
                    PluginData.Split(ps) = Split

                    ' Example: "1.Int16-8-40" gives Layer 1, Type "Int16", Location "8" and
                    ' ChunkSize "40". A line with no dot, or with fewer than two dashes after it,
                    ' gives Mid a negative length, which throws and ends the pass through the
                    ' Catch.
                    sep = strlines.IndexOf(".") + 1
                    PluginData.Layer(ps) = Val(Mid(strlines, 1, sep - 1))
                    rest = Mid(strlines, sep + 1, Len(strlines) - sep)

                    sep = rest.IndexOf("-") + 1
                    PluginData.Type(ps) = Mid(rest, 1, sep - 1)
                    PluginData.Location(ps) = Mid(rest, sep + 1, Len(rest) - sep)

                    sep = PluginData.Location(ps).IndexOf("-") + 1

                    PluginData.ChunkSize(ps) = Mid(PluginData.Location(ps), sep + 1, Len(PluginData.Location(ps)) - sep)
                    PluginData.Location(ps) = Mid(PluginData.Location(ps), 1, sep - 1)

                    ' Each further dash splits one more field off the end of the previous one, up
                    ' to OtherShit. Any text past the eighth field stays joined in OtherShit,
                    ' dashes included.
                    sep = PluginData.ChunkSize(ps).IndexOf("-") + 1

                    If sep > 0 Then
                        PluginData.OtherStuff(ps) = Mid(PluginData.ChunkSize(ps), sep + 1, Len(PluginData.ChunkSize(ps)) - sep)
                        PluginData.ChunkSize(ps) = Mid(PluginData.ChunkSize(ps), 1, sep - 1)

                        sep = PluginData.OtherStuff(ps).IndexOf("-") + 1

                        If sep > 0 Then
                            PluginData.OtherOtherStuff(ps) = Mid(PluginData.OtherStuff(ps), sep + 1, Len(PluginData.OtherStuff(ps)) - sep)
                            PluginData.OtherStuff(ps) = Mid(PluginData.OtherStuff(ps), 1, sep - 1)

                            sep = PluginData.OtherOtherStuff(ps).IndexOf("-") + 1

                            If sep > 0 Then
                                PluginData.OtherCrap(ps) = Mid(PluginData.OtherOtherStuff(ps), sep + 1, Len(PluginData.OtherOtherStuff(ps)) - sep)
                                PluginData.OtherOtherStuff(ps) = Mid(PluginData.OtherOtherStuff(ps), 1, sep - 1)

                                sep = PluginData.OtherCrap(ps).IndexOf("-") + 1

                                If sep > 0 Then
                                    PluginData.OtherOtherCrap(ps) = Mid(PluginData.OtherCrap(ps), sep + 1, Len(PluginData.OtherCrap(ps)) - sep)
                                    PluginData.OtherCrap(ps) = Mid(PluginData.OtherCrap(ps), 1, sep - 1)

                                    sep = PluginData.OtherOtherCrap(ps).IndexOf("-") + 1

                                    If sep > 0 Then
                                        PluginData.OtherShit(ps) = Mid(PluginData.OtherOtherCrap(ps), sep + 1, Len(PluginData.OtherOtherCrap(ps)) - sep)
                                        PluginData.OtherOtherCrap(ps) = Mid(PluginData.OtherOtherCrap(ps), 1, sep - 1)

                                    End If
                                End If
                            End If
                        End If
                    End If


                    ps += 1
                Loop

                sr.Close()
                fs.Close()

                ' Reflexive2 is the line of the block whose offsets the following fields use; it
                ' stays 0 until a Reflexive line is met.
                Reflexive2 = 0
                ' j is the layer of the block resolved most recently.
                j = 1
                f = 0
                k = 0
                PluginData.Controls.Count = 0
                PluginData.Controls.ReflexCount = 0

                ' Slot 0 holds the tag's own data offset, so fields above the first Reflexive line
                ' read relative to the tag.
                PluginData.Reflexives.ReflexiveOffset(0) = my.Offset(map.SelectedTag)
                ' tabcol is the x position of the next control and tabrow its row. Each row is 22
                ' pixels high, starting 10 pixels in.
                tabcol = 10

drawblock:
                If PluginData.Type(f) = "Reflexive" Then

                    ' Resolves the block at f from the outside in. It finds the nearest layer 1
                    ' Reflexive at or above f and reads its offset inside the tag, then the
                    ' nearest layer 2 one, reading inside the chosen layer 1 element, and so on
                    ' until it reaches the layer of f itself.
                    offset = my.Offset(map.SelectedTag)
                    layer = 1
                    z = 0
                    Do
                        ' z counts back from f, and the search stops at the first line whose layer
                        ' is the one wanted.
                        If (f >= 0) And (z <= f) Then
                            If (PluginData.Layer(f - z) = layer) And (PluginData.Type(f - z) = "Reflexive") Then
                                j = PluginData.Layer(f - z)
                                PluginData.Reflexives.RefLoc(j) = f - z
                                ' The first time a block is seen, its chosen element is 0.
                                If PluginData.Reflexives.ReflexPosition(f - z) = Nothing Then PluginData.Reflexives.ReflexPosition(f - z) = 0
                                Reflexive2 = (f - z)
                                ' A ChunkSize of 1 marks a block with a single element whose size
                                ' is stored in the file. The Int32 at the field's offset replaces
                                ' ChunkSize, and the pointer follows it.
                                If PluginData.ChunkSize(f - z) = 1 Then

                                    PluginData.Reflexives.ReflexiveCount(f - z) = 1
                                    br.BaseStream.Seek(offset + PluginData.Location(f - z), SeekOrigin.Begin)
                                    PluginData.ChunkSize(f - z) = br.ReadInt32

                                Else

                                    br.BaseStream.Seek(offset + PluginData.Location(f - z), SeekOrigin.Begin)
                                    PluginData.Reflexives.ReflexiveCount(f - z) = br.ReadInt32
                                    ' A count below zero or above the file length is treated as an
                                    ' empty block.
                                    If PluginData.Reflexives.ReflexiveCount(f - z) < 0 OrElse PluginData.Reflexives.ReflexiveCount(f - z) > br.BaseStream.Length Then
                                        PluginData.Reflexives.ReflexiveCount(f - z) = 0
                                    End If

                                End If

                                ' An empty block draws a "Nulled Out Reflexive" label in place of
                                ' its combo and skips its inner lines.
                                If PluginData.Reflexives.ReflexiveCount(f - z) = 0 Then

                                    ' Scans forward for the next Reflexive at the same or a
                                    ' shallower layer, which marks the end of this block's lines.
                                    ahead = 1
                                    Do
                                        If (PluginData.Type(f - z + ahead) = "Reflexive") And (PluginData.Layer(f - z + ahead) <= PluginData.Layer(f - z)) Then
                                            Dim l As New Label
                                            l.Text = "Nulled Out Reflexive"
                                            l.BorderStyle = BorderStyle.FixedSingle
                                            l.BackColor = Color.Salmon

                                            l.TextAlign = ContentAlignment.MiddleCenter
                                            l.Size = New Size(120, 20)
                                            l.Location = New Point(tabcol, (10 + (tabrow * 22)))
                                            If Not PluginData.Drawn Then
                                                PluginData.TabXXX(I - 1).Controls.Add(l)
                                            End If
                                            tabcol += 122
                                            PluginData.Controls.Type(PluginData.Controls.Count) = "Label"
                                            PluginData.Controls.Count += 1
                                            PluginData.Tabs.ControlCount(I - 1) += 1

                                            f = (f - z) + ahead
                                            back = 1
                                            Do While Not (PluginData.Type(f - back) = "Reflexive") And ((PluginData.Layer(f - back) = PluginData.Layer(f)) Or (PluginData.Type(f - back) = "Spacer") Or (PluginData.Type(f - back) = "Tab") Or (PluginData.Type(f - back) = "*"))
                                                back += 1
                                                If f - back < 0 Then Exit Do
                                            Loop
                                            f = f - back + 1
                                            GoTo drawblock
                                        End If

                                        ' No later block was found, so the label is the last
                                        ' control and the pass ends.
                                        If (f - z + ahead) = ps Then
                                            Dim l As New Label
                                            l.Text = "Nulled Out Reflexive"
                                            l.BorderStyle = BorderStyle.FixedSingle
                                            l.BackColor = Color.Salmon

                                            l.TextAlign = ContentAlignment.MiddleCenter
                                            l.Size = New Size(120, 20)
                                            l.Location = New Point(tabcol, (10 + (tabrow * 22)))
                                            If Not PluginData.Drawn Then
                                                PluginData.TabXXX(I - 1).Controls.Add(l)
                                            End If
                                            tabcol += 122
                                            PluginData.Controls.Type(PluginData.Controls.Count) = "Label"
                                            PluginData.Controls.Count += 1
                                            PluginData.Tabs.ControlCount(I - 1) += 1
                                            GoTo done
                                        End If
                                        ahead += 1
                                    Loop

                                End If


                                ' The pointer is the UInt32 right after the count; minus
                                ' SecondaryMagic, it is the file offset of element 0.
                                PluginData.Reflexives.ReflexiveOffset(f - z) = Convert.ToInt64(br.ReadUInt32()) - map.SecondaryMagic

                                ' Moves to the chosen element. Example: a pointer of 5000,
                                ' SecondaryMagic 1000, ChunkSize 48 and ReflexPosition 2 give 4000
                                ' + 96 = 4096.
                                elementshift = PluginData.ChunkSize(f - z) * PluginData.Reflexives.ReflexPosition(f - z)
                                PluginData.Reflexives.ReflexiveOffset(f - z) += elementshift

                                ' MainReflexiveOffset keeps the element 0 offset used to label the
                                ' combo's items. It is set only while element 0 is chosen.
                                If PluginData.Reflexives.ReflexPosition(f - z) = 0 Then PluginData.Reflexives.MainReflexiveOffset(f - z) = PluginData.Reflexives.ReflexiveOffset(f - z)

                                ' The block at f itself has been reached, so the fields from the
                                ' next line on belong to it.
                                If layer = PluginData.Layer(f) Then
                                    f += 1
                                    Exit Do
                                End If

                                ' The next inner layer is read relative to the element chosen at
                                ' this layer.
                                offset = PluginData.Reflexives.ReflexiveOffset(f - z)


                                ' z is set to -1 so the increment below restarts the backward
                                ' search at f for the next layer.
                                z = -1
                                layer += 1

                            End If
                            z += 1
                        End If
                    Loop

                    Dim blockcombo As New ComboBox
                    Dim r As Integer = 60

                    ' The fourth field, when it is a positive number, sets the combo width;
                    ' otherwise the width is 60. Example: "1.Reflexive-12-48-100" reads the count
                    ' at 12 and the pointer at 16, steps 48 bytes per element and draws a combo
                    ' 100 wide.
                    If Not (PluginData.OtherStuff(Reflexive2) = Nothing) And (Val(PluginData.OtherStuff(Reflexive2)) > 0) Then
                        r = PluginData.OtherStuff(Reflexive2)
                    Else
                        r = 60
                    End If

                    blockcombo.Size = New Size(r, 20)
                    blockcombo.Location = New Point(tabcol, (10 + (tabrow * 22)))
                    tabcol += (r) + 2
                    ' Each element is labelled from the block's first field line that is not "*"
                    ' or Label. A Script line gives the item name of its index, and a String line
                    ' gives its text. Any other kind leaves every label empty.
                    fieldline = (f)
                    element = 0
                    ReDim elementlabels(PluginData.Reflexives.ReflexiveCount(Reflexive2) - 1)

                    Do
                        If (PluginData.Type(fieldline) = "*") Or (PluginData.Type(fieldline) = "Label") Then
                            fieldline += 1
                        Else
                            elementlabels(element) = ""
                            If (PluginData.Type(fieldline) = "Script") Or (PluginData.Type(fieldline) = "String") Then
                                If PluginData.Type(fieldline) = "Script" Then
                                    ' Read at element 0's offset plus the element number times
                                    ' ChunkSize, so each element gets its own label whichever
                                    ' element is chosen.
                                    code = (PluginData.Reflexives.MainReflexiveOffset(Reflexive2)) + PluginData.Location(fieldline) + ((PluginData.ChunkSize(Reflexive2) * element))
                                    br.BaseStream.Seek(code, SeekOrigin.Begin)
                                    labelindex = br.ReadInt16
                                    ' A negative index is used as its positive value. An index
                                    ' past the end of the item list leaves the label empty.
                                    If labelindex < 0 Then
                                        labelindex *= -1
                                    End If
                                    If labelindex < item.itemname.Length Then
                                        elementlabels(element) = " - " + (item.itemname(labelindex))
                                    End If


                                    ' Goes back to the block's first line for the next element;
                                    ' after the last element the If falls through to Exit Do.
                                    fieldline = (f)
                                    element += 1
                                    If Not element = PluginData.Reflexives.ReflexiveCount(Reflexive2) Then
                                        Continue Do
                                    End If


                                Else
                                    br.BaseStream.Seek((PluginData.Reflexives.MainReflexiveOffset(Reflexive2)) + PluginData.Location(fieldline) + ((PluginData.ChunkSize(Reflexive2) * element)), SeekOrigin.Begin)
                                    codestr = br.ReadChars(PluginData.OtherStuff(fieldline))

                                    elementlabels(element) = " - " + codestr

                                    fieldline = (f)
                                    element += 1
                                    If Not element = PluginData.Reflexives.ReflexiveCount(Reflexive2) Then
                                        Continue Do
                                    End If
                                End If


                            End If

                            Exit Do
                        End If
                    Loop

                    ' Str puts a space before a non-negative number, so Trim gives items such as
                    ' "2 - name".
                    For SD = 0 To PluginData.Reflexives.ReflexiveCount(Reflexive2) - 1
                        blockcombo.Items.Add(Trim(Str(SD)) + elementlabels(SD))
                    Next
                    ' A position left over from a longer block is reset to 0 before it is shown.
                    If PluginData.Reflexives.ReflexPosition(Reflexive2) > (PluginData.Reflexives.ReflexiveCount(Reflexive2) - 1) Then PluginData.Reflexives.ReflexPosition(Reflexive2) = 0
                    blockcombo.SelectedIndex = PluginData.Reflexives.ReflexPosition(Reflexive2)
                    blockcombo.BackColor = Color.Cornsilk
                    AddHandler blockcombo.SelectedIndexChanged, AddressOf ReflexiveSelectionChange
                    ' On a first draw the new combo is added. On a redraw, the combo already at
                    ' this page position gets the new items and selection instead.
                    If Not PluginData.Drawn Then
                        PluginData.TabXXX(I - 1).Controls.Add(blockcombo)
                    Else
                        Dim G As ComboBox
                        G = PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1))
                        G.Items.Clear()

                        For SD = 0 To PluginData.Reflexives.ReflexiveCount(Reflexive2) - 1
                            G.Items.Add(Trim(Str(SD)) + elementlabels(SD))
                        Next
                        ' The handler is detached while the selection is restored. Otherwise
                        ' setting SelectedIndex would fire ReflexiveSelectionChange, which calls
                        ' Plugin again from inside this pass.
                        RemoveHandler G.SelectedIndexChanged, AddressOf ReflexiveSelectionChange
                        G.SelectedIndex = PluginData.Reflexives.ReflexPosition(Reflexive2)
                        AddHandler G.SelectedIndexChanged, AddressOf ReflexiveSelectionChange

                    End If
                    ' Records where this block's combo sits, so ReflexiveSelectionChange can read
                    ' every block selection back before redrawing.
                    PluginData.Controls.ReflexiveControlNumber(PluginData.Controls.ReflexCount) = PluginData.Tabs.ControlCount(I - 1)
                    PluginData.Controls.ReflexiveControlLoc2(PluginData.Controls.ReflexCount) = Reflexive2
                    PluginData.Controls.ReflexiveTab(PluginData.Controls.ReflexCount) = I - 1
                    PluginData.Controls.ReflexCount += 1
                    ' The block combo counts as one record and one page position, so the positions
                    ' that follow line up with the controls actually added.
                    PluginData.Controls.Count += 1
                    PluginData.Tabs.ControlCount(I - 1) += 1

                    Application.DoEvents()

                End If

                ' Handles one line per turn, moving right by each control's width plus 2 pixels.
                Do

                    ' An empty type means there are no more parsed lines.
                    If PluginData.Type(f) = "" Then
                        Exit Do
                    End If

                    If PluginData.Type(f) = "Reflexive" Then
                        GoTo drawblock
                    End If
                    ' A Tab line starts a new page named by its third field, and later controls go
                    ' on it from the top left. Example: "0.Tab-0-Stats" makes a page titled Stats.
                    If PluginData.Type(f) = "Tab" Then
                        If Not PluginData.Drawn Then
                            tabrow = 0
                            tabcol = 10
                            PluginData.TabXXX(I) = New TabPage
                            PluginData.TabXXX(I).Text = PluginData.ChunkSize(f)
                            PluginData.TabXXX(I).BackColor = Color.White
                            PluginData.TabXXX(I).AutoScroll = True
                            PluginData.TabXXX(I).BorderStyle = BorderStyle.FixedSingle
                            pluginpanel.TabPages.Add(PluginData.TabXXX(I))
                        End If
                        ' This counter is reset on redraws too, so positions on this page start
                        ' again at 0.
                        PluginData.Tabs.ControlCount(I) = 0
                        I += 1
                    End If
                    ' "*" acts as a line break: it moves down ChunkSize rows and back to the left
                    ' edge.
                    If PluginData.Type(f) = "*" Then
                        tabrow += PluginData.ChunkSize(f)
                        tabcol = 10
                        k = 0
                    End If
                    ' Spacer leaves a gap of ChunkSize pixels.
                    If PluginData.Type(f) = "Spacer" Then
                        tabcol += PluginData.ChunkSize(f)
                    End If
                    ' Label shows its second field as text, ChunkSize wide. The fourth field picks
                    ' Left, Center or Right alignment, and anything else centres the text.
                    ' Example: "1.Label-Health-80-Left".
                    If PluginData.Type(f) = "Label" Then

                        Dim T As New Label
                        T.Text = PluginData.Location(f)
                        T.BorderStyle = BorderStyle.FixedSingle
                        T.BackColor = Color.CornflowerBlue
                        If (PluginData.OtherStuff(f) = Nothing) Or (PluginData.OtherStuff(f) = "") Then
                            T.TextAlign = ContentAlignment.MiddleCenter
                        Else
                            If PluginData.OtherStuff(f) = "Left" Then
                                T.TextAlign = ContentAlignment.MiddleLeft
                            ElseIf PluginData.OtherStuff(f) = "Center" Then
                                T.TextAlign = ContentAlignment.MiddleCenter
                            ElseIf PluginData.OtherStuff(f) = "Right" Then
                                T.TextAlign = ContentAlignment.MiddleRight
                            Else
                                T.TextAlign = ContentAlignment.MiddleCenter
                            End If
                        End If

                        T.Size = New Size(PluginData.ChunkSize(f), 20)
                        T.Location = New Point(tabcol, (10 + (tabrow * 22)))
                        If Not PluginData.Drawn Then
                            PluginData.TabXXX(I - 1).Controls.Add(T)
                        End If
                        tabcol += PluginData.ChunkSize(f) + 2
                        PluginData.Controls.Type(PluginData.Controls.Count) = "Label"
                        PluginData.Controls.Count += 1
                        PluginData.Tabs.ControlCount(I - 1) += 1

                    End If
                    ' Float, Int16 and Int32 read a value at the current block's chosen-element
                    ' offset plus Location and show it in a box ChunkSize wide.
                    If PluginData.Type(f) = "Float" Then

                        br.BaseStream.Seek(PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f), SeekOrigin.Begin)
                        Dim number
                        number = br.ReadSingle
                        Dim t As New TextBox
                        t.Text = number
                        t.BorderStyle = BorderStyle.FixedSingle
                        t.Size = New Size(PluginData.ChunkSize(f), 20)
                        t.Location = New Point(tabcol, (10 + (tabrow * 22)))
                        If Not PluginData.Drawn Then
                            PluginData.TabXXX(I - 1).Controls.Add(t)
                        Else
                            ' On a redraw, the control already at this page position takes the new
                            ' value.
                            PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1)).Text = number
                        End If
                        If k < PluginData.Reflexives.ReflexiveCount(Reflexive2) Then k = PluginData.Reflexives.ReflexiveCount(Reflexive2) - 1
                        tabcol += PluginData.ChunkSize(f) + 2
                        PluginData.Controls.Type(PluginData.Controls.Count) = "Float"
                        ' The absolute offset is logged so Plugins can write back to the same
                        ' place.
                        PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)
                        PluginData.Controls.Count += 1
                        PluginData.Tabs.ControlCount(I - 1) += 1

                    End If
                    ' Laid out the same way as Float, reading two bytes.
                    If PluginData.Type(f) = "Int16" Then

                        br.BaseStream.Seek(PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f), SeekOrigin.Begin)
                        Dim number
                        number = br.ReadInt16

                        Dim t As New TextBox
                        t.Text = number
                        t.BorderStyle = BorderStyle.FixedSingle

                        t.Size = New Size(PluginData.ChunkSize(f), 20)
                        t.Location = New Point(tabcol, (10 + (tabrow * 22)))
                        If Not PluginData.Drawn Then
                            PluginData.TabXXX(I - 1).Controls.Add(t)
                        Else
                            PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1)).Text = number
                        End If
                        If k < PluginData.Reflexives.ReflexiveCount(Reflexive2) Then k = PluginData.Reflexives.ReflexiveCount(Reflexive2) - 1
                        tabcol += PluginData.ChunkSize(f) + 2
                        PluginData.Controls.Type(PluginData.Controls.Count) = "Int16"
                        PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)
                        PluginData.Controls.Count += 1
                        PluginData.Tabs.ControlCount(I - 1) += 1

                    End If
                    ' Laid out the same way as Int16, reading four bytes.
                    If PluginData.Type(f) = "Int32" Then

                        br.BaseStream.Seek(PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f), SeekOrigin.Begin)
                        Dim number
                        number = br.ReadInt32

                        Dim t As New TextBox
                        t.Text = number
                        t.BorderStyle = BorderStyle.FixedSingle

                        t.Size = New Size(PluginData.ChunkSize(f), 20)
                        t.Location = New Point(tabcol, (10 + (tabrow * 22)))
                        If Not PluginData.Drawn Then
                            PluginData.TabXXX(I - 1).Controls.Add(t)
                        Else
                            PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1)).Text = number
                        End If

                        tabcol += PluginData.ChunkSize(f) + 2
                        PluginData.Controls.Type(PluginData.Controls.Count) = "Int32"
                        PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)
                        PluginData.Controls.Count += 1
                        PluginData.Tabs.ControlCount(I - 1) += 1
                    End If

                    ' Script reads an Int16 item index and shows it as a combo of every item name
                    ' with that entry selected.
                    If PluginData.Type(f) = "Script" Then
                        Dim fieldoffset = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)
                        br.BaseStream.Seek(fieldoffset, SeekOrigin.Begin)
                        Dim itemindex
                        itemindex = br.ReadInt16
                        If itemindex < 0 Then
                            itemindex *= -1
                        End If
                        ' "Invisible" in the fourth field draws nothing and logs no record, so
                        ' neither the page positions nor Plugins see the field.
                        If Not PluginData.OtherStuff(f) = "Invisible" Then
                            Dim s As New ComboBox
                            s.Size = New Size(PluginData.ChunkSize(f), 20)
                            s.Location = New Point(tabcol, (10 + (tabrow * 22)))
                            Dim itemno

                            For itemno = 0 To map.ItemCount - 1
                                s.Items.Add(item.itemname(itemno))
                            Next
                            If Not (itemindex = -1) And (itemindex < map.ItemCount) Then s.SelectedIndex = (itemindex)

                            If Not PluginData.Drawn Then
                                PluginData.TabXXX(I - 1).Controls.Add(s)
                            Else
                                Dim m As ComboBox
                                m = PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1))
                                If itemindex <> -1 Then m.SelectedIndex = itemindex
                            End If
                            tabcol += (PluginData.ChunkSize(f) + 2)
                            PluginData.Controls.Type(PluginData.Controls.Count) = "Script"
                            PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = fieldoffset
                            PluginData.Controls.Count += 1
                            PluginData.Tabs.ControlCount(I - 1) += 1
                        End If
                    End If


                    ' String reads as many characters as the fourth field gives and limits typing
                    ' to that length; "Invisible" in the fifth field hides it. Example:
                    ' "1.String-20-100-32" reads 32 characters at offset 20 into a box 100 wide.
                    If PluginData.Type(f) = "String" Then

                        br.BaseStream.Seek(PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f), SeekOrigin.Begin)
                        Dim chars As Object = br.ReadChars(PluginData.OtherStuff(f))
                        If Not PluginData.OtherOtherStuff(f) = "Invisible" Then
                            Dim s As New TextBox
                            s.MaxLength = PluginData.OtherStuff(f)
                            s.Text = chars
                            s.BorderStyle = BorderStyle.FixedSingle
                            s.Size = New Size(PluginData.ChunkSize(f), 20)
                            s.Location = New Point(tabcol, (10 + (tabrow * 22)))
                            If Not PluginData.Drawn Then
                                PluginData.TabXXX(I - 1).Controls.Add(s)
                            Else
                                PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1)).Text = chars
                            End If
                            tabcol += (PluginData.ChunkSize(f)) + 2

                            PluginData.Controls.Type(PluginData.Controls.Count) = "String"
                            PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)
                            ' Plugins uses this line number to look up the field length for
                            ' padding.
                            PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = f
                            PluginData.Controls.Count += 1
                            PluginData.Tabs.ControlCount(I - 1) += 1
                        End If

                    End If
                    ' Flag reads four bytes and draws 32 rows, one checkbox and one label per bit,
                    ' each row below the last.
                    If PluginData.Type(f) = "Flag" Then

                        offset = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)
                        br.BaseStream.Seek(offset, SeekOrigin.Begin)
                        Dim flagcode() As Byte = br.ReadBytes(4)

                        ' BitArray takes the bits lowest first within each byte, so bit n is bit n
                        ' Mod 8 of byte n \ 8. Example: the bytes 1, 2, 0, 0 set bits 0 and 9.
                        Dim bits As New BitArray(flagcode)
                        Dim bitnum
                        For bitnum = 0 To 31
                            Dim bitbox As New CheckBox
                            Dim pairno
                            If bits.Item(bitnum) Then bitbox.Checked = True
                            bitbox.Size = New Size(PluginData.ChunkSize(f), 20)
                            bitbox.Location = New Point(tabcol, (10 + (tabrow * 22)))
                            Dim bitlabel As New Label
                            bitlabel.Size = New Size(200, 20)
                            bitlabel.Location = New Point(tabcol + 5 + PluginData.ChunkSize(f), (10 + (tabrow * 22)))
                            bitlabel.Text = Convert.ToString(bitnum) + ". "
                            bitlabel.TextAlign = ContentAlignment.MiddleLeft
                            bitlabel.BorderStyle = BorderStyle.FixedSingle
                            bitlabel.BackColor = Color.CornflowerBlue
                            Dim pair As String = ""
                            Dim pairbit As Integer

                            ' Names are looked up in the "bit|name" fields, from field 3 on.
                            If PluginData.Split(f).Length > 3 Then
                                ' Example: "1.Flag-0-20-0|Alive-3|Dead" names bit 0 Alive and bit
                                ' 3 Dead; the other bits show only their number.
                                For pairno = 0 To ((PluginData.Split(f).Length) - 4)
                                    pair = PluginData.Split(f)(pairno + 3)
                                    Dim ar() As Object = pair.Split("|"c)
                                    pairbit = Val(ar(0))
                                    If pairbit = bitnum Then
                                        bitlabel.Text += ar(1)
                                        Exit For
                                    End If
                                Next
                            End If
                            ' On a redraw, only the checkbox's state is copied; the label is left
                            ' as it was.
                            If Not PluginData.Drawn Then
                                PluginData.TabXXX(I - 1).Controls.Add(bitbox)
                                PluginData.TabXXX(I - 1).Controls.Add(bitlabel)
                            Else
                                Dim drawnbox As CheckBox
                                drawnbox = PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1))
                                drawnbox.Checked = bitbox.Checked
                            End If
                            tabrow += 1
                            ' Each bit logs two records and two page positions, a Flag and then a
                            ' Label, 64 per field. Plugins relies on that count.
                            PluginData.Controls.Type(PluginData.Controls.Count) = "Flag"
                            PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = offset
                            PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = f
                            PluginData.Controls.Count += 1
                            PluginData.Tabs.ControlCount(I - 1) += 1
                            PluginData.Controls.Type(PluginData.Controls.Count) = "Label"
                            PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = offset
                            PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = f
                            PluginData.Controls.Count += 1
                            PluginData.Tabs.ControlCount(I - 1) += 1
                        Next


                    End If
                    ' Ident reads a tag ID and shows two combos: the tag type, 60 wide, and the
                    ' names of tags of that type, ChunkSize wide.
                    If PluginData.Type(f) = "Ident" Then
                        Dim fieldoffset = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)
                        br.BaseStream.Seek(fieldoffset, SeekOrigin.Begin)
                        Dim ident
                        ident = br.ReadInt32
                        ' The result is -1 when no tag has that ID.
                        Dim tagindex = FindByID(ident)

                        Dim s As New ComboBox
                        Dim typeno
                        For typeno = 0 To map.TagTypes.Length - 1
                            s.Items.Add(map.TagTypes(typeno))
                        Next
                        ' The list is sorted here, so an index into TagTypes is not an index into
                        ' the combo.
                        s.Sorted = True
                        If Not tagindex = -1 Then
                            ' FindString returns the first item that starts with the given text.
                            s.SelectedIndex = s.FindString(my.TagType(tagindex), 0)
                        Else
                            ' With no match, the first type in sorted order is shown, and the name
                            ' combo below selects Nulled Out.
                            s.SelectedIndex = 0
                        End If
                        ' This handler is attached to a combo that is added only on a first draw.
                        ' On a redraw, the handler already on the existing combo runs when its
                        ' selection changes.
                        AddHandler s.SelectedIndexChanged, AddressOf PluginIdentTagTypeChange
                        s.Size = New Size(60, 20)
                        s.Location = New Point(tabcol, (10 + (tabrow * 22)))


                        If Not PluginData.Drawn Then
                            PluginData.TabXXX(I - 1).Controls.Add(s)
                        Else
                            Dim m As ComboBox
                            ' Setting this selection can fire PluginIdentTagTypeChange, which
                            ' refills the next combo and selects its item 0. The name combo is set
                            ' after that, so its selection is the one that stays.
                            m = PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1))
                            If Not tagindex = -1 Then
                                m.SelectedIndex = m.FindString(my.TagType(tagindex), 0)
                            Else
                                m.SelectedIndex = 0
                            End If
                        End If
                        tabcol += 62
                        ' This record only counts a page position. The Ident record below carries
                        ' the offset, and Plugins finds the type combo one position before the
                        ' name combo.
                        PluginData.Controls.Type(PluginData.Controls.Count) = "TagType"
                        PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)

                        PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = f
                        PluginData.Controls.ControlNumber(PluginData.Controls.Count) = PluginData.Tabs.ControlCount(I - 1)
                        PluginData.Controls.Count += 1
                        PluginData.Tabs.ControlCount(I - 1) += 1

                        Dim s2 As New ComboBox
                        If Not tagindex = -1 Then
                            Dim xi
                            For xi = 0 To map.MetaCount - 1
                                If my.TagType(tagindex) = my.TagType(xi) Then s2.Items.Add(my.Name(xi))
                            Next
                        Else
                            Dim xi
                            For xi = 0 To map.MetaCount - 1
                                ' With no matching tag, the names listed are those of the type
                                ' shown first.
                                If s.Items(0) = my.TagType(xi) Then s2.Items.Add(my.Name(xi))
                            Next


                        End If
                        ' Turning Sorted on and then off sorts the names once, so the "Nulled Out"
                        ' entry added next stays last.
                        s2.Sorted = True
                        s2.Sorted = False
                        s2.Items.Add("Nulled Out")
                        If Not tagindex = -1 Then
                            s2.SelectedIndex = s2.FindString(my.Name(tagindex), -1)
                        Else
                            s2.SelectedIndex = s2.FindString("Nulled Out", -1)
                        End If
                        s2.Size = New Size(PluginData.ChunkSize(f), 20)
                        s2.Location = New Point(tabcol, (10 + (tabrow * 22)))


                        If Not PluginData.Drawn Then
                            PluginData.TabXXX(I - 1).Controls.Add(s2)
                        Else
                            Dim m As ComboBox
                            m = PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1))
                            If Not tagindex = -1 Then
                                m.SelectedIndex = m.FindString(my.Name(tagindex), -1)
                            Else
                                m.SelectedIndex = m.FindString("Nulled Out", -1)
                            End If
                        End If
                        tabcol += (PluginData.ChunkSize(f) + 2)
                        PluginData.Controls.Type(PluginData.Controls.Count) = "Ident"
                        ' Holds the resolved tag index, or -1 when the ID matched no tag.
                        PluginData.Controls.Ident(PluginData.Controls.Count) = tagindex
                        PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.Location(f)
                        PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = f
                        PluginData.Controls.ControlNumber(PluginData.Controls.Count) = PluginData.Tabs.ControlCount(I - 1)
                        PluginData.Controls.Count += 1
                        PluginData.Tabs.ControlCount(I - 1) += 1

                    End If

                    ' Index16 shows a choice from a list held in the tag. The Int16 at the fifth
                    ' field of the current block is the chosen index, and the list's count and
                    ' pointer sit at Location in the tag's own data.
                    If PluginData.Type(f) = "Index16" Then


                        Dim fieldoffset = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.OtherOtherStuff(f)
                        Dim chosen
                        br.BaseStream.Seek(fieldoffset, SeekOrigin.Begin)
                        chosen = br.ReadInt16
                        ' The list is read from the selected tag's top level, not from the current
                        ' block.
                        fieldoffset = my.Offset(map.SelectedTag) + PluginData.Location(f)
                        br.BaseStream.Seek(fieldoffset, SeekOrigin.Begin)
                        Dim listcount As Object = br.ReadInt32
                        If listcount < 0 OrElse listcount > br.BaseStream.Length Then
                            listcount = 0
                        End If
                        Dim listoffset As Object = Convert.ToInt64(br.ReadUInt32()) - map.SecondaryMagic
                        Dim codes() As Object
                        ' A count of 0 gives an empty array, so the loop below adds nothing.
                        ReDim codes(listcount - 1)
                        Dim s As New ComboBox
                        Dim elementno
                        ' Each element is ChunkSize bytes, and its label is read at the fourth
                        ' field inside it. It is read as a tag ID when the seventh field is
                        ' "Ident", or as a string whose length is the eighth field when it is
                        ' "String". Example: "1.Index16-40-16-4-2-150-String-32" reads the list
                        ' count at tag offset 40 and labels each 16-byte element with the 32
                        ' characters at 4 inside it. It takes the chosen index from offset 2 in
                        ' the current block and draws the combo 150 wide.
                        For elementno = 0 To (listcount - 1)
                            If PluginData.OtherOtherCrap(f) = "Ident" Then
                                br.BaseStream.Seek(listoffset + (elementno * PluginData.ChunkSize(f)) + PluginData.OtherStuff(f), SeekOrigin.Begin)
                                Dim idcode
                                idcode = br.ReadInt32
                                ' An ID of -1, or one that matches no tag, is labelled Nulled Out.
                                If idcode = -1 OrElse FindByID(idcode) = -1 Then
                                    codes(elementno) = "Nulled Out"
                                Else
                                    codes(elementno) = my.Name(FindByID(idcode))

                                End If
                                s.Items.Add(Trim(Str(elementno)) + " - " + codes(elementno))
                            ElseIf PluginData.OtherOtherCrap(f) = "String" Then
                                br.BaseStream.Seek(listoffset + (elementno * PluginData.ChunkSize(f)) + PluginData.OtherStuff(f), SeekOrigin.Begin)
                                Dim labeltext As String = New String(br.ReadChars(PluginData.OtherShit(f)))
                                codes(elementno) = labeltext
                                s.Items.Add(Trim(Str(elementno)) + " - " + codes(elementno))
                            End If
                        Next



                        ' "None" is appended after the elements, at index listcount, and stands
                        ' for a stored -1.
                        s.Items.Add("None")

                        If chosen = -1 Then
                            s.SelectedIndex = (listcount)
                        Else
                            s.SelectedIndex = (chosen)
                        End If
                        ' The width comes from the sixth field.
                        s.Size = New Size((PluginData.OtherCrap(f)), 20)
                        s.Location = New Point(tabcol, (10 + (tabrow * 22)))

                        If Not PluginData.Drawn Then
                            PluginData.TabXXX(I - 1).Controls.Add(s)
                        Else
                            Dim m As ComboBox
                            m = PluginData.TabXXX(I - 1).Controls(PluginData.Tabs.ControlCount(I - 1))
                            If chosen = -1 Then
                                m.SelectedIndex = (listcount)
                            Else
                                m.SelectedIndex = (chosen)

                            End If

                        End If
                        tabcol += (PluginData.OtherCrap(f) + 2)
                        PluginData.Controls.Type(PluginData.Controls.Count) = "Index16"
                        ' Logged at the chosen-index offset, which is the value Plugins writes.
                        PluginData.Controls.ReflexiveOffset(PluginData.Controls.Count) = PluginData.Reflexives.ReflexiveOffset(Reflexive2) + PluginData.OtherOtherStuff(f)

                        PluginData.Controls.ReflexiveControlLoc(PluginData.Controls.Count) = f
                        PluginData.Controls.ControlNumber(PluginData.Controls.Count) = PluginData.Tabs.ControlCount(I - 1)
                        PluginData.Controls.Count += 1
                        PluginData.Tabs.ControlCount(I - 1) += 1

                    End If
                    f += 1
                    ' A following Reflexive line jumps straight to drawblock to resolve its block.
                    If (Not PluginData.Layer(f) = j) And (PluginData.Type(f) = "Reflexive") Then
                        GoTo drawblock
                    End If

                    Application.DoEvents()
                Loop While f <= ps - 1

' Reached after the last line, or from an empty block with no later block.
done:
                br.Close()
                mapstream.Close()
                pluginpanel.Enabled = True
                ' The next pass for the same tag updates these controls instead of adding new
                ' ones.
                PluginData.Drawn = True
            Catch ex As Exception
                If fs IsNot Nothing Then fs.Close()
                If mapstream IsNot Nothing Then mapstream.Close()
                MsgBox(ex.Message)
            End Try

        End Sub


        Private Sub pluginpanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        End Sub

        ''' <summary>
        ''' Runs when a block combo's selection changes. It saves every block's current choice,
        ''' because Plugin recomputes all offsets from ReflexPosition. It then reruns Plugin for the
        ''' same tag, which refreshes the pages in place and moves every field to the chosen
        ''' elements.
        ''' </summary>
        Private Sub ReflexiveSelectionChange(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim c As ComboBox
            c = sender
            Dim blockno

            For blockno = 0 To PluginData.Controls.ReflexCount - 1
                Dim blockcombo As ComboBox
                blockcombo = PluginData.TabXXX(PluginData.Controls.ReflexiveTab(blockno)).Controls(PluginData.Controls.ReflexiveControlNumber(blockno))
                PluginData.Reflexives.ReflexPosition(PluginData.Controls.ReflexiveControlLoc2(blockno)) = blockcombo.SelectedIndex
            Next
            ' The plugin file is found by the selected tag's type in a plugins folder beside the
            ' program.
            Dim pluginpath = Application.StartupPath & "\plugins\" + my.TagType(map.SelectedTag) + ".txt"
            Plugin(map.currentpath, pluginpath, map.currentpanel)
            ' Plugin disabled and re-enabled the panel, so focus goes back to the combo that
            ' changed.
            c.Focus()
        End Sub
        ''' <summary>
        ''' Writes the values shown on the pages back into filename. Records are replayed in the
        ''' order Plugin logged them, while i and t track the page and position of the matching
        ''' control. Kinds with no branch here, such as labels, TagType and block combos, only
        ''' advance t. Each write opens and closes its own stream.
        ''' </summary>
        Sub Plugins(ByVal filename As String)
            Dim i, t

            i = 0
            t = 0
            Dim record

            For record = 0 To PluginData.Controls.Count - 1
                ' An empty page, such as Main when the first line that makes a control is a Tab,
                ' is stepped over.
                If PluginData.Tabs.ControlCount(i) = 0 Then

                    i += 1
                End If
                If PluginData.Controls.Type(record) = "Int16" Then
                    Dim io As New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim write As BinaryWriter = New BinaryWriter(io)
                    write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(record), SeekOrigin.Begin)
                    Dim writ As Short
                    ' Val returns a Double. Converting it to Short or Integer throws
                    ' OverflowException when the text is outside the field's range: the field
                    ' then keeps its bytes, the message is shown, and the save goes on.
                    Try
                        ' Val reads the leading number, stops at the first character it can't use
                        ' and takes only "." as a decimal point, so "12abc" saves 12 and "abc"
                        ' saves 0. The Double is rounded to the nearest whole number, with halves
                        ' going to even.
                        writ = Val(PluginData.TabXXX(i).Controls(t).Text)
                        write.Write(writ)
                    Catch ex As OverflowException
                        MsgBox(ex.Message)
                    End Try
                    write.Close()
                    io.Close()
                End If
                If PluginData.Controls.Type(record) = "Index16" Then
                    Dim io As New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim write As BinaryWriter = New BinaryWriter(io)
                    Dim indexcombo As ComboBox
                    ' The combo is found by its logged page position rather than by t.
                    indexcombo = PluginData.TabXXX(i).Controls(PluginData.Controls.ControlNumber(record))
                    Dim writ As Short
                    writ = indexcombo.SelectedIndex

                    ' The last item is "None", which is saved as -1.
                    If writ = indexcombo.Items.Count - 1 Then writ = -1
                    write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(record), SeekOrigin.Begin)
                    write.Write(writ)
                    write.Close()
                    io.Close()
                End If
                If PluginData.Controls.Type(record) = "Int32" Then
                    Dim io As New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim write As BinaryWriter = New BinaryWriter(io)
                    write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(record), SeekOrigin.Begin)
                    Dim writ As Integer
                    Try
                        writ = Val(PluginData.TabXXX(i).Controls(t).Text)
                        write.Write(writ)
                    Catch ex As OverflowException
                        MsgBox(ex.Message)
                    End Try
                    write.Close()
                    io.Close()
                End If
                If PluginData.Controls.Type(record) = "Float" Then
                    Dim io As New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim write As BinaryWriter = New BinaryWriter(io)
                    write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(record), SeekOrigin.Begin)
                    Dim writ As Single
                    ' Uses the same Val parsing as Int16, so "1.5e2" saves 150.
                    writ = Val(PluginData.TabXXX(i).Controls(t).Text)
                    write.Write(writ)
                    write.Close()
                    io.Close()
                End If
                If PluginData.Controls.Type(record) = "Script" Then
                    Dim itemindex As Short
                    Dim zero As Byte
                    Dim io As New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim write As BinaryWriter = New BinaryWriter(io)
                    write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(record), SeekOrigin.Begin)
                    Dim scriptcombo As ComboBox
                    ' Typed text that exactly equals an item name overrides the selected index;
                    ' when names repeat, the last match wins.
                    scriptcombo = PluginData.TabXXX(i).Controls(t)
                    Dim typed As String = PluginData.TabXXX(i).Controls(t).Text
                    itemindex = scriptcombo.SelectedIndex
                    Dim itemno
                    For itemno = 0 To map.ItemCount - 1

                        If (typed = item.itemname(itemno)) Then itemindex = itemno
                    Next

                    ' A Script field is four bytes: the Int16 index, a zero byte, and the byte
                    ' length of the item name. Example: index 7 named "abc" gives 7, 0, 3. With no
                    ' item chosen the field keeps its bytes.
                    If itemindex <> -1 Then
                        write.Write(itemindex)
                        zero = 0
                        Dim namelength As Byte = Len(item.itemname(itemindex))
                        write.Write(zero)
                        write.Write(namelength)
                    End If
                    write.Close()
                    io.Close()
                End If
                If PluginData.Controls.Type(record) = "String" Then


                    Dim io As New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    ' ASCII writes one byte per character, and a character outside it as "?".
                    Dim write As StreamWriter = New StreamWriter(io, System.Text.Encoding.ASCII)
                    write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(record), SeekOrigin.Begin)
                    Dim writ As String
                    writ = PluginData.TabXXX(i).Controls(t).Text
                    ' Encoding.ASCII writes no preamble, so the text starts exactly at the offset;
                    ' closing the writer flushes it.
                    write.Write(writ)
                    write.Close()
                    io.Close()
                    ' Zero-fills the rest of the field. Example: a 32-character field holding
                    ' "abc" gets 3 text bytes followed by 29 zeros. Text as long as the field or
                    ' longer gets no padding.
                    io = New System.IO.FileStream(filename, FileMode.Open)
                    Dim write2 As BinaryWriter = New BinaryWriter(io)
                    write2.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(record) + Len(writ), SeekOrigin.Begin)

                    Dim zero As Byte = 0
                    ' The field length is the fourth field of the plugin line logged for this
                    ' record.
                    Dim padding = PluginData.OtherStuff(PluginData.Controls.ReflexiveControlLoc(record)) - Len(writ)
                    Dim n
                    For n = 0 To padding - 1

                        write2.Write(zero)
                    Next
                    write2.Close()
                    io.Close()
                End If
                If PluginData.Controls.Type(record) = "Flag" Then
                    Dim io As New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim write As BinaryWriter = New BinaryWriter(io)
                    Dim offset = PluginData.Controls.ReflexiveOffset(record)
                    Dim read As BinaryReader = New BinaryReader(io)
                    Dim oldbytes() As Byte
                    read.BaseStream.Seek(offset, SeekOrigin.Begin)
                    oldbytes = read.ReadBytes(4)
                    ' All 32 bits are overwritten from the checkboxes, so the old bytes only give
                    ' the BitArray its size. Example: with only bits 0 and 15 checked, the bytes
                    ' written are 1, 128, 0, 0.
                    Dim bits As New BitArray(oldbytes)
                    Dim newbytes(3) As Byte
                    Dim bitno As Integer = 0
                    Do
                        Dim bitbox As CheckBox
                        ' Checkboxes and labels alternate, so bit n's checkbox is two times n
                        ' positions after the first one, which sits at t.
                        bitbox = PluginData.TabXXX(i).Controls(t + (bitno * 2))
                        bits.Item(bitno) = bitbox.Checked


                        bitno += 1
                    Loop Until bitno > 31
                    bits.CopyTo(newbytes, 0)


                    write.BaseStream.Seek(offset, SeekOrigin.Begin)
                    write.Write(newbytes)
                    write.Close()
                    io.Close()
                    ' Skips this flag's remaining 63 records and controls, 32 checkboxes plus 32
                    ' labels minus the one just handled.
                    record += 63
                    t += 63
                End If
                If PluginData.Controls.Type(record) = "Ident" Then
                    Dim io As New System.IO.FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim write As BinaryWriter = New BinaryWriter(io)
                    Dim typecombo As ComboBox
                    ' The type combo is the position just before the logged name combo, as Plugin
                    ' added them.
                    typecombo = PluginData.TabXXX(i).Controls(PluginData.Controls.ControlNumber(record) - 1)
                    Dim namecombo As ComboBox
                    namecombo = PluginData.TabXXX(i).Controls(PluginData.Controls.ControlNumber(record))

                    Dim ident As Integer = -1
                    ' "Nulled Out" writes -1. So does any type and name pair with no matching tag,
                    ' typed or with nothing chosen, and the first match wins.
                    If Not namecombo.Text = "Nulled Out" Then
                        Dim tagno
                        For tagno = 0 To map.MetaCount - 1
                            If (my.TagType(tagno) = typecombo.Text) And (my.Name(tagno) = namecombo.Text) Then
                                ident = my.Ident(tagno)
                                Exit For
                            End If
                        Next
                    End If

                    write.BaseStream.Seek(PluginData.Controls.ReflexiveOffset(record), SeekOrigin.Begin)
                    write.Write(ident)
                    write.Close()
                    io.Close()
                End If

                ' t moves to the control of the next record.
                t += 1

                ' Past the last control on this page, so the count moves to the next page.
                If t >= map.currentpanel.TabPages(i).Controls.Count Then
                    i += 1
                    t = 0
                End If
                ' All pages are done, so the panel is enabled and the remaining records are left.
                If i = map.currentpanel.TabPages.Count Then
                    map.currentpanel.Enabled = True
                    Exit For
                End If
            Next


        End Sub


        ''' <summary>
        ''' Searches the tag IDs in order and returns the index of the first tag with that ID, or
        ''' -1. The result is typed Object because no return type is given.
        ''' </summary>
        Function FindByID(ByVal xid As Integer)
            Dim q
            FindByID = -1
            For q = 0 To map.MetaCount - 1
                If my.Ident(q) = xid Then
                    FindByID = q
                    Exit For
                End If
            Next


        End Function
        ''' <summary>
        ''' Refills the name combo next to an Ident type combo with every tag of the newly chosen
        ''' type, sorted, followed by "Nulled Out". Item 0 is then selected, which is the first
        ''' name, or Nulled Out when the type has no tags.
        ''' </summary>
        Private Sub PluginIdentTagTypeChange(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim typecombo As ComboBox
            typecombo = sender
            ' The name combo must be the very next control on the sender's tab.
            Dim index = typecombo.Parent.Controls.IndexOf(typecombo)
            Dim namecombo As ComboBox
            namecombo = typecombo.Parent.Controls(index + 1)
            namecombo.Items.Clear()
            Dim tagno
            For tagno = 0 To map.MetaCount - 1
                If my.TagType(tagno) = typecombo.Items(typecombo.SelectedIndex) Then
                    namecombo.Items.Add(my.Name(tagno))
                End If
            Next

            namecombo.Sorted = True
            namecombo.Sorted = False

            namecombo.Items.Add("Nulled Out")


            namecombo.SelectedIndex = 0

        End Sub


        Sub clearplugin()
            plug = New PluginData
        End Sub

    End Class


End Class
