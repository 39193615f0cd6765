'
' 表示用メッセージ
'
Public Class z0dispMessage

    Public Sub dispWarning(ByVal pMessage As String)
        ' Modal box with only OK; returns once it is dismissed.
        MsgBox(pMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly)
    End Sub

End Class
