'
' メッセージ: texts from the App.config keys "section.key"
'
Public Class z0message

    Public Function getMessage(ByVal pSection As String, ByVal pKey As String) As String
        Return ConfigurationManager.AppSettings(pSection & "." & pKey)
    End Function

End Class
