' Shows an image stored in a database column and, unless the form is in browse mode, lets the user
' replace it with a picture file or set it to null. The caller sets the connection string, table,
' image column, key column and key value through properties. datagridclick shows the image from a
' grid row. The two buttons write to the row whose key column equals imagekeyvalue, and each opens
' and closes the shared connection per click. Display settings are stored in fields and applied
' once, in the Load handler.
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Public Class imageForm

    Private cnKS As New SqlConnection
    Private cnstr, tb_name, image_field, image_key_field, image_key_value As String
    Private pm As PictureBoxSizeMode
    Private _isBrowser As Boolean
    Private _width, _height As Short

    Public Sub New()
        MyBase.New()

        'Windows 窗体设计器要求的调用。
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' These values only reach the form when imageForm_Load runs. The parameterless constructor
    ''' leaves the size fields at zero and browse mode off, so its callers set the properties before
    ''' showing the form.
    ''' </summary>
    Public Sub New(ByVal picturemode As PictureBoxSizeMode, Optional ByVal _isBrowser As Boolean = True, Optional ByVal _width As Int16 = 300, Optional ByVal _height As Int16 = 350)
        MyBase.New()
        Me.picturemode = picturemode
        ' The parameters share names with the fields and shadow them, so the values reach the
        ' fields through the properties.
        Me.isBrowser = _isBrowser
        Me.reWidth = _width
        Me.reHeight = _height
        InitializeComponent()
    End Sub

    Public Property strConnection() As String
        Get
            Return cnstr
        End Get
        Set(ByVal Value As String)
            cnstr = Value
        End Set
    End Property
    Public Property tablename() As String
        Get
            Return tb_name
        End Get
        Set(ByVal Value As String)
            tb_name = Value
        End Set
    End Property
    Public Property imagefield() As String
        Get
            Return image_field
        End Get
        Set(ByVal Value As String)
            image_field = Value
        End Set
    End Property
    Public Property imagekeyfield() As String
        Get
            Return image_key_field
        End Get
        Set(ByVal Value As String)
            image_key_field = Value
        End Set
    End Property
    Public Property imagekeyvalue() As String
        Get
            Return image_key_value
        End Get
        Set(ByVal Value As String)
            image_key_value = Value
        End Set
    End Property
    Public Property picturemode() As PictureBoxSizeMode
        Get
            Return pm
        End Get
        Set(ByVal Value As PictureBoxSizeMode)
            pm = Value
        End Set
    End Property
    Public Property isBrowser() As Boolean
        Get
            Return _isBrowser
        End Get
        Set(ByVal Value As Boolean)
            _isBrowser = Value
        End Set
    End Property
    Public Property reWidth() As Short
        Get
            Return _width
        End Get
        Set(ByVal Value As Short)
            _width = Value
        End Set
    End Property
    Public Property reHeight() As Short
        Get
            Return _height
        End Get
        Set(ByVal Value As Short)
            _height = Value
        End Set
    End Property
    ''' <summary>
    ''' A Nothing row clears the picture. A DBNull or non-byte value raises InvalidCastException and
    ''' undecodable bytes raise ArgumentException, and both of these also just clear it.
    ''' </summary>
    Public Sub datagridclick(ByVal dr As DataRow)

        Try
            If Not (dr Is Nothing) Then
                Dim img() As Byte
                img = CType(dr.Item(image_field), Byte())
                Dim fs As New MemoryStream(img)
                PictureBox1.Image = Image.FromStream(fs)
            Else
                PictureBox1.Image = Nothing
            End If
        Catch ex1 As InvalidCastException
            PictureBox1.Image = Nothing
        Catch ex2 As ArgumentException
            PictureBox1.Image = Nothing
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Public Sub datagridclick(ByVal drv As DataRowView)

        Try
            If Not (drv Is Nothing) Then
                Dim img() As Byte
                img = CType(drv.Item(image_field), Byte())
                Dim fs As New MemoryStream(img)
                PictureBox1.Image = Image.FromStream(fs)
            Else
                PictureBox1.Image = Nothing
            End If
        Catch ex1 As InvalidCastException
            PictureBox1.Image = Nothing
        Catch ex2 As ArgumentException
            PictureBox1.Image = Nothing
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the chosen file, then makes sure a row with the key exists and writes the file's bytes
    ''' into the image column.
    ''' </summary>
    Private Sub btnNewImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewImage.Click
        Try
            Dim objOPD As New OpenFileDialog
            Dim ImageByte() As Byte
            Dim fsRead As FileStream
            Dim csql, isql, usql As String
            objOPD.Title = "Select a picture file"
            objOPD.Filter = "(*.bmp)|*bmp|(*.jpg)|*.jpg"
            Try
                ' Cancelling the dialog clears the picture and leaves the database untouched. A
                ' file that fails to load as an image only clears the picture, and its bytes are
                ' still stored below.
                If objOPD.ShowDialog() = DialogResult.OK Then
                    If objOPD.FileName <> "" Then
                        ' Image.FromFile keeps its file locked until the image is disposed, so the
                        ' previous image is disposed before it is replaced.
                        If Not PictureBox1.Image Is Nothing Then PictureBox1.Image.Dispose()
                        PictureBox1.Image = Image.FromFile(objOPD.FileName)
                    Else
                        Exit Sub
                    End If
                Else
                    PictureBox1.Image = Nothing
                    Exit Sub
                End If
            Catch ex As Exception
                PictureBox1.Image = Nothing
            End Try

            ' count, insert and update together act as an upsert. When no row has the key, a row
            ' holding only the key is inserted first, so the update always finds a row. A Nothing
            ' key is sent as an empty string.
            csql = "select count(*) from " + tb_name + " where " + image_key_field + "=@key"
            usql = "update " + tb_name + " set " + image_field + "=@photo" + " where " + image_key_field + "=@key"
            isql = "insert " + tb_name + " (" + image_key_field + ") values (@key)"
            ' The connection string can only be changed while the connection is closed, and the
            ' Finally blocks close it after every click.
            cnKS.ConnectionString = cnstr
            fsRead = New System.IO.FileStream(objOPD.FileName, FileMode.Open, FileAccess.Read)
            ' ReDim takes an upper bound, so the array has one byte more than the file. For a
            ' 1000-byte file it holds 1001 elements, but the @photo size of fsRead.Length limits
            ' what is sent to the 1000 file bytes.
            ReDim ImageByte(CType(fsRead.Length, Int32))
            Dim rows As Integer
            fsRead.Read(ImageByte, 0, CType(fsRead.Length, Int32))
            Dim cmd As SqlCommand
            Dim photo As SqlParameter
            Try
                cnKS.Open()
                cmd = New SqlCommand(csql, cnKS)
                cmd.Parameters.AddWithValue("@key", If(image_key_value, ""))
                rows = CInt(cmd.ExecuteScalar)
                If rows = 0 Then
                    cmd = New SqlCommand(isql, cnKS)
                    cmd.Parameters.AddWithValue("@key", If(image_key_value, ""))
                    cmd.ExecuteNonQuery()
                End If
                cmd = New SqlCommand(usql, cnKS)
                photo = New SqlParameter("@photo", SqlDbType.VarBinary, fsRead.Length, ParameterDirection.Input, False, _
                        0, 0, "", DataRowVersion.Current, ImageByte)
                cmd.Parameters.Add(photo)
                cmd.Parameters.AddWithValue("@key", If(image_key_value, ""))
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' The connection and the file stream are released whether or not the statements
                ' succeed.
                If cnKS.State <> ConnectionState.Closed Then cnKS.Close()
                cmd = Nothing
                fsRead.Close()
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString, , "错误信息")
        End Try


    End Sub

    ''' <summary>
    ''' Clears the picture at once, then sets the image column to null in the row with the key. No
    ''' row is inserted, so a missing key changes nothing.
    ''' </summary>
    Private Sub btnDeleteImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteImage.Click
        Try
            PictureBox1.Image = Nothing
            Dim csql As String
            csql = "update " + tb_name + " set " + image_field + "=(null)" + " where " + image_key_field + "=@key"
            cnKS.ConnectionString = cnstr
            Dim cmd As SqlCommand
            Try
                cnKS.Open()
                cmd = New SqlCommand(csql, cnKS)
                cmd.Parameters.AddWithValue("@key", If(image_key_value, ""))
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                If cnKS.State <> ConnectionState.Closed Then cnKS.Close()
                cmd = Nothing
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Browse mode hides and disables both editing buttons, which leaves the form as a viewer with
    ''' only the close button.
    ''' </summary>
    Private Sub imageForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.PictureBox1.SizeMode = Me.picturemode
        Me.Width = Me._width
        Me.Height = Me._height
        Me.btnNewImage.Visible = Not (Me._isBrowser)
        Me.btnNewImage.Enabled = Not (Me._isBrowser)
        Me.btnDeleteImage.Visible = Not (Me._isBrowser)
        Me.btnDeleteImage.Enabled = Not (Me._isBrowser)
    End Sub

End Class
