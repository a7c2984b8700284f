' Builds a TreeView of types from one SQL query, so cnstr and substr must be set before iniform
' runs. iniform loads the rows into the shared DataSet table "types" and makes roots of the rows
' whose maptypeid is two characters long. Each node then gets as children the rows whose typeid
' equals the text before the first space in its name, recursing until no rows match. The dv and
' nodename fields are reused by every lookup. fillnode is a separate recursive helper that checks
' or unchecks a whole subtree.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Public Class getMPType
    Private da As SqlDataAdapter
    Private ds As New DataSet
    Private dv As New DataView
    Private nodename(), nodeid() As String
    Private strsub As String
    Private viewsub As String
    Private strcn As String
    Private cnKS As SqlConnection

    ''' <summary>
    ''' Sets Checked on every node in parent and on all their descendants. The child argument is
    ''' reassigned as the loop variable, so its incoming value has no effect.
    ''' </summary>
    Public Shared Sub fillnode(ByVal child As TreeNode, ByVal parent As TreeNodeCollection, ByVal checked As Boolean)
        If checked Then
            For Each child In parent
                child.Checked = True
                Call fillnode(child, child.Nodes(), True)
            Next
        Else
            For Each child In parent
                child.Checked = False
                Call fillnode(child, child.Nodes(), False)
            Next
        End If
    End Sub
    Private Sub iniadpt()
        cnKS = New SqlConnection(strcn)
        da = New SqlDataAdapter(strsub, cnKS)
        ' ds outlives each call, so its rows from an earlier call to iniform are cleared before
        ' the query's rows are filled again. Turning constraints back on checks the filled rows.
        ds.Clear()
        ds.EnforceConstraints = False
        da.Fill(ds, "types")
        ds.EnforceConstraints = True
    End Sub

    ''' <summary>
    ''' The steps must run in this order: iniadpt fills the table that the filters read, and
    ''' getMainStrings leaves the root names in nodename for addsubnodes. An exception ends the
    ''' build with a message and keeps the nodes added so far.
    ''' </summary>
    Public Sub iniform(ByVal tv As TreeView)
        Try
            Call iniadpt()
            Call getMainStrings()
            Call addsubnodes(tv.Nodes(), nodename)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            If cnKS IsNot Nothing AndAlso cnKS.State <> ConnectionState.Closed Then cnKS.Close()
        End Try

    End Sub
    Private Function getSubStrings(ByVal substr As String) As String()
        Dim i As Integer
        ' For a name "01 abc", n is "01" and the filter matches typeid '01'. For a name with no
        ' space, IndexOf returns -1, so Substring throws outside the Try and iniform reports the
        ' error.
        Dim n As String = substr.Substring(0, substr.IndexOf(" "))
        Try
            With dv
                .Table = ds.Tables("types")
                .RowFilter = "typeid='" + n.Replace("'", "''") + "'"
            End With
            i = dv.Count
            ' With no matching rows, i is 0, so ReDim nodename(-1) gives an empty array, and that
            ' ends the recursion in addsubnodes.
            ReDim nodename(i - 1)
            Dim j As Int16
            For j = 0 To i - 1
                nodename(j) = CType(dv.Item(j).Item("typename"), String)
            Next
            Return nodename
        Catch ex As Exception
            MsgBox(ex.Message)
            Return New String() {}
        End Try
    End Function
    Private Sub getMainStrings()
        Dim i As Integer
        Try
            With dv
                .Table = ds.Tables("types")
                .RowFilter = "len(maptypeid)=2"
            End With
            i = dv.Count
            ReDim nodename(i - 1)
            Dim j As Int16
            For j = 0 To i - 1
                nodename(j) = CType(dv.Item(j).Item("typename"), String)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fathernode(j) is the node just added only when the collection starts out empty. The loop
    ''' still walks its own array after getSubStrings redims nodename, because ReDim gives the field
    ''' a new array and leaves this parameter untouched.
    ''' </summary>
    Private Function addsubnodes(ByRef Fathernode As TreeNodeCollection, ByVal subnodestring() As String)
        Dim j As Integer
        Dim s() As String
        For j = 0 To subnodestring.GetUpperBound(0)
            Fathernode.Add(subnodestring(j))
            s = getSubStrings(subnodestring(j))
            addsubnodes(Fathernode(j).Nodes, s)
        Next
    End Function
    Public Property cnstr() As String
        Get
            Return strcn
        End Get
        Set(ByVal value As String)
            strcn = value
        End Set
    End Property
    Public Property substr() As String
        Get
            Return strsub
        End Get
        Set(ByVal value As String)
            strsub = value
        End Set
    End Property

End Class
