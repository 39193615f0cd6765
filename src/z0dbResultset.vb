'
' 汎用リザルトセット: the rows of one query and the current position
'
Public Class z0dbResultset

    Friend Table As New DataTable
    Friend Position As Integer

End Class
