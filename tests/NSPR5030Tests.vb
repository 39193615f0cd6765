'
' NSPR5030.exe started as its menu starts it, against PostgreSQL on localhost, with stubs/ on PATH
' for the report engine. Each test reads the command and data files that the run wrote.
'
Public Class NSPR5030Tests

    ''' <summary>
    ''' Four folders up from the test output folder is the folder that holds src and stubs.
    ''' </summary>
    Private Shared ReadOnly mRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' The parent of the output folder is the build configuration folder, so tests built as Debug
    ''' run src/bin/Debug/net48/NSPR5030.exe.
    ''' </summary>
    Private Shared ReadOnly mExe As String = Path.Combine(mRoot, "src", "bin", New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name, "net48", "NSPR5030.exe")
    ''' <summary>
    ''' Taken from the program's own config so the tests fill the same database the program reads.
    ''' </summary>
    Private Shared ReadOnly mConnectionString As String = ConfigurationManager.OpenExeConfiguration(mExe).AppSettings.Settings("ConnectionString").Value

    ''' <summary>
    ''' Set by each Run and read by CmdPath, Dat and PageNames, so these always look at the latest
    ''' run's files.
    ''' </summary>
    Private mFolder As String
    Private mAnswered As Boolean

    Public Sub New()
        ' xUnit makes a new instance for each test, so both tables are emptied before every test.
        Execute("TRUNCATE pulper_daily, pulper_batch_lot")
    End Sub

    <Fact>
    Public Sub PreviewPutsEachDateOnItsPageWithHeaderAndBatchBlocks()
        Execute("INSERT INTO pulper_daily (dt_shipslip, cd_pulper, ntanka, nsuuryou, nkingaku) VALUES (@v0, 1, 45.26, 1000, 45260)", #12/1/2026#)
        AddLot(#12/1/2026#, 1, 1, 8, 10, "山田", "仕入A", 600, 18000)
        AddLot(#12/1/2026#, 1, 1, 9, 10, "山田", "仕入B", 400, 12500)
        AddLot(#12/1/2026#, 1, 2, 16, 10, "佐藤", "仕入C", 500, 20000)
        AddLot(#12/2/2026#, 1, 1, 10, 10, "鈴木", "仕入D", 100, 2000)

        ' The argument is mode (1 preview, 0 print), from year, month and day, to year, month and
        ' day, pulper and grade, with empty fields left blank.
        Dim lOutput As String = Run("1,2026,12,1,2026,12,2,,")

        ' Run captures standard output, so the engine found on PATH must print its name, the mode
        ' and the command path.
        Assert.Contains("report-engine preview " & CmdPath(), lOutput)

        Assert.Equal({"2026年12月1日_全パルパー", "2026年12月2日_全パルパー"}, PageNames())
        Dim lDay1() As String = Dat(1)
        ' Eleven header lines plus six lines per batch block: day one has batches 1 and 2, giving
        ' 23 lines, and day two has one batch, giving 17.
        Assert.Equal(11 + 6 * 2, lDay1.Length)
        Assert.StartsWith("""早　番"",""山田"",,,""運賃込単価"",45.3,", lDay1(0))
        Assert.StartsWith("""遅　番"",""佐藤"",,,""数　　　量"",1000,", lDay1(1))
        Assert.StartsWith("""深夜番"","""",,,""金　　　額"",45260,", lDay1(2))
        Assert.StartsWith("""1"",""1"",""山田"",", lDay1(11))
        Assert.StartsWith("""1"",""2"",""佐藤"",", lDay1(17))
        Assert.Equal(11 + 6, Dat(2).Length)
        Assert.StartsWith("""早　番"",""鈴木"",", Dat(2)(0))
        ' Average price, total weight, total amount and margin of each block on the first page.
        Dim lCmd() As String = File.ReadAllLines(CmdPath())
        ' Batch 1 has 600 at 18000 plus 400 at 12500, so weight 1000, amount 30500 and average
        ' 30.5; column 9 matches 50.0 minus 30.5 and 50.0 times 1000 minus 30500. Batch 2, six
        ' rows lower, gives 20000/500 = 40.0 and 25000 − 20000 = 5000.
        For Each lLine As String In {"19,8,""30.5""", "20,8,""1000""", "21,8,""30500""", "19,9,""19.5""", "21,9,""19500""", "25,8,""40.0""", "27,9,""5000"""}
            Assert.Contains("""SETVALUE""," & lLine, lCmd)
        Next
    End Sub

    <Fact>
    Public Sub PrintHandsTheReportToTheEngineToPrint()
        AddLot(#12/1/2026#, 1, 1, 8, 10, "山田", "仕入A", 600, 18000)

        Dim lOutput As String = Run("0,2026,12,1,,,,,")

        Assert.Contains("report-engine print " & CmdPath(), lOutput)
    End Sub

    <Fact>
    Public Sub NoDataShowsTheWarningAndCallsNoEngine()
        AddLot(#12/1/2026#, 1, 1, 8, 10, "山田", "仕入A", 600, 18000)

        ' The only lot is in December, so the November range finds nothing; no command file may be
        ' written.
        Dim lOutput As String = Run("1,2026,11,1,2026,11,30,,", True)

        Assert.True(mAnswered, "no warning box titled NSPR5030")
        Assert.DoesNotContain("report-engine", lOutput)
        Assert.False(File.Exists(CmdPath()))
    End Sub

    <Fact>
    Public Sub EmptyToDateSelectsTheFromDayAlone()
        AddLot(#12/1/2026#, 1, 1, 8, 10, "山田", "仕入A", 600, 18000)
        AddLot(#12/2/2026#, 1, 1, 8, 10, "山田", "仕入A", 600, 18000)

        Run("1,2026,12,1,,,,,")

        Assert.Equal({"2026年12月1日_全パルパー"}, PageNames())
    End Sub

    <Fact>
    Public Sub PulperAndGradeFiltersSelectDatesAndBatches()
        AddLot(#12/1/2026#, 1, 1, 8, 10, "山田", "仕入A", 600, 18000)
        AddLot(#12/1/2026#, 2, 1, 8, 20, "佐藤", "仕入B", 600, 18000)
        AddLot(#12/2/2026#, 1, 1, 8, 20, "鈴木", "仕入C", 600, 18000)

        ' Pulper 2 leaves only the day-one lot on pulper 2, so day two gets no page.
        Run("1,2026,12,1,2026,12,2,2,")
        Assert.Equal({"2026年12月1日_パルパー2"}, PageNames())
        Assert.Equal(11 + 6, Dat(1).Length)
        Assert.StartsWith("""2"",""1"",""佐藤"",", Dat(1)(11))

        ' Grade 10 keeps only the first lot, since the other two are grade 20.
        Run("1,2026,12,1,2026,12,2,,10")
        Assert.Equal({"2026年12月1日_全パルパー"}, PageNames())
        Assert.Equal(11 + 6, Dat(1).Length)
        Assert.StartsWith("""1"",""1"",""山田"",", Dat(1)(11))
    End Sub

    <Fact>
    Public Sub NightShiftRunsPastMidnightIntoTheNextDay()
        ' 06:00 on the shipment date belongs to the night before; 02:00 the next day to this one.
        AddLot(#12/1/2026#, 1, 1, 6, 10, "前夜", "仕入A", 100, 1000)
        ' Hour 26 is 02:00 on the next day; it still belongs to this date's third shift line.
        AddLot(#12/1/2026#, 1, 2, 26, 10, "深夜", "仕入B", 100, 1000)

        Run("1,2026,12,1,,,,,")

        Assert.StartsWith("""深夜番"",""深夜"",", Dat(1)(2))
    End Sub

    <Fact>
    Public Sub BlockCellsAreQuotedAndPaddedToTenSuppliers()
        AddLot(#12/1/2026#, 1, 1, 8, 10, "山田", "仕入""X""", 600, 18000)
        AddLot(#12/1/2026#, 1, 1, 9, 10, "山田", "仕入Y", 400, 12500)

        Run("1,2026,12,1,,,,,")

        Dim lBlock() As String = Dat(1).Skip(11).ToArray()
        ' The quote in the supplier name is doubled inside the quoted cell.
        Assert.Contains(",""仕入""""X"""""",", lBlock(0))
        ' Eight leading cells and ten supplier columns on each of the six lines.
        Assert.All(lBlock, Sub(pLine) Assert.Equal(18, pLine.Split(","c).Length))
    End Sub

    ' One lot: shipment date, pulper, batch, the hour it ran from that date's midnight, grade,
    ' staff, supplier, weight and amount.
    Private Shared Sub AddLot(ByVal pDate As Date, ByVal pPulper As Integer, ByVal pBatch As Integer, ByVal pHour As Integer, ByVal pGrade As Integer, ByVal pStaff As String, ByVal pSupplier As String, ByVal pWeight As Integer, ByVal pMoney As Integer)
        ' dt_batch is the date plus pHour hours, and every lot gets unit price 50.0.
        Execute("INSERT INTO pulper_batch_lot (dt_shipslip, cd_pulper, no_batch, dt_batch, cd_grade, name_staff, name_supplier, unit_price_product, weight_wp, money_wp) VALUES (@v0, @v1, @v2, @v3, @v4, @v5, @v6, 50.0, @v7, @v8)",
                pDate, pPulper, pBatch, pDate.AddHours(pHour), pGrade, pStaff, pSupplier, pWeight, pMoney)
    End Sub

    Private Shared Sub Execute(ByVal pSql As String, ByVal ParamArray pValues() As Object)
        ' Each statement uses its own connection; values bind positionally as @v0, @v1 and so on.
        Using lConnection As New NpgsqlConnection(mConnectionString), lCommand As New NpgsqlCommand(pSql, lConnection)
            For lIndex As Integer = 0 To pValues.Length - 1
                lCommand.Parameters.AddWithValue("v" & lIndex, pValues(lIndex))
            Next
            lConnection.Open()
            lCommand.ExecuteNonQuery()
        End Using
    End Sub

    ' Starts the program in a new folder with its one argument and returns what it printed. With
    ' pAnswer, presses Return on the warning box titled NSPR5030 once it shows.
    Private Function Run(ByVal pArgument As String, Optional ByVal pAnswer As Boolean = False) As String
        mFolder = Path.Combine(Path.GetTempPath(), "nspr5030-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(mFolder)
        ' A fresh working folder per run means the program's relative WorkPath puts its report
        ' files under mFolder/report.
        Dim lInfo As New ProcessStartInfo("mono", """" & mExe & """ " & pArgument) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = mFolder}
        ' Putting the stubs folder first makes the report engine resolve there before anything
        ' else on PATH.
        lInfo.EnvironmentVariables("PATH") = Path.Combine(mRoot, "stubs") & Path.PathSeparator & lInfo.EnvironmentVariables("PATH")
        Using lProcess As Process = Process.Start(lInfo)
            ' Reading output while the program runs keeps a full pipe from blocking it before
            ' WaitForExit.
            Dim lOutput As Task(Of String) = lProcess.StandardOutput.ReadToEndAsync()
            ' Without pAnswer the loop runs zero times; with it, 100 tries of 300 ms wait about 30
            ' seconds for the box.
            For lTry As Integer = 1 To If(pAnswer, 100, 0)
                Dim lWindow As String = Xdotool("search --name ^NSPR5030$")
                If lWindow <> "" Then
                    Xdotool("key --window " & lWindow & " Return")
                    mAnswered = True
                    Exit For
                End If
                Threading.Thread.Sleep(300)
            Next
            ' A box left open keeps the program from ending, so it is killed after 60 seconds and
            ' the test fails.
            If Not lProcess.WaitForExit(60000) Then
                lProcess.Kill()
                Throw New TimeoutException("NSPR5030.exe " & pArgument & " did not end (a message box?)")
            End If
            Return lOutput.Result
        End Using
    End Function

    Private Shared Function Xdotool(ByVal pArguments As String) As String
        Using lProcess As Process = Process.Start(New ProcessStartInfo("xdotool", pArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' Standard output is read to its end before waiting; the found window id comes back
            ' trimmed, or "" when none.
            Dim lOutput As String = lProcess.StandardOutput.ReadToEnd()
            lProcess.WaitForExit()
            Return lOutput.Trim()
        End Using
    End Function

    Private Function CmdPath() As String
        Return Path.Combine(mFolder, "report", "NSPR5030.cmd")
    End Function

    Private Function Dat(ByVal pNumber As Integer) As String()
        Return File.ReadAllLines(Path.Combine(mFolder, "report", "NSPR5030_" & pNumber & ".csv"))
    End Function

    Private Function PageNames() As String()
        ' Substring(12) drops "PAGENAME", and the name's opening quote, and Trim removes the
        ' closing one, so "PAGENAME","abc" gives abc.
        Return File.ReadAllLines(CmdPath()).Where(Function(pLine) pLine.StartsWith("""PAGENAME"",")).Select(Function(pLine) pLine.Substring(12).Trim(""""c)).ToArray()
    End Function

End Class
