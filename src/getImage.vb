' Decodes image bytes stored in one column of a data row and shows them in a PictureBox. The
' DataRow and DataRowView overloads of a behave the same way.
Imports System.Windows.Forms
Imports System.Data
Public Class getImage

    Sub New()
    End Sub
    Public Sub a(ByVal dr As DataRow, ByVal image_field As String, ByVal pc As PictureBox)

        Try
            Dim img() As Byte
            ' A value that is not a byte array, such as DBNull, throws InvalidCastException, and
            ' bytes that are not an image throw ArgumentException. Both just clear the picture,
            ' while any other error is shown in a message box.
            img = CType(dr.Item(image_field), Byte())
            Dim fs As New System.IO.MemoryStream(img)
            pc.Image = Image.FromStream(fs)
        Catch ex1 As InvalidCastException
            pc.Image = Nothing
        Catch ex2 As ArgumentException
            pc.Image = Nothing
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Public Sub a(ByVal drv As DataRowView, ByVal image_field As String, ByVal pc As PictureBox)

        Try
            Dim img() As Byte
            img = CType(drv.Item(image_field), Byte())
            Dim fs As New System.IO.MemoryStream(img)
            pc.Image = Image.FromStream(fs)
        Catch ex1 As InvalidCastException
            pc.Image = Nothing
        Catch ex2 As ArgumentException
            pc.Image = Nothing
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
