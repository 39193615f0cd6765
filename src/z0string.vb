'
' 文字列操作: query parameter lists and CSV cells
'
Public Class z0string

    ' Starts a parameter list with its first value (@p0).
    Public Function addParam(ByVal pValue As Object) As String
        Return CStr(pValue)
    End Function

    ' Appends one value to a parameter list: the n-th value added is @p<n>.
    Public Function addParam(ByVal pParams As String, ByVal pValue As Object) As String
        Return pParams & "," & CStr(pValue)
    End Function

    ' A quoted CSV cell with inner quotes doubled. DBNull gives an empty cell.
    Public Function getCsvString(ByVal pValue As Object) As String
        If IsDBNull(pValue) Then
            Return ""
        End If
        Return """" & Replace(CStr(pValue), """", """""") & """"
    End Function

    ' The value as it stands, unquoted. DBNull gives an empty cell.
    Public Function getCsvNumber(ByVal pValue As Object) As String
        If IsDBNull(pValue) Then
            Return ""
        End If
        Return CStr(pValue)
    End Function

    Public Sub addCsv(ByRef pLine As String, ByVal pCell As String)
        pLine = pLine & "," & pCell
    End Sub

End Class
