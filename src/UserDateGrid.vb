''' <summary>
''' Intercepts key-down and system-key-down messages so that Enter sends a Tab keystroke, which
''' moves focus to the next control. Arrow keys and every other key fall through to the base
''' handling.
''' </summary>
Public Class UserDateGrid

    Public Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim WM_KEYDOWN As Integer = 256
        Dim WM_SYSKEYDOWN As Integer = 260
        If msg.Msg = WM_KEYDOWN Or msg.Msg = WM_SYSKEYDOWN Then
            Select Case keyData
                Case Keys.Down

                Case Keys.Up

                Case Keys.Left

                Case Keys.Right

                Case Keys.Enter
                    SendKeys.Send("{Tab}")
                    Return True

            End Select
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

End Class
