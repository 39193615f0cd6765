'
' データベースアクセス: PostgreSQL through the ConnectionString setting
'
Public Class z0database

    ''' <summary>
    ''' Opened by connect and used by every openResultsetFile call, so connect must succeed before
    ''' any query runs.
    ''' </summary>
    Private mConnection As NpgsqlConnection
    ''' <summary>
    ''' Holds the message of the latest failure in connect or openResultsetFile and is not cleared
    ''' on success, so it is read only after one of them returns False.
    ''' </summary>
    Private mLastError As String = ""

    Public Function connect() As Boolean
        Try
            mConnection = New NpgsqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
            mConnection.Open()
            Return True
        Catch ex As Exception
            mLastError = ex.Message
            Return False
        End Try
    End Function

    Public Sub disconnect()
        If mConnection IsNot Nothing Then
            mConnection.Close()
        End If
    End Sub

    Public Function getLastError() As String
        Return mLastError
    End Function

    ' Runs sql/<pid>/<key>.sql beside the exe with the n-th value of pParams bound as the text
    ' parameter @p<n>, and puts the result set on its first row.
    Public Function openResultsetFile(ByRef pRs As z0dbResultset, ByVal pPid As String, ByVal pKey As String, ByVal pParams As String) As Boolean
        Try
            ' The path is built from the executable's folder, not the working directory: for pPid
            ' "A" and pKey "B" it reads <exe folder>/sql/A/B.sql, and a missing file lands in the
            ' Catch like a database error.
            Dim lSql As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", pPid, pKey & ".sql"))
            Using lCommand As New NpgsqlCommand(lSql, mConnection)
                ' An empty pParams still yields one empty value, bound to @p0 as "", and "x,,y"
                ' binds p0 "x", p1 "" and p2 "y", all typed as text.
                Dim lValues() As String = Split(pParams, ",")
                For lIndex As Integer = 0 To UBound(lValues)
                    lCommand.Parameters.AddWithValue("p" & lIndex, NpgsqlTypes.NpgsqlDbType.Text, lValues(lIndex))
                Next
                Using lReader As NpgsqlDataReader = lCommand.ExecuteReader()
                    ' The column types come from the reader, so the getters below convert whatever
                    ' type the query returns.
                    pRs.Table = New DataTable
                    For lIndex As Integer = 0 To lReader.FieldCount - 1
                        pRs.Table.Columns.Add(lReader.GetName(lIndex), lReader.GetFieldType(lIndex))
                    Next
                    Do While lReader.Read()
                        Dim lRow(lReader.FieldCount - 1) As Object
                        lReader.GetValues(lRow)
                        pRs.Table.Rows.Add(lRow)
                    Loop
                End Using
            End Using
            ' Reset only on success; after a failure, Position is left as it was.
            pRs.Position = 0
            Return True
        Catch ex As Exception
            mLastError = ex.Message
            Return False
        End Try
    End Function

    Public Function isEOF(ByVal pRs As z0dbResultset) As Boolean
        ' An empty result is EOF at once, because Position 0 is not below 0 rows; moving past the
        ' end keeps it EOF.
        Return pRs.Position >= pRs.Table.Rows.Count
    End Function

    Public Sub moveNext(ByVal pRs As z0dbResultset)
        pRs.Position = pRs.Position + 1
    End Sub

    ' The column of the current row. NULL gives "".
    Public Function getStringValue(ByVal pRs As z0dbResultset, ByVal pColumn As String) As String
        Return CStr(getValue(pRs, pColumn, ""))
    End Function

    ' NULL gives 0.
    Public Function getDoubleValue(ByVal pRs As z0dbResultset, ByVal pColumn As String) As Double
        Return CDbl(getValue(pRs, pColumn, 0))
    End Function

    ' Integer, the old Long. NULL gives 0.
    Public Function getLongValue(ByVal pRs As z0dbResultset, ByVal pColumn As String) As Integer
        Return CInt(getValue(pRs, pColumn, 0))
    End Function

    Private Function getValue(ByVal pRs As z0dbResultset, ByVal pColumn As String, ByVal pNull As Object) As Object
        ' Position must be below the row count, that is isEOF False, or the row index throws.
        Dim lValue As Object = pRs.Table.Rows(pRs.Position)(pColumn)
        If IsDBNull(lValue) Then
            Return pNull
        End If
        Return lValue
    End Function

End Class
