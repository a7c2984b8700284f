Partial Class UserDateGrid
    Inherits System.Windows.Forms.DataGrid

    Private components As System.ComponentModel.IContainer

    ' 释放正在使用的所有资源。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Windows 窗体设计器所要求的 Private 过程
    ' 可以用 Windows 窗体设计器修改它。
    ' 不要用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'UserDateGrid
        '
        Me.Name = "UserControl1"

    End Sub

End Class
