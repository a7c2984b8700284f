Imports System.Windows.Forms
Imports System.Drawing
Public Class DataGridTxtColumn
    Inherits DataGridColumnStyle

    Dim txt As New DataGridTxt


    Protected Overrides Sub Abort(ByVal rowNum As Integer)
    End Sub

    Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
    End Function


    Protected Overrides Sub Edit(ByVal source As CurrencyManager, _
       ByVal rowNum As Integer, ByVal bounds As Rectangle, _
       ByVal [readOnly] As Boolean, ByVal instantText As String, _
       ByVal cellIsVisible As Boolean)
    End Sub

    Protected Overrides Function GetMinimumHeight() As Integer
    End Function

    Protected Overrides Function GetPreferredHeight(ByVal g As Graphics, ByVal value As Object) As Integer
    End Function

    Protected Overrides Function GetPreferredSize(ByVal g As Graphics, ByVal value As Object) As Size
    End Function


    Protected Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer)
    End Sub


    Protected Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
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
