Imports System.Windows.Forms
Imports System.Drawing
''' <summary>
''' Column style that edits each cell in one shared text box per column and paints values as plain
''' strings.
''' </summary>
Public Class DataGridTxtColumn
    Inherits DataGridColumnStyle

    ''' <summary>
    ''' Starts hidden and is only placed on the grid by Edit, so Commit can use its visibility to
    ''' tell whether an edit is in progress.
    ''' </summary>
    Dim txt As New DataGridTxt With {.Visible = False}


    Protected Overrides Sub Abort(ByVal rowNum As Integer)
        ' Hides the box without writing back, so the typed text is discarded.
        txt.Hide()
    End Sub

    Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
        ' Writes back only while the box is shown, so a Commit after Abort or without Edit leaves
        ' the row's value unchanged.
        If txt.Visible Then SetColumnValueAtRow(dataSource, rowNum, txt.Text)
        txt.Hide()
        Return True
    End Function


    Protected Overrides Sub Edit(ByVal source As CurrencyManager, _
       ByVal rowNum As Integer, ByVal bounds As Rectangle, _
       ByVal [readOnly] As Boolean, ByVal instantText As String, _
       ByVal cellIsVisible As Boolean)
        ' The Parent check adds the box to the grid's controls only once, on the first edit.
        If txt.Parent Is Nothing Then DataGridTableStyle.DataGrid.Controls.Add(txt)
        txt.Bounds = bounds
        ' A non-Nothing instantText replaces the stored value as the starting text.
        If instantText Is Nothing Then
            txt.Text = Convert.ToString(GetColumnValueAtRow(source, rowNum))
        Else
            txt.Text = instantText
        End If
        txt.ReadOnly = [readOnly]
        txt.Show()
        txt.BringToFront()
        txt.Focus()
    End Sub

    Protected Overrides Function GetMinimumHeight() As Integer
        ' One line of the grid font, whatever the cell's value.
        Return TextRenderer.MeasureText(" ", DataGridTableStyle.DataGrid.Font).Height
    End Function

    Protected Overrides Function GetPreferredHeight(ByVal g As Graphics, ByVal value As Object) As Integer
        Return GetPreferredSize(g, value).Height
    End Function

    Protected Overrides Function GetPreferredSize(ByVal g As Graphics, ByVal value As Object) As Size
        ' Ceiling rounds the measured size up, so 12.3 by 15.1 becomes 13 by 16.
        Return Size.Ceiling(g.MeasureString(Convert.ToString(value), DataGridTableStyle.DataGrid.Font))
    End Function


    Protected Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer)
        Paint(g, bounds, source, rowNum, False)
    End Sub


    Protected Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
        Dim format As New StringFormat
        ' Without this the default near alignment is used.
        If alignToRight Then format.Alignment = StringAlignment.Far
        g.FillRectangle(New SolidBrush(DataGridTableStyle.BackColor), bounds)
        g.DrawString(Convert.ToString(GetColumnValueAtRow(source, rowNum)), DataGridTableStyle.DataGrid.Font, _
           New SolidBrush(DataGridTableStyle.ForeColor), bounds, format)
    End Sub

    ' Mono's DataGrid paints cells through this overload, and its base does not hand on.
    Protected Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, _
       ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
        ' The given brushes are ignored; colours come from the table style.
        Paint(g, bounds, source, rowNum, alignToRight)
    End Sub

End Class
''' <summary>
''' Multiline lets the box be sized taller than one text line and wrap its text.
''' </summary>
Public Class DataGridTxt
    Inherits TextBox

    Sub New()
        Me.Multiline = True
    End Sub
End Class
