' Prints a per-day report from the command line: Main parses the parameters and connects to the
' database, and lprintReport walks MclsRs5, opening a new named page whenever its shipment date or
' pulper changes. For each MclsRs5 record, lGetData fills MclsRs and MclsRs4, lrptDatHeader writes
' an 11-line header from them, lGetData2 fills MclsRs3 with shipment lines, and lrptDatNormal
' writes one six-line block per pulper and batch. The module-level result sets and the ByRef
' LU_RPTINFO carry state between these steps, so the calls must keep this order: lGetData2 reads
' its date from MclsRs, and lrptDatNormal places cells from counters that lrptOpenGroup resets.
' After the last group closes, the print mode chooses direct printing or preview, and Main calls
' lterm last to disconnect.
Option Strict Off
Option Explicit On

Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module NSPR5030Main
	'
	'　印刷処理
	'（変数命名規約）
	'  Prefix 4.x
	'      モジュール変数      m
	'      グローバル関数      g
	'      ローカル定数        定数名は総て大文字
	'      ローカル変数        l
	'      関数引数            p
	'      ユーザー定義型      u
	'  Data Type
	'      Integer             i
	'      Long                l
	'      Boolean             f
	'      Single              s
	'      Double              d
	'      Date (Time)         t
	'      String              s
	'      オブジェクト        Object の場合は, obj
	'                          Form の場合は,    frm
	'                          その他のコントロールは, Object と同様
	'      ユーザー定義型      u (小文字)
	'      Variant             v, もしくは Prefix無し
	'  Scope Prefix
	'      Public              g
	'      Private             無し
	'  例
	'      Public Function gSetCodeName(ByVal pCtlCode As Control, ByVal pCtlName As Control, Optional ByVal pType As Integer = 0) As Integer
	'      Private sFormatString(100) As String
	'

    Private Const MC_PID As String = "NSPR5030"
	Private Const MC_PID_NAME As String = "NSPR5030"

	' 文字列操作モジュール
	Private MclsStr As New z0string

	'帳票モジュールクラス
	Private MclsRpt As New z0report

	'データベースアクセスクラス
	Private MclsDb As New z0database

	'表示用メッセージクラス
	Private lvcls_disp As New z0dispMessage

	'メッセージクラス
	Private lvcls_msg As New z0message

	'汎用リザルトセット
	Private MclsRs As New z0dbResultset
    Private MclsRs2 As New z0dbResultset
	''' <summary>
	''' Holds the shipment lines of one date, opened by lGetData2 and read row by row in
	''' lrptDatNormal, which leaves it at end of file.
	''' </summary>
	Private MclsRs3 As New z0dbResultset
	''' <summary>
	''' Holds the per-shift values (HAYABAN, OSOBAN, SINYABAN) that lrptDatHeader puts in the second
	''' column of its first three lines.
	''' </summary>
	Private MclsRs4 As New z0dbResultset
	''' <summary>
	''' Drives the outer loop of lprintReport; its DT_SHIPSLIP and CD_PULPER form the break keys,
	''' and its date fields feed lGetData and the page name.
	''' </summary>
	Private MclsRs5 As New z0dbResultset

	'帳票用固有情報
    Private Structure LU_RPTINFO
		''' <summary>
		''' Set to -1 by linit, then to 1 by lsetStateSuccess after output or to 0 by
		''' lsetStateNoData when the date range gives no records.
		''' </summary>
		Public lngRet As Integer				'状態チェック用変数
        ''' <summary>
        ''' Filled by getParams from the command line; entries 0 to 8 are the print mode, from-year,
        ''' from-month, from-day, to-year, to-month, to-day, pulper code and grade code, in that
        ''' order.
        ''' </summary>
        Public strParams() As String

		'帳票制御用
		Public udtRpt As z0repInfo			'帳票制御情報
		''' <summary>
		''' Template page name read from the "define"/"blank" entry; each group starts a new page
		''' from it.
		''' </summary>
		Public strPage As String			'印刷ページ名
		''' <summary>
		''' Raised once per block in lrptDatNormal and once per MclsRs5 record in lprintReport, and
		''' reset to 0 when a group opens.
		''' </summary>
		Public lngRecCnt As Integer		'処理件数
		''' <summary>
		''' Row offset of the next block within the current page; it grows by 6 per block and is
		''' reset to 0 when a group opens.
		''' </summary>
		Public lngRecCntPerPage As Integer		'処理件数
		Public lngHedStartRow As Integer	'ヘッダ開始行
		Public lngHedStartCol As Integer	'ヘッダ開始列
		Public lngHedEndRow As Integer	'ヘッダ終了行
		Public lngHedEndCol As Integer	'ヘッダ終了列
		Public lngMeiStartRow As Integer	'明細開始行
		Public lngMeiStartCol As Integer	'明細開始列
		Public lngMeiEndRow As Integer	'明細終了行
		Public lngMeiEndCol As Integer	'明細終了列
		''' <summary>
		''' Number of rows in the "mei" range, end row minus start row plus one.
		''' </summary>
		Public lngMeiRowSize As Integer	'明細行の制限サイズ
		Public lngMeiLineSize As Integer	'１レコード当たりの行数

		'パラメータ
		Public strPrintMode As String

        Public stryearfr As String 'パラメータ(処理年月FROM年)
        Public strmonthfr As String 'パラメータ(処理年月FROM月)
        Public strdayfr As String 'パラメータ(処理年月FROM日)
        Public stryearto As String 'パラメータ(処理年月TO年)
        Public strmonthto As String 'パラメータ(処理年月TO月)
        Public strdayto As String 'パラメータ(処理年月TO日)
        ''' <summary>
        ''' Empty gives the 全パルパー header label, and lGetData sends 1 in its place.
        ''' </summary>
        Public strcdpulper As String 'パラメータ(パルパーコード)
        Public strcdgrade As String 'パラメータ(銘柄コード)

		''' <summary>
		''' Creates the z0repInfo object; Main calls this before linit because a Structure field of
		''' reference type starts as Nothing and initReport needs a live object.
		''' </summary>
		Public Sub Initialize()
			udtRpt = New z0repInfo

        End Sub
    End Structure

    '
    'エラー表示および終了処理
    '
    Private Sub lsetError(ByVal vpstr_value As Object, ByVal vpstr_function As String)
        ' The dialog title carries the program ID and the step name, so a failing connect shows
        ' "NSPR5030(linit)".
        MsgBox(vpstr_value, MsgBoxStyle.Exclamation Or MsgBoxStyle.OKOnly, "NSPR5030(" & vpstr_function & ")")
    End Sub

    '
    'エラーの時のメッセージをセットする
    '
    Private Sub ldispErrorMessage(ByRef P_cErr As ErrObject, ByVal P_sFuncName As String)
        ' Callers pass Err itself, so reading the global Err.Description gives the same text as
        ' the passed object would.
        lsetError(Err.Description, P_sFuncName)
    End Sub

    '
    '正常終了メッセージをセットする
    '
    Private Sub lsetStateSuccess(ByRef rPudtInf As LU_RPTINFO)
        ' Only lprintReport sets this, and only after the chosen output step has returned True.
        rPudtInf.lngRet = 1
    End Sub

    '
    '対象データなしメッセージをセットする
    '
    Private Sub lsetStateNoData(ByRef rPudtInf As LU_RPTINFO)
        '対象データがありません。
        lvcls_disp.dispWarning(lvcls_msg.getMessage("common", "info.nodata"))
        ' The warning text comes from the "common" message set under the key "info.nodata".
        rPudtInf.lngRet = 0
    End Sub

    '
    '初期処理
    '
    Private Function linit(ByRef rPudtInf As LU_RPTINFO, ByRef vPstrParams As String) As Boolean
        'データベースへ接続する
        'The connection command
        'on data base
        Dim lclsParamItems As New z0repUtils
        On Error GoTo linit_err
        ' Marks the state as failed until lprintReport later sets 0 or 1, so an early exit leaves
        ' -1.
        rPudtInf.lngRet = -1
        ' On a failed connect the function returns False without reading parameters, and Main
        ' skips printing but still calls lterm.
        If MclsDb.connect = False Then
            lsetError(MclsDb.getLastError, "linit")
            Exit Function
        End If
        ' If the parsed array lacks any index from 0 to 8, the reads below raise an error that
        ' linit_err reports, and linit returns False.
        lclsParamItems.getParams(vPstrParams, rPudtInf.strParams)
        rPudtInf.strPrintMode = rPudtInf.strParams(0)
        rPudtInf.stryearfr = rPudtInf.strParams(1)
        rPudtInf.strmonthfr = rPudtInf.strParams(2)
        rPudtInf.strdayfr = rPudtInf.strParams(3)
        ' Each empty "to" part falls back to its "from" part, so a from-day of 5 with an empty
        ' to-day gives a to-day of 5 and, with the other parts also empty, a one-day range.
        If rPudtInf.strParams(4) = "" Then
            rPudtInf.stryearto = rPudtInf.strParams(1)
        Else
            rPudtInf.stryearto = rPudtInf.strParams(4)
        End If
        If rPudtInf.strParams(5) = "" Then
            rPudtInf.strmonthto = rPudtInf.strParams(2)
        Else
            rPudtInf.strmonthto = rPudtInf.strParams(5)
        End If
        If rPudtInf.strParams(6) = "" Then
            rPudtInf.strdayto = rPudtInf.strParams(3)
        Else
            rPudtInf.strdayto = rPudtInf.strParams(6)
        End If
        rPudtInf.strcdpulper = rPudtInf.strParams(7)
        rPudtInf.strcdgrade = rPudtInf.strParams(8)
        linit = True
        Exit Function
linit_err:
        ldispErrorMessage(Err, "linit")
    End Function

    '
    '終了処理
    '
    Private Sub lterm(ByRef rPudtInf As LU_RPTINFO)
        'データベースから切断する
        'The connection end
        'on data base
        On Error GoTo lterm_err
        ' Runs whether or not linit connected; any error here is only shown in a dialog.
        MclsDb.disconnect()
        Exit Sub
lterm_err:
        ldispErrorMessage(Err, "lterm")
    End Sub


    '
    '更新レコードを取得する(レコード数が多い時)
    '
    Private Function lselectRecords5(ByRef rPudtInf As LU_RPTINFO) As Boolean

        Dim lstrParam As String

        'Condition building
        On Error GoTo lselectRecords5_err


        ' The print mode goes first, followed by the eight parameters in the same order as
        ' strParams, then the two dates built below.
        lstrParam = MclsStr.addParam(rPudtInf.strPrintMode, "")

        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.stryearfr) 'パラメータの追加(処理年月年From)
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.strmonthfr) 'パラメータの追加(処理年月月From)
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.strdayfr) 'パラメータの追加(処理年月日From)
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.stryearto) 'パラメータの追加(処理年月年TO)
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.strmonthto) 'パラメータの追加(処理年月月TO)
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.strdayto) 'パラメータの追加(処理年月日TO)
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.strcdpulper) 'パラメータの追加(パルパーコード)
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.strcdgrade) 'パラメータの追加(銘柄コード)

        ' Option Strict Off lets DateSerial take the string parts; out-of-range parts roll over as
        ' DateSerial does, so month 13 becomes January of the next year, and a non-numeric part
        ' raises an error that lselectRecords5_err reports.
        lstrParam = MclsStr.addParam(lstrParam, DateSerial(rPudtInf.stryearfr, rPudtInf.strmonthfr, rPudtInf.strdayfr))

        lstrParam = MclsStr.addParam(lstrParam, DateSerial(rPudtInf.stryearto, rPudtInf.strmonthto, rPudtInf.strdayto))


        '問合せ実行
        'Execute the query
        If MclsDb.openResultsetFile(MclsRs5, MC_PID, "lselectRecords5", lstrParam) = False Then

            ' The query is looked up under the program ID and the name "lselectRecords5"; on
            ' failure the error text is shown and False stops lprintReport.
            lsetError(MclsDb.getLastError, "lselectRecords5")
            Exit Function

        End If

        lselectRecords5 = True

        Exit Function
lselectRecords5_err:

        ldispErrorMessage(Err, "lselectRecords5")

    End Function


    '
    '帳票制御情報を初期化し、必要パラメータを設定する
    '
    Private Function lrptInit(ByRef rPudtInf As LU_RPTINFO) As Boolean

        '帳票制御情報の初期化
        If MclsRpt.initReport(rPudtInf.udtRpt, MC_PID) = False Then
            Exit Function
        End If

        '必要なパラメータを設定
        If MclsRpt.getDefString(rPudtInf.udtRpt, "define", "blank", rPudtInf.strPage) = False Then
            Exit Function
        End If

        ' Reads the "hed" and "mei" named ranges of the template into the four header and four
        ' detail bounds; lrptOpenGroup and lrptDatNormal place cells relative to these.
        If MclsRpt.getDefRange(rPudtInf.udtRpt, "name", "hed", rPudtInf.lngHedStartRow, rPudtInf.lngHedStartCol, rPudtInf.lngHedEndRow, rPudtInf.lngHedEndCol) = False Then
            Exit Function
        End If

        If MclsRpt.getDefRange(rPudtInf.udtRpt, "name", "mei", rPudtInf.lngMeiStartRow, rPudtInf.lngMeiStartCol, rPudtInf.lngMeiEndRow, rPudtInf.lngMeiEndCol) = False Then
            Exit Function
        End If

        ' Inclusive row count: a detail range from row 10 to row 59 gives 50.
        rPudtInf.lngMeiRowSize = rPudtInf.lngMeiEndRow - rPudtInf.lngMeiStartRow + 1

        ' One printed line per record; lrptCloseGroup divides the row size by this value, so it
        ' must not be zero.
        rPudtInf.lngMeiLineSize = 1

        lrptInit = True

    End Function

    '
    '帳票制御情報の解放
    '
    Private Sub lrptTerm(ByRef rPudtInf As LU_RPTINFO)

        ' Called on the normal path at the end of lprintReport and again from Main when
        ' lprintReport returns False.
        MclsRpt.termReport(rPudtInf.udtRpt)

    End Sub

    '
    'ブレークキーを得る
    '
    Private Function lrptGroupKey(ByRef rPudtInf As LU_RPTINFO) As String

        Dim lstrKey As String

        lstrKey = ""
        ' The leading colon keeps the key non-empty even when DT_SHIPSLIP is empty, so the first
        ' record always differs from the empty buffer and the buffer-empty test in lprintReport
        ' tells the first group from later ones.
        lstrKey = lstrKey & ":" & MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP")

        lrptGroupKey = lstrKey

    End Function

    'ブレークキー２を得る
    Private Function lrptGroupKey2(ByRef rPudtInf As LU_RPTINFO) As String

        Dim lstrKey As String

        lstrKey = ""
        ' Built the same way as the date key, so a change of pulper alone also starts a new group.
        lstrKey = lstrKey & ":" & MclsDb.getStringValue(MclsRs5, "CD_PULPER")

        lrptGroupKey2 = lstrKey

    End Function

    '
    'ヘッダ部データの設定
    '
    Private Function lrptDatHeader(ByRef rPudtInf As LU_RPTINFO) As Boolean

        Dim larray(10) As String

        Dim lstrwk As String
        If rPudtInf.strcdpulper = "" Then
            ' Any non-empty code is shown as given, so a code of 3 prints "(No3パルパー)".
            lstrwk = "(全パルパー)"
        Else
            lstrwk = "(No" & rPudtInf.strcdpulper & "パルパー)"
        End If

        ' Fixed template cells: row 1, column 9 takes the pulper label, and row 3, columns 2, 5
        ' and 7 take year, month and day.
        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, 1, 9, lstrwk) = False Then
            Exit Function
        End If

        ' The date parts come from MclsRs, which lGetData must have opened for the same MclsRs5
        ' record.
        lstrwk = MclsDb.getStringValue(MclsRs, "DTS_YEAR")
        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, 3, 2, lstrwk) = False Then
            Exit Function
        End If

        lstrwk = MclsDb.getStringValue(MclsRs, "DTS_MONTH")
        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, 3, 5, lstrwk) = False Then
            Exit Function
        End If

        lstrwk = MclsDb.getStringValue(MclsRs, "DTS_DAY")
        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, 3, 7, lstrwk) = False Then
            Exit Function
        End If

        larray(0) = MclsStr.getCsvString("早　番")
        MclsStr.addCsv(larray(0), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs4, "HAYABAN")))
        MclsStr.addCsv(larray(0), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(0), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(0), MclsStr.getCsvString("運賃込単価"))
        ' The unit prices are formatted to one decimal before being written, so 12.34 appears as
        ' 12.3.
        MclsStr.addCsv(larray(0), MclsStr.getCsvNumber(VB6.Format(MclsDb.getDoubleValue(MclsRs, "NTANKA"), "#0.0")))
        MclsStr.addCsv(larray(0), MclsStr.getCsvNumber(VB6.Format(MclsDb.getDoubleValue(MclsRs, "LTANKA"), "0.0")))
        MclsStr.addCsv(larray(0), MclsStr.getCsvNumber(VB6.Format(MclsDb.getDoubleValue(MclsRs, "AGTANKA"), "0.0")))
        MclsStr.addCsv(larray(0), MclsStr.getCsvNumber(VB6.Format(MclsDb.getDoubleValue(MclsRs, "BGTANKA"), "0.0")))
        MclsStr.addCsv(larray(0), MclsStr.getCsvNumber(VB6.Format(MclsDb.getDoubleValue(MclsRs, "CGTANKA"), "0.0")))
        MclsStr.addCsv(larray(0), MclsStr.getCsvNumber(VB6.Format(MclsDb.getDoubleValue(MclsRs, "GETUTANKA"), "0.0")))

        larray(1) = MclsStr.getCsvString("遅　番")
        MclsStr.addCsv(larray(1), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs4, "OSOBAN")))
        MclsStr.addCsv(larray(1), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(1), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(1), MclsStr.getCsvString("数　　　量"))
        MclsStr.addCsv(larray(1), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "NSUURYOU")))
        MclsStr.addCsv(larray(1), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "LSUURYOU")))
        MclsStr.addCsv(larray(1), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "AGSUURYOU")))
        MclsStr.addCsv(larray(1), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "BGSUURYOU")))
        MclsStr.addCsv(larray(1), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "CGSUURYOU")))
        MclsStr.addCsv(larray(1), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "GETUSUURYOU")))


        larray(2) = MclsStr.getCsvString("深夜番")
        MclsStr.addCsv(larray(2), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs4, "SINYABAN")))
        MclsStr.addCsv(larray(2), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(2), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(2), MclsStr.getCsvString("金　　　額"))
        MclsStr.addCsv(larray(2), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "NKINGAKU")))
        MclsStr.addCsv(larray(2), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "LKINGAKU")))
        MclsStr.addCsv(larray(2), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "AGKINGAKU")))
        MclsStr.addCsv(larray(2), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "BGKINGAKU")))
        MclsStr.addCsv(larray(2), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "CGKINGAKU")))
        MclsStr.addCsv(larray(2), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "GETUKINGAKU")))

        larray(3) = MclsStr.getCsvString(DBNull.Value)

        larray(4) = MclsStr.getCsvString(DBNull.Value)
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))

        MclsStr.addCsv(larray(4), MclsStr.getCsvString("製品ﾀｲﾌﾟ"))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString("Ａ タイプ 月計"))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString("Ｂ タイプ 月計"))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString("Ｃ タイプ 月計"))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(4), MclsStr.getCsvString("月計"))

        larray(5) = MclsStr.getCsvString(DBNull.Value)
        MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("単価"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("数量"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("金額"))

        MclsStr.addCsv(larray(5), MclsStr.getCsvString("単価"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("数量"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("金額"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("単価"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("数量"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("金額"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("単価"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("数量"))
        MclsStr.addCsv(larray(5), MclsStr.getCsvString("金額"))

        larray(6) = MclsStr.getCsvString(DBNull.Value)
        MclsStr.addCsv(larray(6), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(6), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(6), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(6), MclsStr.getCsvString("実　績"))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getDoubleValue(MclsRs, "A_SEIHINTANKA")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "A_SEIHINKAZU")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "A_SEIHINGAKU")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getDoubleValue(MclsRs, "B_SEIHINTANKA")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "B_SEIHINKAZU")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "B_SEIHINGAKU")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getDoubleValue(MclsRs, "C_SEIHINTANKA")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "C_SEIHINKAZU")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "C_SEIHINGAKU")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getDoubleValue(MclsRs, "SEIHINTANKA")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "SEIHINKAZU")))
        MclsStr.addCsv(larray(6), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "SEIHINGAKU")))

        larray(7) = MclsStr.getCsvString(DBNull.Value)
        MclsStr.addCsv(larray(7), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(7), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(7), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(7), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(7), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "A_STD_MONEY_PRODUCT")))
        MclsStr.addCsv(larray(7), MclsStr.getCsvNumber(MclsDb.getDoubleValue(MclsRs, "B_SEIHINKIJYUN")))

        MclsStr.addCsv(larray(7), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(7), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "B_STD_MONEY_PRODUCT")))
        MclsStr.addCsv(larray(7), MclsStr.getCsvNumber(MclsDb.getDoubleValue(MclsRs, "C_SEIHINKIJYUN")))

        MclsStr.addCsv(larray(7), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(7), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "C_STD_MONEY_PRODUCT")))
        MclsStr.addCsv(larray(7), MclsStr.getCsvNumber(MclsDb.getDoubleValue(MclsRs, "SEIHINKIJYUN")))

        MclsStr.addCsv(larray(7), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(7), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs, "STD_MONEY_PRODUCT")))

        larray(8) = MclsStr.getCsvString(DBNull.Value)
        MclsStr.addCsv(larray(8), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(8), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(8), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(8), MclsStr.getCsvString("差　異"))

        MclsStr.addCsv(larray(8), MclsStr.getCsvNumber("=R[-2]C-R[-1]C"))
        MclsStr.addCsv(larray(8), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(8), MclsStr.getCsvNumber("=R[-2]C-R[-1]C"))
        MclsStr.addCsv(larray(8), MclsStr.getCsvNumber("=R[-2]C-R[-1]C"))
        MclsStr.addCsv(larray(8), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(8), MclsStr.getCsvNumber("=R[-2]C-R[-1]C"))
        MclsStr.addCsv(larray(8), MclsStr.getCsvNumber("=R[-2]C-R[-1]C"))
        MclsStr.addCsv(larray(8), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(8), MclsStr.getCsvNumber("=R[-2]C-R[-1]C"))
        MclsStr.addCsv(larray(8), MclsStr.getCsvNumber("=R[-2]C-R[-1]C"))
        MclsStr.addCsv(larray(8), MclsStr.getCsvString(DBNull.Value))
        MclsStr.addCsv(larray(8), MclsStr.getCsvNumber("=R[-2]C-R[-1]C"))

        larray(9) = MclsStr.getCsvString(DBNull.Value)

        ' The last header line titles the three leading columns that each detail block of
        ' lrptDatNormal fills with pulper, batch and staff name.
        larray(10) = MclsStr.getCsvString("ﾊﾟﾙﾊﾟｰNo")
        MclsStr.addCsv(larray(10), MclsStr.getCsvNumber("ﾊﾞｯﾁNo"))
        MclsStr.addCsv(larray(10), MclsStr.getCsvNumber("担当者"))


        ' The header is always 11 lines (indexes 0 to 10), which is why lrptDatNormal and
        ' lrptOpenGroup add 11 to the detail start row.
        If MclsRpt.putDatLineArray(rPudtInf.udtRpt, larray) = False Then
            Exit Function
        End If

        lrptDatHeader = True

    End Function

    '
    '明細部データの設定
    '
    Private Function lrptDatNormal(ByRef rPudtInf As LU_RPTINFO) As Boolean

        Dim lstrwk As String

        Dim larray(5) As String

        Dim lstrArari As String '粗利

        Dim ldblKijyungaku As Double ''さすうみ規準額
        Dim lintYenGaku As Integer ''さすうみ円額

        Dim lintCount As Integer

        Dim lintCntBlank As Integer

        Dim lintCount_all As Integer '繰り返しカウント用変数

        Dim lintPulper As Integer 'パルパーコード  ★印字制御用のパルパーコード(行)
        Dim lintLot As Integer ' ★印字制御用のロット番号（行）

        Dim lintPulperBuf As Integer ''保持用パルパーコード　★印字制御用(行)
        Dim lintLotBuf As Integer ''保持用ロット番号　★印字制御用(行)

        Dim lintSum_wg As Integer '合計量目
        Dim lintSum_gk As Integer '合計金額目
        Dim ldblUnitPriceProduct As Double '製品単価
        Dim lintLowProfit_wg As Integer
        Dim lintLowProfit_gk As Integer
        Dim lintFormatSent As Integer

        Dim lstrComment1 As String ''印字用できごろ①
        Dim lstrComment2 As String ''印字用できごろ②

        'Loop
        '★処理件数終了まで

        Do While MclsDb.isEOF(MclsRs3) = False


            ' Every eighth block, the header and detail formatting is sent again. lintFormatSent
            ' limits this to one call per block and is cleared when the block ends. lprintReport
            ' also raises lngRecCnt once per shipment-date record, so both counts feed this test.
            If rPudtInf.lngRecCnt Mod 8 = 0 And rPudtInf.lngRecCnt <> 0 Then
                If lintFormatSent <> 1 Then
                    If MclsRpt.putCmdFormatNormal(rPudtInf.udtRpt, rPudtInf.lngHedStartRow, rPudtInf.lngHedEndRow, rPudtInf.lngMeiStartRow + 11, rPudtInf.lngMeiEndRow) = False Then
                        Exit Function
                    End If
                    lintFormatSent = 1
                End If

            End If

            ' The string fields are converted to Integer under Option Strict Off, so the
            ' comparison is numeric and "01" and "1" count as the same pulper.
            lintPulper = MclsDb.getStringValue(MclsRs3, "CD_PULPER")
            lintLot = MclsDb.getStringValue(MclsRs3, "NO_BATCH")
            If lintPulper <> lintPulperBuf Or lintLot <> lintLotBuf Then


                ' Both buffers are 0 only before the first record, so a change on the first record
                ' builds the first block, while a later change leaves the loop without moving the
                ' cursor and the current record starts the next block. A first record whose pulper
                ' and batch both convert to 0 matches the zeroed buffers and gets no block
                ' heading.
                If lintPulperBuf <> 0 Or lintLotBuf <> 0 Then
                    Exit Do

                End If

BLOCK_START:

                ' Sums restart for each block, so each block's totals cover only its own pulper
                ' and batch.
                lintLowProfit_wg = 0
                lintLowProfit_gk = 0
                lintSum_wg = 0
                lintSum_gk = 0
                ldblKijyungaku = 0


                ' Each larray entry is one printed line and each addCsv appends one column to all
                ' six lines, so a block opens with eight columns: pulper, batch, staff, labels,
                ' product values, labels, then the 実績 and 粗利 headings.
                larray(0) = MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "CD_PULPER"))
                larray(1) = MclsStr.getCsvString(DBNull.Value)
                larray(2) = MclsStr.getCsvString(DBNull.Value)
                larray(3) = MclsStr.getCsvString(DBNull.Value)
                larray(4) = MclsStr.getCsvString(DBNull.Value)
                larray(5) = MclsStr.getCsvString(DBNull.Value)

                MclsStr.addCsv(larray(0), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "NO_BATCH")))
                MclsStr.addCsv(larray(1), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(2), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(3), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))

                MclsStr.addCsv(larray(0), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "NAME_STAFF")))
                MclsStr.addCsv(larray(1), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(2), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(3), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))

                MclsStr.addCsv(larray(0), MclsStr.getCsvString("得意先"))
                MclsStr.addCsv(larray(1), MclsStr.getCsvString("納品先"))
                MclsStr.addCsv(larray(2), MclsStr.getCsvString("製  品"))
                MclsStr.addCsv(larray(3), MclsStr.getCsvString("製品単価"))
                MclsStr.addCsv(larray(4), MclsStr.getCsvString("製品タイプ"))
                MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))

                MclsStr.addCsv(larray(0), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "NAME_CUSTOMER")))
                MclsStr.addCsv(larray(1), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "NAME_DERIVERY")))
                MclsStr.addCsv(larray(2), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "NAME_PRODUCT")))
                MclsStr.addCsv(larray(3), MclsStr.getCsvNumber(VB6.Format(MclsDb.getDoubleValue(MclsRs3, "UNIT_PRICE_PRODUCT"), "#0.0")))
                MclsStr.addCsv(larray(4), MclsStr.getCsvNumber(MclsDb.getStringValue(MclsRs3, "SEIHINGREAD")))
                MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))


                MclsStr.addCsv(larray(0), MclsStr.getCsvString("仕入先"))
                MclsStr.addCsv(larray(1), MclsStr.getCsvString("荷送先"))
                MclsStr.addCsv(larray(2), MclsStr.getCsvString("銘  柄"))
                MclsStr.addCsv(larray(3), MclsStr.getCsvString("単  価"))
                MclsStr.addCsv(larray(4), MclsStr.getCsvString("数  量"))
                MclsStr.addCsv(larray(5), MclsStr.getCsvString("金  額"))

                MclsStr.addCsv(larray(0), MclsStr.getCsvString("実績"))
                MclsStr.addCsv(larray(1), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(2), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(3), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))

                MclsStr.addCsv(larray(0), MclsStr.getCsvString("粗利"))
                MclsStr.addCsv(larray(1), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(2), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(3), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))

            End If

            ' Each shipment record then adds one column to the six lines: supplier, shipper,
            ' grade, unit price, weight and amount.
            MclsStr.addCsv(larray(0), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "NAME_SUPPLIER")))
            MclsStr.addCsv(larray(1), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "NAME_SHIPMENT")))
            MclsStr.addCsv(larray(2), MclsStr.getCsvString(MclsDb.getStringValue(MclsRs3, "NAME_GRADE")))
            MclsStr.addCsv(larray(3), MclsStr.getCsvNumber(VB6.Format(MclsDb.getDoubleValue(MclsRs3, "UNIT_PRICE_WP"), "#0.0")))
            MclsStr.addCsv(larray(4), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs3, "WEIGHT_WP")))
            MclsStr.addCsv(larray(5), MclsStr.getCsvNumber(MclsDb.getLongValue(MclsRs3, "MONEY_WP")))

            lintSum_wg = lintSum_wg + MclsDb.getLongValue(MclsRs3, "WEIGHT_WP")
            lintSum_gk = lintSum_gk + MclsDb.getLongValue(MclsRs3, "MONEY_WP")

            ' Format and implicit conversion round the product price to one decimal, so 12.34
            ' becomes 12.3; the value of the last record in the block is the one used below.
            ldblUnitPriceProduct = VB6.Format(MclsDb.getDoubleValue(MclsRs3, "UNIT_PRICE_PRODUCT"), "#0.0")

            If MclsDb.getLongValue(MclsRs3, "FLG_LOWPLICE") = 1 Then
                lintLowProfit_wg = lintLowProfit_wg + MclsDb.getLongValue(MclsRs3, "WEIGHT_WP")
                lintLowProfit_gk = lintLowProfit_gk + MclsDb.getLongValue(MclsRs3, "MONEY_WP")

            End If

            ldblKijyungaku = MclsDb.getDoubleValue(MclsRs3, "KIJYUNGAKU")

            ' Each record overwrites these, so the block prints the comments of its last record.
            lstrComment1 = MclsDb.getStringValue(MclsRs3, "COMMENT1")
            lstrComment2 = MclsDb.getStringValue(MclsRs3, "COMMENT2")

            lintPulperBuf = lintPulper
            lintLotBuf = lintLot
            lintCount = lintCount + 1


            'Ｖbの繰り返し部分ここまで
            MclsDb.moveNext(MclsRs3)

            'Loop
            '★処理件数終了まで
        Loop
        'システムを落とさない為の苦肉の策
        lintCntBlank = 10 - lintCount

        ' Pads every block to ten record columns, so 3 records get 7 empty columns; with more than
        ' ten records the count is negative and the For loop runs zero times.
        If lintCntBlank <> 0 Then
            For lintCount_all = 1 To lintCntBlank

                MclsStr.addCsv(larray(0), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(1), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(2), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(3), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(4), MclsStr.getCsvString(DBNull.Value))
                MclsStr.addCsv(larray(5), MclsStr.getCsvString(DBNull.Value))

            Next lintCount_all

        End If


        '★単価の平均の計算部分

        If lintSum_wg = 0 Then

            lstrwk = "0.0"

        Else


            ' The average unit price is the amount sum over the weight sum, so 12345 over 1000
            ' gives 12.3; a zero weight sum gives "0.0" instead of dividing.
            lstrwk = VB6.Format(System.Math.Round(lintSum_gk / lintSum_wg, 1), "0.0")

        End If

        '単価の平均値の出力
        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, rPudtInf.lngMeiStartRow + rPudtInf.lngRecCntPerPage + 11 + 3, 8, lstrwk) = False Then
            Exit Function
        End If


        ' The sums are written as cell values in the 数量 and 金額 lines of the block, that is offsets
        ' 4 and 5 after the 11 header lines, with the average above them at offset 3.
        lstrwk = lintSum_wg
        '合計重量の出力

        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, rPudtInf.lngMeiStartRow + rPudtInf.lngRecCntPerPage + 11 + 3 + 1, 8, lstrwk) = False Then
            Exit Function
        End If
        lstrwk = lintSum_gk

        ''合計金額の出力

        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, rPudtInf.lngMeiStartRow + rPudtInf.lngRecCntPerPage + 11 + 3 + 2, 8, lstrwk) = False Then
            Exit Function
        End If

        '規準単価(金額)の算出

        If lintSum_wg = 0 Then

            ' The margin per unit is the product price minus the average unit price, so 30.0 minus
            ' 12.3 gives "17.7"; with no weight the product price itself is used.
            lstrArari = VB6.Format(System.Math.Round(ldblUnitPriceProduct, 1), "0.0")
        Else

            lstrArari = VB6.Format(System.Math.Round(ldblUnitPriceProduct - lintSum_gk / lintSum_wg, 1), "0.0")
        End If


        ' The string margin is converted back for the multiplication, so "17.7" times a weight of
        ' 1000 gives 17700; with zero weight the result is 0.
        lintYenGaku = lstrArari * lintSum_wg

        '規準単価(金額)の出力

        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, rPudtInf.lngMeiStartRow + rPudtInf.lngRecCntPerPage + 11 + 3, 9, lstrArari) = False Then
            Exit Function
        End If


        ' The yen margin goes to the 金額 line of the column written just above, next to the total
        ' amount.
        lstrArari = lintYenGaku

        If MclsRpt.putCmdSetValue(rPudtInf.udtRpt, rPudtInf.lngMeiStartRow + rPudtInf.lngRecCntPerPage + 11 + 3 + 2, 9, lstrArari) = False Then
            Exit Function
        End If

        ' The six lines are written after the cell commands; the two comment cells then go in
        ' column 20 at offsets 11 and 14, the first and fourth lines of the block.
        If MclsRpt.putDatLineArray(rPudtInf.udtRpt, larray) = False Then
            Exit Function
        End If

        'コメントのセット
        '１行目
        If MclsRpt.putCmdSetFormula(rPudtInf.udtRpt, rPudtInf.lngMeiStartRow + rPudtInf.lngRecCntPerPage + 11, 20, lstrComment1) = False Then
            Exit Function
        End If
        '２行目
        If MclsRpt.putCmdSetFormula(rPudtInf.udtRpt, rPudtInf.lngMeiStartRow + rPudtInf.lngRecCntPerPage + 14, 20, lstrComment2) = False Then
            Exit Function
        End If

		' Row placement above used the counter before this step, so the next block lands six lines
		' lower on the same page.
		rPudtInf.lngRecCnt = rPudtInf.lngRecCnt + 1
		rPudtInf.lngRecCntPerPage = rPudtInf.lngRecCntPerPage + 6

		lintCount = 0
        lintFormatSent = 0

		' While records remain, jump back into the loop at BLOCK_START so that every pulper and batch
		' of this date gets its own six-line block. lintCount and lintFormatSent were cleared
		' above for that block.
		If MclsDb.isEOF(MclsRs3) = False Then
			GoTo BLOCK_START
		End If

        lrptDatNormal = True

    End Function


    '
    'ヘッダ部データの取得処理
    '
    Private Function lGetData(ByRef rPudtInf As LU_RPTINFO) As Boolean

        Dim lStrParam As String


        On Error GoTo lGetData_err


        'Condition building
        lStrParam = ""


        ' The first parameter is the ship date of the current MclsRs5 record; the next ones give
        ' the pulper and then the start and end of each shift.
        lStrParam = MclsStr.addParam(CStr(CDate(MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP")))) 'パラメータの追加(出荷日)


        lStrParam = MclsStr.addParam(lStrParam, rPudtInf.strcdpulper) 'パラメータの追加(パルパーコード)

        '早番
        lStrParam = MclsStr.addParam(lStrParam, CStr(CDate(MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP") & " 07:00:00")))
        lStrParam = MclsStr.addParam(lStrParam, CStr(CDate(MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP") & " 14:59:59")))

        '遅番
        lStrParam = MclsStr.addParam(lStrParam, CStr(CDate(MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP") & " 15:00:00")))
        lStrParam = MclsStr.addParam(lStrParam, CStr(CDate(MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP") & " 22:59:59")))

        '深夜番
        lStrParam = MclsStr.addParam(lStrParam, CStr(CDate(MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP") & " 23:00:00")))
        ' The night shift crosses midnight, so its end is 06:59:59 on the following day, built
        ' with DateAdd; the three windows together cover 24 hours from 07:00:00.
        lStrParam = MclsStr.addParam(lStrParam, CStr(CDate(DateAdd(DateInterval.Day, 1, CDate(MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP"))) & " 06:59:59")))


        lStrParam = MclsStr.addParam(lStrParam, rPudtInf.strcdgrade) 'パラメータの追加(銘柄コード)


        lStrParam = MclsStr.addParam(lStrParam, MclsDb.getLongValue(MclsRs5, "DTS_YEAR")) 'パラメータの追加(年)


        lStrParam = MclsStr.addParam(lStrParam, MclsDb.getLongValue(MclsRs5, "DTS_MONTH")) 'パラメータの追加(月)

        lStrParam = MclsStr.addParam(lStrParam, MclsDb.getLongValue(MclsRs5, "DTS_DAY")) 'パラメータの追加(日)


        ' Year, month and day follow as numbers, then the following date as a separate parameter,
        ' then the pulper code.
        lStrParam = MclsStr.addParam(lStrParam, CStr(DateAdd(DateInterval.Day, 1, CDate(MclsDb.getStringValue(MclsRs5, "DT_SHIPSLIP")))))

        If rPudtInf.strcdpulper = "" Then
            lStrParam = MclsStr.addParam(lStrParam, 1)
        Else
            lStrParam = MclsStr.addParam(lStrParam, rPudtInf.strcdpulper)
        End If

        '問合せ実行
        If MclsDb.openResultsetFile(MclsRs, MC_PID, "lselectRecords", lStrParam) = False Then
            ' Both queries receive the same parameter string, so they must agree on the order of
            ' its entries.
            lsetError(MclsDb.getLastError, "lselectRecords")
            Exit Function
        End If

        '問合せ実行
        If MclsDb.openResultsetFile(MclsRs4, MC_PID, "lselectRecords4", lStrParam) = False Then
            lsetError(MclsDb.getLastError, "lselectRecords4")
            Exit Function
        End If


        lGetData = True
        Exit Function
lGetData_err:
        ' The dialog title names lselectRecords2, so an error raised here shows that name instead
        ' of lGetData.
        ldispErrorMessage(Err, "lselectRecords2")

    End Function


    '
    'データの取得処理
    '
    Private Function lGetData2(ByRef rPudtInf As LU_RPTINFO) As Boolean
        Dim lstrParam As String

        On Error GoTo lGetData2_err

        'Condition building
        lstrParam = MclsStr.addParam(MclsDb.getStringValue(MclsRs, "DT_SHIPSLIP"))
        ' The date comes from MclsRs, which lGetData opened, so this must run after lGetData for
        ' the same MclsRs5 record; pulper and grade follow it.
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.strcdpulper)
        lstrParam = MclsStr.addParam(lstrParam, rPudtInf.strcdgrade)
        '問合せ実行
        If MclsDb.openResultsetFile(MclsRs3, MC_PID, "lselectRecords3", lstrParam) = False Then
            lsetError(MclsDb.getLastError, "lselectRecords3")
            Exit Function
        End If
        lGetData2 = True
        Exit Function
lGetData2_err:
        ldispErrorMessage(Err, "lselectRecords3")

    End Function

    '
    'スペース行のセット
    '
    Private Function lrptDatSpace(ByRef rPudtInf As LU_RPTINFO) As Boolean

        Dim larray(0) As String

        If MclsRpt.putDatLineArray(rPudtInf.udtRpt, larray) = False Then
            Exit Function
        End If

        lrptDatSpace = True

    End Function

    '
    '印字グループのオープン処理
    '
    Private Function lrptOpenGroup(ByRef rPudtInf As LU_RPTINFO) As Boolean

        Dim lstryearprint As String
        Dim lstrmonthprint As String
        Dim lstrdayprint As String
        Dim lstrpulper As String

        'データファイルのオープン
        If MclsRpt.openDat(rPudtInf.udtRpt) = False Then
            ' Each group gets its own data file, closed again in lrptCloseGroup before the next
            ' group opens.
            Exit Function
        End If

        'ブレイク毎に改ページ
        If MclsRpt.putCmdNewPage(rPudtInf.udtRpt, rPudtInf.strPage) = False Then
            Exit Function
        End If
        ' The page name uses the MclsRs5 date fields, while the header cells use the same fields
        ' from MclsRs.
        lstryearprint = MclsDb.getStringValue(MclsRs5, "DTS_YEAR")
        lstrmonthprint = MclsDb.getStringValue(MclsRs5, "DTS_MONTH")
        lstrdayprint = MclsDb.getStringValue(MclsRs5, "DTS_DAY")


        '必要なパラメータをセット

        Select Case rPudtInf.strcdpulper
            ' Only codes "1" and "2" get their own page label; an empty code and any other code
            ' fall to 全パルパー.
            Case "1"
                lstrpulper = "パルパー1"
            Case "2"
                lstrpulper = "パルパー2"
            Case Else
                lstrpulper = "全パルパー"
        End Select


        ' With year Y, month M, day D and pulper 1 the page is named "Y年M月D日_パルパー1".
        If MclsRpt.putCmdPageName(rPudtInf.udtRpt, lstryearprint + "年" + lstrmonthprint + "月" + lstrdayprint + "日" + "_" + lstrpulper) = False Then
            Exit Function
        End If

        If MclsRpt.putCmdImport(rPudtInf.udtRpt, rPudtInf.lngMeiStartRow, rPudtInf.lngMeiStartCol) = False Then
            Exit Function
        End If

        ' The detail format starts 11 rows below the detail start because the header of
        ' lrptDatHeader takes those first 11 lines.
        If MclsRpt.putCmdFormatNormal(rPudtInf.udtRpt, rPudtInf.lngHedStartRow, rPudtInf.lngHedEndRow, rPudtInf.lngMeiStartRow + 11, rPudtInf.lngMeiEndRow) = False Then
            Exit Function
        End If


			' Both counters restart per group, so the first block of each page lands right after
			' the header and the format repeat in lrptDatNormal counts from zero.
			rPudtInf.lngRecCnt = 0
			rPudtInf.lngRecCntPerPage = 0


        lrptOpenGroup = True

    End Function

    '
    '印字グループのクローズ処理
    '
    Private Function lrptCloseGroup(ByRef rPudtInf As LU_RPTINFO) As Boolean

        Dim lintCntLine As Integer   '１ページの印刷行数
        Dim lintCntPage As Integer   'ブレイク単位の印刷ページ数

        '１ページの印刷行数の算出
        lintCntLine = Int(rPudtInf.lngMeiRowSize / rPudtInf.lngMeiLineSize)

        'ブレイク単位の印刷ページ数算出
        lintCntPage = 1 + Int(rPudtInf.lngRecCnt / lintCntLine)

        'データファイルのクローズ
        MclsRpt.closeDat(rPudtInf.udtRpt)

        ' Only the data-file close has an effect outside this function, and the result is always
        ' True.
        lrptCloseGroup = True

    End Function

    '
    '即時印刷処理
    '
    Private Function lrptRunOutput(ByRef rPudtInf As LU_RPTINFO) As Boolean

        ' Sends the report straight to the printer; False makes lprintReport return False as well.
        If MclsRpt.doPrint(rPudtInf.udtRpt) = False Then
            Exit Function
        End If

        lrptRunOutput = True

    End Function

    '
    'プレビュー
    '
    Private Function lrptRunPreview(ByRef rPudtInf As LU_RPTINFO) As Boolean

        ' Opens the report in preview instead of printing it.
        If MclsRpt.doPreview(rPudtInf.udtRpt) = False Then
            Exit Function
        End If

        lrptRunPreview = True

    End Function


    '
    '印刷処理
    '
    Private Function lprintReport(ByRef rPudtInf As LU_RPTINFO) As Boolean

        Dim lstrKeyBuf As String    'ブレークキー保持エリア
        Dim lstrKeyBuf2 As String   'ブレークキー保持エリア
        Dim lstrKey As String       'ブレークキー
        Dim lstrKey2 As String      'ブレークキー

        'データ検索
        If lselectRecords5(rPudtInf) = False Then
            Exit Function
        End If

        '検索結果なし
        If MclsDb.isEOF(MclsRs5) = True Then
            ' No records gives a warning but still counts as a normal end: the report is released
            ' below and the function returns True.
            lsetStateNoData(rPudtInf)
        Else

            '帳票制御初期処理
            If lrptInit(rPudtInf) = False Then
                Exit Function
            End If

            ' Empty buffers mark that no group is open yet, so the first record opens a group
            ' without closing one.
            lstrKeyBuf = ""
            lstrKeyBuf2 = ""


            '検索結果の印刷
            Do While MclsDb.isEOF(MclsRs5) = False

                'ブレークキー取得
                lstrKey = lrptGroupKey(rPudtInf)
                lstrKey2 = lrptGroupKey2(rPudtInf)

                'ブレーク処理
                If lstrKey <> lstrKeyBuf Or lstrKey2 <> lstrKeyBuf2 Then
                    'データに変わり目の場合

                    If lstrKeyBuf <> "" Or lstrKeyBuf2 <> "" Then

                        '印字グループのクローズ処理
                        If lrptCloseGroup(rPudtInf) = False Then
                            Exit Function
                        End If
                    End If

                    '印字グループのオープン処理
                    If lrptOpenGroup(rPudtInf) = False Then
                        Exit Function
                    End If

                    'ブレークキー更新
                    lstrKeyBuf = lstrKey
                    lstrKeyBuf2 = lstrKey2

                End If
                'ヘッダー部分当日の売上日を取得する
                If lGetData(rPudtInf) = False Then
                    Exit Function
                End If

                '明細データ作成開始

                If lrptDatHeader(rPudtInf) = False Then
                    Exit Function
                End If

                '出荷レコードを取得
                If lGetData2(rPudtInf) = False Then
                    Exit Function
                End If

                If lrptDatNormal(rPudtInf) = False Then
                    Exit Function
                End If
                ' Counted per MclsRs5 record in addition to the per-block count, which moves the
                ' every-eighth test in lrptDatNormal.
                rPudtInf.lngRecCnt = rPudtInf.lngRecCnt + 1

                '主処理終了

                'レコードの読み出し
                MclsDb.moveNext(MclsRs5)

                '繰り返し終了

            Loop

            '印字グループのクローズ処理
            If lrptCloseGroup(rPudtInf) = False Then
                Exit Function
            End If

            ''印刷モードの判定
            ' "0" prints and "1" previews. Any other mode does neither but still ends as success.
            Select Case rPudtInf.strPrintMode

                Case "0"
                    '直接印刷の場合の処理
                    If lrptRunOutput(rPudtInf) = False Then
                        Exit Function
                    End If

                Case "1"
                    'プレビューの場合の処理
                    If lrptRunPreview(rPudtInf) = False Then
                        Exit Function
                    End If

            End Select

            ''
            ''正常終了処理
            ''
            ' 正常終了
            lsetStateSuccess(rPudtInf)

        End If

        ''
        ''終了処理
        ''
        ' 帳票情報の解放
        lrptTerm(rPudtInf)

        ' Reached on success and on no data; every failure path above returns False before the
        ' release.
        lprintReport = True

    End Function

    '
    '主処理（起動時に実行されます）
    '
    <STAThread()>
    Public Sub Main()

        ' Main owns this structure and passes it ByRef to every step, so parameters and counters
        ' set in one step are seen by the next.
        Dim udtRptInf As LU_RPTINFO
        ' Must run before linit so that udtRpt exists when lrptInit passes it to initReport.
        udtRptInf.Initialize()

        '初期処理
        If linit(udtRptInf, Command()) = True Then

            ' 印刷処理
            If lprintReport(udtRptInf) = False Then
                ' A step that failed skipped the release at its end, so the report's files are closed here.
                lrptTerm(udtRptInf)
            End If

        End If

        '終了処理
        lterm(udtRptInf)

    End Sub

End Module
