'
' 帳票制御情報: the state of one report
'
Public Class z0repInfo

    Public strPid As String             'プログラムID
    Public strCmdPath As String         'コマンドファイル
    Public objCmd As StreamWriter
    Public strDatPath As String         '開いているデータファイル
    Public objDat As StreamWriter
    Public lngDatCount As Integer       'データファイル数

End Class
