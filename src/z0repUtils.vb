'
' 帳票ユーティリティ
'
Public Class z0repUtils

    ' Splits the program's argument on commas, empty values kept and nothing padded.
    Public Sub getParams(ByVal pParams As String, ByRef pItems() As String)
        pItems = Split(pParams, ",")
    End Sub

End Class
