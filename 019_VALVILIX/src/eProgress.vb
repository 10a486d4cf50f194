' Shows the progress window with a status message for the current run and can animate its title.
' For "CCU1" runs it shows a packing message instead of the scoring text.
Imports System.Windows.Forms

' The scoring progress window under 019's name: the shared window progress (progress/), its title label
' lab as Label1.
Public Class eProgress
    Inherits progress

    Friend ReadOnly Property Label1 As Label
        Get
            Return lab
        End Get
    End Property

    Private Sub eProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' For "CCU1" runs the window shows a packing notice asking the user not to touch the mouse
        ' or keyboard.
        If IsSingleScore = "CCU1" Then
            Me.Text = "系統訊息"
            Me.Label1.Text = "檔案打包中，請稍候...請勿碰觸滑鼠及鍵盤！"
        End If
    End Sub

    ''' <summary>
    ''' Cycles the title through one, two and three trailing dots while scoring runs. Any other
    ''' title is left unchanged, and "CCU1" runs keep the system-message title.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If IsSingleScore = "CCU1" Then
            Me.Text = "系統訊息"

            Exit Sub
        End If
        If Me.Text = "評分中." Then
            Me.Text = "評分中.."
        ElseIf Me.Text = "評分中.." Then
            Me.Text = "評分中..."
        ElseIf Me.Text = "評分中..." Then
            Me.Text = "評分中."
        End If
    End Sub
End Class
