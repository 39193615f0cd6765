'
' 帳票モジュール: writes the report as a command file and data files for the report engine
' (the ReportEngine setting) and runs the engine to print or preview it
'
Public Class z0report

    ''' <summary>
    ''' Every cell of the command file goes through it, with texts quoted by getCsvString and
    ''' numbers left bare by getCsvNumber.
    ''' </summary>
    Private mString As New z0string

    ' Starts the report in the WorkPath folder, writing <pid>.cmd there anew.
    Public Function initReport(ByRef pInfo As z0repInfo, ByVal pPid As String) As Boolean
        Try
            ' A relative WorkPath is resolved against the process's working directory, so where
            ' the program is started decides where the report files go; CreateDirectory leaves an
            ' existing folder as it is.
            Dim lFolder As String = Path.GetFullPath(ConfigurationManager.AppSettings("WorkPath"))
            Directory.CreateDirectory(lFolder)
            pInfo.strPid = pPid
            pInfo.strCmdPath = Path.Combine(lFolder, pPid & ".cmd")
            ' An existing <pid>.cmd is overwritten; the writer stays open until termReport, which
            ' lrunEngine also calls, closes it.
            pInfo.objCmd = New StreamWriter(pInfo.strCmdPath, False)
            Return True
        Catch ex As Exception
            Return lsetError(ex.Message, "initReport")
        End Try
    End Function

    ' The App.config key "section.key".
    Public Function getDefString(ByRef pInfo As z0repInfo, ByVal pSection As String, ByVal pKey As String, ByRef pValue As String) As Boolean
        pValue = ConfigurationManager.AppSettings(pSection & "." & pKey)
        ' AppSettings gives Nothing for a missing key, but an empty value is accepted and returned
        ' as "".
        If pValue Is Nothing Then
            Return lsetError(pSection & "." & pKey & " is not set", "getDefString")
        End If
        Return True
    End Function

    ' An area held as "startRow,startCol,endRow,endCol".
    Public Function getDefRange(ByRef pInfo As z0repInfo, ByVal pSection As String, ByVal pKey As String, ByRef pStartRow As Integer, ByRef pStartCol As Integer, ByRef pEndRow As Integer, ByRef pEndCol As Integer) As Boolean
        Dim lValue As String = ""
        If getDefString(pInfo, pSection, pKey, lValue) = False Then
            Return False
        End If
        Try
            ' For "3,1,10,8" the area is rows 3 to 10 and columns 1 to 8; fewer than four items or
            ' a non-number throws into the Catch, and items past the fourth are ignored.
            Dim lItems() As String = Split(lValue, ",")
            pStartRow = CInt(lItems(0))
            pStartCol = CInt(lItems(1))
            pEndRow = CInt(lItems(2))
            pEndCol = CInt(lItems(3))
            Return True
        Catch ex As Exception
            Return lsetError(pSection & "." & pKey & ": " & ex.Message, "getDefRange")
        End Try
    End Function

    ' One data file per print group, <pid>_<n>.csv beside the command file.
    Public Function openDat(ByRef pInfo As z0repInfo) As Boolean
        Try
            ' The count starts at 0 on a new z0repInfo and goes up before the path is built, so
            ' the first data file is <pid>_1.csv and the next <pid>_2.csv.
            pInfo.lngDatCount = pInfo.lngDatCount + 1
            pInfo.strDatPath = Path.Combine(Path.GetDirectoryName(pInfo.strCmdPath), pInfo.strPid & "_" & pInfo.lngDatCount & ".csv")
            ' This replaces objDat without closing the previous writer, so closeDat comes before
            ' each further openDat.
            pInfo.objDat = New StreamWriter(pInfo.strDatPath, False)
            Return True
        Catch ex As Exception
            Return lsetError(ex.Message, "openDat")
        End Try
    End Function

    Public Sub closeDat(ByRef pInfo As z0repInfo)
        ' Setting Nothing lets closeDat run again, or before any openDat, and lets termReport
        ' close only what is still open.
        If pInfo.objDat IsNot Nothing Then
            pInfo.objDat.Close()
            pInfo.objDat = Nothing
        End If
    End Sub

    ' Each element is one line, Nothing an empty one.
    Public Function putDatLineArray(ByRef pInfo As z0repInfo, ByVal pLines() As String) As Boolean
        Try
            For Each lLine As String In pLines
                ' WriteLine(Nothing) writes only a line break; writing before openDat fails on the
                ' Nothing writer and returns False through the Catch.
                pInfo.objDat.WriteLine(lLine)
            Next
            Return True
        Catch ex As Exception
            Return lsetError(ex.Message, "putDatLineArray")
        End Try
    End Function

    Public Function putCmdNewPage(ByRef pInfo As z0repInfo, ByVal pPage As String) As Boolean
        Return lputCmd(pInfo, "NEWPAGE", mString.getCsvString(pPage))
    End Function

    Public Function putCmdPageName(ByRef pInfo As z0repInfo, ByVal pName As String) As Boolean
        Return lputCmd(pInfo, "PAGENAME", mString.getCsvString(pName))
    End Function

    ' The open data file goes in at this cell.
    Public Function putCmdImport(ByRef pInfo As z0repInfo, ByVal pRow As Integer, ByVal pCol As Integer) As Boolean
        ' strDatPath keeps the last opened data file's path even after closeDat, so IMPORT names
        ' whichever file openDat made last; for row 12, column 1 the line is
        ' "IMPORT","<path>",12,1.
        Return lputCmd(pInfo, "IMPORT", mString.getCsvString(pInfo.strDatPath), mString.getCsvNumber(pRow), mString.getCsvNumber(pCol))
    End Function

    Public Function putCmdFormatNormal(ByRef pInfo As z0repInfo, ByVal pHedStartRow As Integer, ByVal pHedEndRow As Integer, ByVal pMeiStartRow As Integer, ByVal pMeiEndRow As Integer) As Boolean
        Return lputCmd(pInfo, "FORMATNORMAL", mString.getCsvNumber(pHedStartRow), mString.getCsvNumber(pHedEndRow), mString.getCsvNumber(pMeiStartRow), mString.getCsvNumber(pMeiEndRow))
    End Function

    Public Function putCmdSetValue(ByRef pInfo As z0repInfo, ByVal pRow As Integer, ByVal pCol As Integer, ByVal pValue As String) As Boolean
        ' The value is always quoted, so a number such as 30.5 is written as
        ' "SETVALUE",19,8,"30.5".
        Return lputCmd(pInfo, "SETVALUE", mString.getCsvNumber(pRow), mString.getCsvNumber(pCol), mString.getCsvString(pValue))
    End Function

    Public Function putCmdSetFormula(ByRef pInfo As z0repInfo, ByVal pRow As Integer, ByVal pCol As Integer, ByVal pFormula As String) As Boolean
        Return lputCmd(pInfo, "SETFORMULA", mString.getCsvNumber(pRow), mString.getCsvNumber(pCol), mString.getCsvString(pFormula))
    End Function

    Public Function doPrint(ByRef pInfo As z0repInfo) As Boolean
        Return lrunEngine(pInfo, "print")
    End Function

    Public Function doPreview(ByRef pInfo As z0repInfo) As Boolean
        Return lrunEngine(pInfo, "preview")
    End Function

    ' Closes whatever is still open, also when no report was started.
    Public Sub termReport(ByRef pInfo As z0repInfo)
        closeDat(pInfo)
        If pInfo.objCmd IsNot Nothing Then
            pInfo.objCmd.Close()
            pInfo.objCmd = Nothing
        End If
    End Sub

    Private Function lputCmd(ByRef pInfo As z0repInfo, ByVal pCommand As String, ByVal ParamArray pCells() As String) As Boolean
        ' Only the command name is quoted here; the cells come already formatted and are just
        ' joined with commas, so NEWPAGE with page 1 gives "NEWPAGE","1".
        Dim lLine As String = mString.getCsvString(pCommand)
        For Each lCell As String In pCells
            mString.addCsv(lLine, lCell)
        Next
        Try
            pInfo.objCmd.WriteLine(lLine)
            Return True
        Catch ex As Exception
            ' The command name becomes the title's function part, e.g. z0report(SETVALUE).
            Return lsetError(ex.Message, pCommand)
        End Try
    End Function

    ' Closes the report's files and runs the engine with the mode and the command file's path,
    ' waiting for it.
    Private Function lrunEngine(ByRef pInfo As z0repInfo, ByVal pMode As String) As Boolean
        Try
            ' Closing first flushes the buffered command and data lines to disk before the engine
            ' reads them; afterwards objCmd is Nothing, so further put calls on this pInfo return
            ' False.
            termReport(pInfo)
            ' UseShellExecute False starts the ReportEngine program directly, which the tests rely
            ' on to find it through PATH; the arguments are the mode and the quoted command path,
            ' and WaitForExit blocks until the engine ends.
            Using lEngine As Process = Process.Start(New ProcessStartInfo(ConfigurationManager.AppSettings("ReportEngine"), pMode & " """ & pInfo.strCmdPath & """") With {.UseShellExecute = False})
                lEngine.WaitForExit()
            End Using
            ' The engine's exit code is not read, so True means only that it was started and has
            ' ended.
            Return True
        Catch ex As Exception
            Return lsetError(ex.Message, pMode)
        End Try
    End Function

    Private Function lsetError(ByVal pMessage As String, ByVal pFunction As String) As Boolean
        ' The box title names the failing step, e.g. z0report(openDat), and each caller returns
        ' this False as its own result.
        MsgBox(pMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "z0report(" & pFunction & ")")
        Return False
    End Function

End Class
