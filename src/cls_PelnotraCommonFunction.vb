' Shared helpers for a Windows Forms client: UI touches (message boxes, rounded label corners),
' lenient parsing and formatting of numbers and dates, age calculation, and SQL Server access, all
' using one connection string kept in m_Local. ConectionString must be assigned before any
' database method runs, because Get_SqlConnecttion, ExecQuery, GetQueryDataSet and Get_税率 each
' read it from there. Consumption tax is computed in three steps: Calc_消費税 asks Get_税率 for the
' rate in force on a date, applies it according to 税込区分, then hands the raw amount to Calc_端数処理
' for rounding.
Option Explicit On 

Imports System.Data.SqlClient

Friend Class cls_PelnotraCommonFunction

    ''' <summary>
    ''' Chooses what Get_年齢 returns: whole years, or the months past the last birthday (0 to 11).
    ''' </summary>
    Public Enum EN_年齢 As Integer
        年齢_歳のみ = 0
        年齢_月のみ = 1
    End Enum

    Private Structure STRUCT_LOCAL
        Public int基本開始時間 As Integer
        Public int基本終了時間 As Integer

        ''' <summary>
        ''' Declared as Object, so Get_税率's Trim call on it is late-bound; it only ever receives a
        ''' String through ConectionString.
        ''' </summary>
        Public strConnectionString As Object
    End Structure

    ''' <summary>
    ''' 外消費税 means the amount excludes tax, so tax is amount × rate; 内消費税 means the amount already
    ''' includes tax, so the tax part is taken out of it.
    ''' </summary>
    Public Enum 税込区分 As Integer
        外消費税 = 1
        内消費税 = 2
    End Enum

    ''' <summary>
    ''' Calc_端数処理 treats any value other than 切捨 or 切上 as 四捨五入.
    ''' </summary>
    Public Enum 端数処理 As Integer
        四捨五入 = 1
        切捨 = 2
        切上 = 3
    End Enum


    ' 使用不可な文字列
    Public RestrictedMsg As String = "※"" , ' ; ="

    ''' <summary>
    ''' Written only through ConectionString and read by every database method, so one instance
    ''' carries one target database.
    ''' </summary>
    Private m_Local As STRUCT_LOCAL

    ''' <summary>
    ''' Write-only, so callers cannot read the stored string back; set it once before any database
    ''' call.
    ''' </summary>
    Public WriteOnly Property ConectionString() As String
        Set(ByVal value As String)
            m_Local.strConnectionString = value
        End Set
    End Property


    ''' <summary>
    ''' Folder of the executing assembly's file, not the process's current directory.
    ''' </summary>
    Public ReadOnly Property AppPath() As String
        Get
            Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

    Public Function ShowErrMsg(ByVal ex As Exception, ByVal strMsg As String, ByVal strTitle As String) As DialogResult
        ' The exception text goes on its own line in brackets, after the caller's message.
        Return MessageBox.Show(strMsg & vbCrLf & "[" & ex.Message & "]", strTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Function

    '=============================================================================
    '  Label 角丸処理
    '   Paraメータ : ラベルオブジェクト
    '    Ret 
    '
    '=============================================================================
    Public Sub SetRegionToLabel(ByVal lbl As Label)
        ' Each corner is a quarter arc in a 10×10 box (radius 5), added clockwise from the
        ' top-left; CloseFigure draws the last side back to the first arc. The size is read once
        ' here, so a label resized later keeps the old clip and must be passed in again.
        Dim gp As New System.Drawing.Drawing2D.GraphicsPath
        gp.StartFigure()
        '左上角
        gp.AddArc(New Rectangle(0, 0, 10, 10), 180, 90)
        '右上角
        gp.AddArc(New Rectangle(lbl.Width - 10, 0, 10, 10), -90, 90)
        '右下角
        gp.AddArc(New Rectangle(lbl.Width - 10, lbl.Height - 10, 10, 10), 0, 90)
        '左下角
        gp.AddArc(New Rectangle(0, lbl.Height - 10, 10, 10), 90, 90)

        gp.CloseFigure()
        Dim rg As New Region(gp)

        ' The Region clips both painting and mouse hit-testing to the rounded shape.
        lbl.Region = rg
    End Sub

    ' ================================================================================================================
    '  機能 Double変換
    '   Paraメータ
    '    Ret 
    '
    '=================================================================================================================
    Public Function ValEx(ByVal Value As String) As Double
        ' Any parse failure, including Nothing or an empty string, leaves d at 0. Parsing uses the
        ' current culture, unlike IsNumericEx.
        Dim d As Double = 0

        Try
            d = Double.Parse(Value)
        Catch ex As Exception
        End Try
        Return d
    End Function

    Public Function IsNumericEx(ByVal Value As String, ByRef ret As Double) As Boolean
        ' Invariant culture with NumberStyles.Any accepts thousands separators, signs, parentheses
        ' and exponents, so "1,234.5" gives 1234.5; on failure ret is 0 and the result False.
        Return Double.TryParse(Value, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, ret)
    End Function

    Public Function IsDateEx(ByVal Value As String, ByRef ret As Date) As Boolean
        ' Invariant-culture parse; on failure ret becomes Date.MinValue and the result is False.
        Return Date.TryParse(Value, System.Globalization.DateTimeFormatInfo.InvariantInfo, System.Globalization.DateTimeStyles.None, ret)
    End Function

    ' ================================================================================================================
    '  機能 和暦フォーマット変換
    '   Paraメータ
    '    Ret 
    '
    '=================================================================================================================
    Public Function WarekiFormat(ByVal tday As Date, ByVal FormatStr As String) As String
        Dim jpCI As New System.Globalization.CultureInfo("ja-JP")
        ' Swapping in the Japanese calendar makes "g" in FormatStr print the era name and "y" the
        ' year within that era, instead of the Gregorian year.
        jpCI.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()
        Return tday.ToString(FormatStr, jpCI)
    End Function

    ' ==============================================================================
    '   機能 : ファイルの存在を確認
    '   Para : strPath ･･･ パスのみ
    '        : strFileName ･･･ ファイル名のみ
    '-------------------------------------------------------------------------------
    '   作成
    '-------------------------------------------------------------------------------
    Public Function IsFileExists(ByVal strPath As String, ByVal strFileNm As String) As Boolean
        Dim strFile As String
        Dim ret As Boolean
        ret = False
        strFile = ""

        ' Plain concatenation, so strPath must end with a directory separator: "C:\data" and
        ' "a.txt" give "C:\dataa.txt". If both are empty, the disk is not touched and the result
        ' is False.
        strFile = strPath & strFileNm
        If strFile.Length > 0 Then ret = System.IO.File.Exists(strFile)

        Return ret
    End Function

    ' ==============================================================================
    '   機能 : SqlConnectionの戻り
    '   Para : 
    '-------------------------------------------------------------------------------
    '   作成
    '-------------------------------------------------------------------------------
    Public Function Get_SqlConnecttion(ByVal cn As SqlClient.SqlConnection) As Boolean

        ' Opens the caller's connection, which the caller then owns and must close. A failure is
        ' shown in a message box and returned as False instead of being thrown.
        Dim ret As Boolean = False

        Try
            cn.ConnectionString = m_Local.strConnectionString
            cn.Open()
            ret = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "DB接続エラー")
        End Try

        Return ret
    End Function

    ' ==============================================================================
    '   機能 : 日付変換 yyyymmdd > yyyy/mm/dd
    '   Para : FromDate yyyymmdd ･･･日付
    '-------------------------------------------------------------------------------
    '   作成
    '-------------------------------------------------------------------------------
    Public Function LongToDate(ByVal FromDate As String) As String

        Const G_SEPALATOR As String = "/"                           '日付け区切り Ver2.7(NO1293)

        Dim rtnStr As String = ""

        ' Only the length is checked, not the digits: "20240131" gives "2024/01/31", and any other
        ' length gives "". A Nothing argument throws.
        If FromDate.Length = 8 Then
            rtnStr = FromDate.Substring(0, 4) & G_SEPALATOR & _
                     FromDate.Substring(4, 2) & G_SEPALATOR & _
                     FromDate.Substring(6, 2)
        End If

        Return rtnStr

    End Function


    ' ==============================================================================
    '   機能：SQL処理を実行する
    '   Para：strSql ････ 実行するSQL
    '-------------------------------------------------------------------------------
    '   作成
    '-------------------------------------------------------------------------------
    Public Function ExecQuery(ByVal strSQL As String) As Boolean

        Dim blnRet As Boolean

        ' Each call opens its own connection and runs strSQL as one command in its own
        ' transaction. Commit happens only after ExecuteNonQuery succeeds, so the function either
        ' returns True or throws after a rollback.
        Dim cn As New SqlConnection
        Dim CurTrn As SqlTransaction
        Dim cm As SqlCommand

        blnRet = False

        Try
            ' DBオープン 
            cn.ConnectionString = m_Local.strConnectionString
            cn.Open()
            ' トランザクション開始
            CurTrn = cn.BeginTransaction

            cm = New SqlClient.SqlCommand(strSQL, cn, CurTrn)

            cm.ExecuteNonQuery()
            cm.Dispose()

            CurTrn.Commit()
            CurTrn.Dispose()

            blnRet = True
        Catch ex As Exception
            ' ロールバック
            If Not IsNothing(CurTrn) Then CurTrn.Rollback()

            Throw ex
        Finally
            If Not IsNothing(CurTrn) Then CurTrn = Nothing
            ' Runs on success and on failure, so the connection opened above is always closed
            ' before returning or rethrowing.
            cn.Close()
            If Not IsNothing(cn) Then cn = Nothing
        End Try

        Return blnRet

    End Function

    '=============================================================================
    '   機能：該当データをデータセットで返す
    '   Para：strSql ････ 実行するSQL
    '   Ret : DataSet 
    '
    '-----------------------------------------------------------------------------
    ' << 抽出でエラー時は例外発生(Throw) #cn から滑らないこと >>
    '-----------------------------------------------------------------------------
    '   作成
    '=============================================================================
    Public Function GetQueryDataSet(ByVal strSQL As String, Optional ByVal strTableName As String = "t_Tmp") As DataSet

        ' Errors are not caught here: they reach the caller after the Finally closes the
        ' connection.
        Dim cn As New SqlConnection
        Dim dsTmp As New DataSet
        Dim daTmp As SqlDataAdapter

        Try
            cn.ConnectionString = m_Local.strConnectionString
            cn.Open()

            ' テーブルアダプターの設定 
            Dim dst As New DataSet(strTableName)

            daTmp = New SqlDataAdapter(strSQL, cn)
            ' The DataSet and its single table are both named strTableName, "t_Tmp" by default, so
            ' callers read Tables(strTableName) or Tables(0).
            daTmp.Fill(dst, strTableName)

            dsTmp = dst

            daTmp.Dispose()
            dst.Dispose()

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try

        Return dsTmp

    End Function

    '=============================================================================
    '   機能：文字列チェック
    '   Para: TargetStr ･･･ チェック対象文字列
    '   Ret : True :OK  False : 使用不能文字含み
    '-----------------------------------------------------------------------------
    '   ※使用禁止文字は冒頭メンバーの RestrictedMsg に定義した文字
    '-----------------------------------------------------------------------------
    '   作成
    '
    '=============================================================================
    Public Function CheckStringRestricted(ByVal TargetStr As String) As Boolean

        '--------------------------------------------
        'バリュー変換（全角を半角)
        '--------------------------------------------
        TargetStr = StrConv(TargetStr, VbStrConv.Narrow)

        '--------------------------------------------
        '半角(")
        '--------------------------------------------
        If InStr(TargetStr, Chr(34)) > 0 Then Return False
        '--------------------------------------------
        '半角(,)
        '--------------------------------------------
        If InStr(TargetStr, ",") > 0 Then Return False
        '--------------------------------------------
        '半角(')
        '--------------------------------------------
        If InStr(TargetStr, "'") > 0 Then Return False
        '--------------------------------------------
        '半角(;)
        '--------------------------------------------
        If InStr(TargetStr, ";") > 0 Then Return False
        '--------------------------------------------
        '半角(=)
        '--------------------------------------------
        If InStr(TargetStr, "=") > 0 Then Return False

        ' Reached only if none of the five characters appears. Because StrConv Narrow ran first,
        ' full-width forms such as "，" or "＝" are also rejected.
        Return True

    End Function

    ' ==============================================================================
    '   機能 : 年齢を返す
    '   Para : dt生年月日
    '        : intMode  年齢_歳のみ=0  年齢_月のみ
    '-------------------------------------------------------------------------------
    '   作成 Ver2.3(No.1132)
    ' 2013/03/26 CS制作-30 月齢表示機能追加
    '-------------------------------------------------------------------------------
    Public Function Get_年齢(ByVal dt生年月日 As Date, ByVal intMode As EN_年齢) As String
        Dim intTmp As Integer
        Dim dtToday As Date

        ' Stays empty if intMode is neither enum value.
        Dim rtn As String = String.Empty

        ' Ver2.5(No.1188) Staart
        dtToday = DateAndTime.Now.Date
        Select Case intMode
            Case EN_年齢.年齢_歳のみ
                ' DateDiff by year only counts year boundaries crossed, so one is taken off while
                ' this year's birthday is still ahead. For example, with a December 15 birthday
                ' and a June 1 today, "0601" < "1215" turns a difference of 24 into 23.
                intTmp = DateAndTime.DateDiff(DateInterval.Year, dt生年月日, dtToday)
                If CInt(dtToday.ToString("MMdd")) < CInt(dt生年月日.ToString("MMdd")) Then
                    intTmp = intTmp - 1               ' Ver2.5 No.1188
                End If
                rtn = intTmp.ToString
            Case EN_年齢.年齢_月のみ
                ' DateDiff by month counts month boundaries, so one is taken off if today's day
                ' number is below the birth day. For example, 14 boundaries, today day 10 and
                ' birth day 20 give 13, and Mod 12 leaves 1. A birth day of 31 is never reached in
                ' a 30-day month.
                intTmp = DateAndTime.DateDiff(DateInterval.Month, dt生年月日, dtToday)
                If CInt(dtToday.ToString("dd")) < CInt(dt生年月日.ToString("dd")) Then
                    intTmp = intTmp - 1
                End If
                intTmp = intTmp Mod 12
                rtn = intTmp.ToString
        End Select
        ' Ver2.5(No.1188) End

        Return rtn

    End Function

    '=============================================================================
    '  消費税計算
    '   Para : 計算日付
    '        : 計算対象金額
    '        : 税込区分
    '-------------------------------------------------------------------------------
    '   作成
    '-------------------------------------------------------------------------------
    '   変更 税込区分・端数処理追加 
    '=============================================================================
    Public Function Calc_消費税(ByVal int計算日 As Integer, _
                              ByVal dbl金額 As Double, _
                              Optional ByVal int税込区分 As 税込区分 = 税込区分.内消費税, _
                              Optional ByVal int端数処理 As 端数処理 = 端数処理.切捨) _
                              As Integer


        Dim rtWk As Double
        Dim rtnAmount As Integer

        ' The rate is looked up on every call. int計算日 is compared directly with 消費税改定日, so it must
        ' use that column's numeric form.
        Dim tax As Double = Get_税率(int計算日)

        If dbl金額 <> 0 Then

            ' A 税込区分 outside the two cases leaves rtWk at 0, so the tax returned is 0.
            Select Case int税込区分
                Case 税込区分.外消費税
                    '外消費税
                    rtWk = dbl金額 * tax
                ' Extracts the tax already inside a gross amount. For example, 1100 at rate 0.1
                ' gives 100 once Calc_端数処理 has rounded it.
                Case 税込区分.内消費税
                    '内消費税
                    rtWk = dbl金額 * tax / (1 + tax)
            End Select

        Else

            rtWk = 0

        End If

        rtWk = Calc_端数処理(rtWk, int端数処理)

        ' rtWk is already whole, so CInt only converts it; a value outside the Integer range
        ' throws OverflowException.
        rtnAmount = CInt(rtWk)

        Return rtnAmount

    End Function

    '============================================================================= 
    '  端数処理
    '   Para : 端数処理区分
    '-------------------------------------------------------------------------------
    '   作成
    '-------------------------------------------------------------------------------
    Public Function Calc_端数処理(ByVal dbl数値 As Double, ByVal int端数処理 As 端数処理) As Double

        Dim rtWk As Double

        ' 1100 * 0.1 / 1.1 is 99.99999999999999 in doubles: drop such binary noise before rounding.
        dbl数値 = Math.Round(dbl数値, 10)

        ' The negative branch mirrors this one so rounding is symmetric around zero: 切捨 goes
        ' toward zero, 切上 away from zero, and 四捨五入 rounds halves away from zero.
        If dbl数値 >= 0 Then

            Select Case int端数処理
                Case 端数処理.切捨
                    ' 切捨
                    rtWk = Fix(dbl数値)
                Case 端数処理.切上
                    '切上
                    rtWk = Math.Ceiling(dbl数値)
                ' Adding 0.5 before Fix rounds halves up: 2.4 gives 2 and 2.5 gives 3.
                Case Else
                    '四捨五入
                    rtWk = Fix(dbl数値 + 0.5)
            End Select

        Else

            Select Case int端数処理
                Case 端数処理.切捨
                    ' 切捨
                    rtWk = Fix(dbl数値)
                Case 端数処理.切上
                    '切上
                    rtWk = Math.Floor(dbl数値)
                Case Else
                    '四捨五入
                    rtWk = Fix(dbl数値 - 0.5)
            End Select

        End If

        Return rtWk

    End Function

    '-----------------------------------------------------------------------------
    '  消費税取得
    '   Para : 計算日付
    '-------------------------------------------------------------------------------
    '   作成 
    '-------------------------------------------------------------------------------
    Private Function Get_税率(ByVal lng計算日 As Long) As Double

        Dim strSQL As String = ""
        Dim dblRet As Double

        Dim cm As SqlCommand
        Dim cn As SqlConnection
        Dim dr As SqlDataReader

        ' A blank connection string yields a rate of 0 after the message, so Calc_消費税 then returns
        ' 0 tax.
        If m_Local.strConnectionString.trim = "" Then
            MsgBox("DBへの接続文字列エラーです", MsgBoxStyle.Critical, "Class_ICF:Get_税率()")
            Return 0
        End If

        '▼VerUP(2016/04/08)
        strSQL &= " SELECT TOP 1 税No1"
        '▲VerUP(2016/04/08)
        strSQL &= " FROM "
        strSQL &= " M_90_消費税"
        strSQL &= " WHERE"
        ' With TOP 1 and ORDER BY 消費税改定日 DESC, the row chosen is the latest revision on or before
        ' the calculation date.
        strSQL &= " 消費税改定日<=" & lng計算日
        strSQL &= " ORDER BY 消費税改定日 DESC"

        cn = New SqlConnection(m_Local.strConnectionString)
        cm = New SqlCommand(strSQL, cn)
        ' Open sits outside the Try, so a connection failure is thrown to the caller, through
        ' Calc_消費税, with no message box.
        cn.Open()

        Try
            dr = cm.ExecuteReader()
            If dr.Read() Then
                ' 税No1 holds a percentage, so a stored 10 becomes 0.1.
                dblRet = dr("税No1") / 100
            Else
                ' If no revision is on or before the date, the rate is 0 after an information
                ' message.
                MsgBox("税率が見つかりません[計算日=" & lng計算日, MsgBoxStyle.Information, "エラー")
                dblRet = 0
            End If

            dr.Close()
            cm.Dispose()
        Finally
            ' Closing the connection also releases a reader left open by an error.
            cn.Close()
            cn.Dispose()
        End Try

        Return dblRet

    End Function

End Class
