' Reads a table of Japanese era names, start dates and letter codes, and uses it to parse and
' format dates in eras newer than Heisei. It does this by routing those dates through Heisei on
' the .NET JapaneseCalendar. MasterEra queries the rows and stores them as four parallel lists in
' the calling page's view state, and GetEraInfo reads them back into the list that JapaneseCulture
' searches. JapaneseCulture keeps one current era in its fields, which each successful lookup
' replaces; that era's year offset from 1989 shifts dates between Heisei and the matched era. On
' load, the test page calls GetTableEra, then GetEraInfo, then writes each parsed sample to the
' response.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls.HtmlTableRow

Public Class clsTestGengou
    Inherits clsBasePage
    '----------------------------------------------------------------
    '元号
    '----------------------------------------------------------------
    Public CulJP As JapaneseCulture

    'AutoEventWireupで呼ばれる
    Private Sub Page_Load(sender As Object, e As EventArgs)
        ' With the calendar set to JapaneseCalendar, the format codes g and y produce the era name
        ' and era year, which the Heisei round trip in JapaneseCulture depends on.
        Dim wFormat As DateTimeFormatInfo = New CultureInfo("ja-JP").DateTimeFormat
        wFormat.Calendar = New JapaneseCalendar()
        CulJP = New JapaneseCulture(wFormat)
        CulJP.EraMaster = New MasterEra(Me)
        Dim wErrMsg As String = ""
        ' This call must come before GetEraInfo, which only reads back what it stored in view
        ' state; without it EraInfo is empty and no era prefix can match.
        CulJP.EraMaster.GetTableEra(wErrMsg)
        CulJP.EraInfo = CulJP.EraMaster.GetEraInfo()
        Call test()
    End Sub

    ''' <summary>
    ''' The samples span the Showa-Heisei boundary and dates in listed eras; which ones convert
    ''' depends on the names and start dates in the era table.
    ''' </summary>
    Public Sub test()
        Call testParseEra2019("昭和64年1月7日")
        Call testParseEra2019("平成1年1月8日")
        Call testParseEra2019("平成31年4月30日")
        Call testParseEra2019("壱新1年1月1日")
        Call testParseEra2019("壱新1年5月1日")
        Call testParseEra2019("壱新1年12月31日")
        Call testParseEra2019("壱新2年8月19日")
        Call testParseEra2019("壱新2年12月31日")
        Call testParseEra2019("壱新3年1月1日")
        Call testParseEra2019("弐新1年1月1日")
        Call testParseEra2019("弐新1年8月20日")
        Call testParseEra2019("弐新2年1月1日")
    End Sub

    ''' <summary>
    ''' A string whose prefix matches no era does not throw: ParseEra2019 returns DateTime.MinValue
    ''' and that date is printed. Only a parse failure after the Heisei substitution reaches the
    ''' catch.
    ''' </summary>
    Private Sub testParseEra2019(pStrDate As String)
        Try
            Dim wMyDate As DateTime = CulJP.ParseEra2019(pStrDate)
            DebugWriteLine(pStrDate & " " & wMyDate.ToLongDateString)
        Catch ex As Exception
            DebugWriteLine(pStrDate & " 変換不可")
        End Try
    End Sub

    Private Sub DebugWriteLine(pValue As String)
        ' The text is HTML-encoded because it echoes the input date strings.
        Response.Write(HttpUtility.HtmlEncode(pValue) & "<br />" & vbCrLf)
    End Sub

End Class

''' <summary>
''' The Era2019 fields hold the current era; IsEra2019Date and ChangeEra2019ToHeisei overwrite them
''' on a match, so each conversion depends on the last lookup.
''' </summary>
Public Class JapaneseCulture
    ''' <summary>
    ''' One row of the era table: Number from c_key, Japanese from c_data, FirstDate parsed from
    ''' c_sdata, Alphabetical from c_ssdata.
    ''' </summary>
    Public Structure stEraInfo
        '「明治」などの元号の数字
        Public Number As String
        '元号の日本文字
        Public Japanese As String
        '元号の初年度日付
        Public FirstDate As DateTime
        'アルファベット表記
        Public Alphabetical As String
    End Structure
    '----------------------------------------------------------------
    '元号マスター
    '----------------------------------------------------------------
    Public EraMaster As MasterEra

    Public EraInfo As List(Of stEraInfo)

    ''' <summary>
    ''' These defaults apply only until setEraValues copies a matched entry over them.
    ''' </summary>
    Private Era2019Japanese As String = "検証"
    Private Era2019Alphabetical As String = "K"
    Private Era2019Number As String = "5"
    Private Era2019FirstYear As Integer = 2019
    Private Era2019FirstMonth As Integer = 5
    Private Era2019FirstDay As Integer = 1
    '平成は1989年がスタートなので、その差分をとる
    Private Era2019YearsFromPrevious As Integer = Era2019FirstYear - HeiseiFirstYear

    ''' <summary>
    ''' Heisei year 1 is 1989, so an era starting in 2019 gets an offset of 30, and Heisei 2 plus 30
    ''' years lands in that era's year 2.
    ''' </summary>
    Private Const HeiseiFirstYear As Integer = 1989
    Private myFormatJP As DateTimeFormatInfo

    Public Const REPLACE_JP_FIRSTYEAR_TEXT As String = "元年"
    Public Const REPLACE_JP_FIRSTYEAR_NUMBER As String = "1年"
    Private Const REPLACE_JP_FIRSTYEAR_FOOTER As Char = "年"c

    ''' <summary>
    ''' Matches 1年 or 01年 with optional leading spaces kept in group emp. convertJPText prefixes the
    ''' era name, so only that era's year one becomes 元年.
    ''' </summary>
    Private Const REPLACE_JP_FIRSTYEAR_REGEX_OLD As String = "(?<emp>\s*)(0?)1年"
    Private Const REPLACE_JP_FIRSTYEAR_REGEX_NEW As String = "${emp}元年"

    Public Sub New(formatInfo As DateTimeFormatInfo)
        myFormatJP = formatInfo
    End Sub

    ''' <summary>
    ''' Returns the text unchanged unless the flag is set and the text contains 1年; otherwise it
    ''' builds an era-anchored pattern and rewrites year one as 元年. Any exception while building the
    ''' pattern also leaves the text unchanged.
    ''' </summary>
    Private Function convertJPText(ByRef strValue As String, ByRef datValue As DateTime, ByRef useFirstYearText As Boolean) As String
        If (useFirstYearText = False) Then
            Return strValue
        End If

        If (String.IsNullOrEmpty(strValue) = True) Then
            Return strValue
        End If

        If (strValue.IndexOf(REPLACE_JP_FIRSTYEAR_NUMBER) < 0) Then
            Return strValue
        End If

        Dim regex_old As String = Nothing
        Dim regex_new As String = Nothing
        Try
            ' When the calendar year is 1, gy yields the era name followed by 1. For a listed era
            ' the table's name replaces it, and the trailing 1 is then cut to leave the bare name.
            If (1 = myFormatJP.Calendar.GetYear(datValue)) Then
                Dim wGengou As String = datValue.ToString("gy", myFormatJP)
                If IsEra2019Date(datValue) Then
                    wGengou = Era2019Japanese & "1"
                End If
                If (wGengou.LastIndexOf("1"c) = wGengou.Length - 1) Then
                    wGengou = wGengou.Substring(0, wGengou.Length - 1)
                    regex_old = wGengou & REPLACE_JP_FIRSTYEAR_REGEX_OLD
                    regex_new = wGengou & REPLACE_JP_FIRSTYEAR_REGEX_NEW
                End If
            ElseIf IsEra2019Date(datValue) Then
                ' A date in a listed era whose calendar year is not 1 still gets the pattern, but
                ' it only matches if the text itself shows year 1; for example, 11年 fails because
                ' 年 must follow the first 1.
                Dim wGengou As String = Era2019Japanese & "1"
                wGengou = wGengou.Substring(0, wGengou.Length - 1)
                regex_old = wGengou & REPLACE_JP_FIRSTYEAR_REGEX_OLD
                regex_new = wGengou & REPLACE_JP_FIRSTYEAR_REGEX_NEW
            End If
        Catch ex As Exception
            regex_old = Nothing
            regex_new = Nothing
        End Try

        If (String.IsNullOrEmpty(regex_new) = False) Then
            Return System.Text.RegularExpressions.Regex.Replace(strValue, regex_old, regex_new)
        End If

        Return strValue
    End Function

    '2019年への元号変換日付先の日付？
    Private Function IsEra2019Date(wDate As DateTime) As Boolean
        ' Picks the first entry, in list order, whose FirstDate is on or before the date,
        ' comparing year, month and day; the empty first branch falls through to a match. With a
        ' start of 2019-05-01, the date 2019-04-30 is skipped because its month is earlier. The
        ' date 2019-05-01 matches because day 1 is not below 1.
        Dim result As Boolean = False
        For iCounter As Integer = 0 To EraInfo.Count - 1
            Dim wEra As stEraInfo = EraInfo(iCounter)
            Dim wFirstDate As DateTime = wEra.FirstDate
            If wDate.Year > wFirstDate.Year OrElse (wDate.Year = wFirstDate.Year AndAlso wDate.Month > wFirstDate.Month) Then
            ElseIf wDate.Year <> wFirstDate.Year OrElse wDate.Month <> wFirstDate.Month OrElse wDate.Day < wFirstDate.Day Then
                Continue For
            End If
            '元号を見つけた
            result = True
            setEraValues(EraInfo(iCounter))
            Exit For
        Next
        Return result
    End Function

    '指定した元号に切り替え
    Private Sub setEraValues(ByVal pEraInfo As stEraInfo)
        ' Overwrites every current-era field, including the year offset, so later conversions use
        ' this entry.
        Era2019Japanese = pEraInfo.Japanese
        Era2019Alphabetical = pEraInfo.Alphabetical
        Era2019Number = pEraInfo.Number
        '指定した元号の最初の年月日
        Era2019FirstYear = pEraInfo.FirstDate.Year
        Era2019FirstMonth = pEraInfo.FirstDate.Month
        Era2019FirstDay = pEraInfo.FirstDate.Day

        '平成は1989年がスタートなので、その差分をとる
        Era2019YearsFromPrevious = pEraInfo.FirstDate.Year - HeiseiFirstYear
    End Sub

    '2019年への元号変換先の日付文字列？
    Private Function replaceEraNameHeiseiToEra2019(wWareki As String) As String
        ' Order matters: the full name 平成 is replaced first, then the single character 平 for
        ' abbreviated formats, then the letters H and h anywhere in the text.
        wWareki = wWareki.Replace("平成", Era2019Japanese)
        wWareki = wWareki.Replace("平", Era2019Japanese.Chars(0))
        wWareki = wWareki.Replace("H", Era2019Alphabetical.ToUpper())
        wWareki = wWareki.Replace("h", Era2019Alphabetical.ToLower())
        Return wWareki
    End Function

    '2019年への元号変換先の日付に含まれる元号を平成に置き換える
    Private Function ChangeEra2019ToHeisei(strDate As String) As String
        ' For each entry in list order, tests whether the text starts with the full name, its
        ' first character, the upper- or lower-case letter code, or the number, and swaps that
        ' prefix for 平成. The first match sets the current era and ends the loop; with no match the
        ' result stays empty.
        Dim wEraName As String = String.Empty
        Dim wHeisei As String = String.Empty
        For iCounter As Integer = 0 To EraInfo.Count - 1
            Dim wMatch As Boolean = True
            Dim wEraInfo As stEraInfo = EraInfo(iCounter)
            wEraName = wEraInfo.Japanese
            If isEra2019Name(strDate, wEraName, wHeisei) Then
            ElseIf isEra2019Name(strDate, wEraName.Chars(0), wHeisei) Then
            Else
                wEraName = wEraInfo.Alphabetical.ToUpper
                If isEra2019Name(strDate, wEraName, wHeisei) Then
                ElseIf isEra2019Name(strDate, wEraName.ToLower, wHeisei) Then
                Else
                    wEraName = wEraInfo.Number
                    If isEra2019Name(strDate, wEraName, wHeisei) Then
                    Else
                        wMatch = False
                    End If
                End If
            End If
            If wMatch Then
                setEraValues(EraInfo(iCounter))
                Exit For
            End If
        Next
        Return wHeisei
    End Function

    Private Function isEra2019Name(strDate As String, strEra As String, ByRef strHeisei As String) As Boolean
        Dim result As Boolean = False
        ' For example, X2年8月19日 with era X gives 平成2年8月19日.
        If strDate.StartsWith(strEra) Then
            strHeisei = "平成" & strDate.Substring(strEra.Length)
            result = True
        End If
        Return result
    End Function

    '元号を文字列の置き換え
    Public Function ReplaceEra2019NameJpToAlpha(strWareki As String) As String
        '元号に置き換え
        For iCounter As Integer = 0 To EraInfo.Count - 1
            ' Only the first listed era whose name appears is replaced, and the current-era fields
            ' are left as they were.
            If strWareki.IndexOf(EraInfo(iCounter).Japanese) >= 0 Then
                strWareki = strWareki.Replace(EraInfo(iCounter).Japanese, EraInfo(iCounter).Alphabetical)
                Exit For
            End If
        Next

        Return strWareki
    End Function

    Public Function ParseEra2019(strDate As String) As DateTime
        ' This call must come before AddYears because it sets Era2019YearsFromPrevious for the
        ' matched era. An empty result means no prefix matched, and it is reported as MinValue
        ' rather than an error.
        Dim heiseiDate As String = ChangeEra2019ToHeisei(strDate)
        If (heiseiDate = "") Then
            Return DateTime.MinValue
        End If
        Try
            ' Narrow turns full-width digits and letters into half-width ones before parsing. With
            ' an era starting in 2019, 平成2年8月19日 parses to 1990-08-19, and adding 30 years gives
            ' 2020-08-19. Parse errors reach the caller.
            Dim parseDate As DateTime = DateTime.Parse(StrConv(heiseiDate, VbStrConv.Narrow), myFormatJP)
            Return parseDate.AddYears(Era2019YearsFromPrevious)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Follows the same path as ParseEra2019 without exceptions; datDate is left unchanged when no
    ''' prefix matches or parsing fails.
    ''' </summary>
    Public Function TryParseEra2019(strDate As String, ByRef datDate As DateTime) As Boolean
        Dim heiseiDate As String = ChangeEra2019ToHeisei(strDate)
        Dim result As Boolean = False
        If (heiseiDate <> "") Then
            Dim parseDate As DateTime
            result = DateTime.TryParse(StrConv(heiseiDate, VbStrConv.Narrow), myFormatJP, DateTimeStyles.None, parseDate)
            If result Then
                datDate = parseDate.AddYears(Era2019YearsFromPrevious)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' A date in a listed era is shifted back into Heisei, formatted, and its Heisei names are
    ''' swapped for the matched era. For example, 2020-08-19 in an era starting in 2019 becomes
    ''' 1990-08-19, which formats as Heisei 2. Other dates use the calendar's own era.
    ''' </summary>
    Public Function ToJpEra2019(wDate As DateTime, strFormat As String) As String
        Dim strDate As String = Nothing
        If IsEra2019Date(wDate) Then
            strDate = wDate.AddYears(Era2019YearsFromPrevious * -1).ToString(strFormat, myFormatJP)

            strDate = replaceEraNameHeiseiToEra2019(strDate)

        Else
            strDate = wDate.ToString(strFormat, myFormatJP)
        End If
        strDate = convertJPText(strDate, wDate, True)

        Return strDate
    End Function


End Class

''' <summary>
''' Loads rows through the inherited database helpers but keeps them in the caller page's view
''' state, so GetEraInfo only sees data that GetTableEra stored on that same page.
''' </summary>
Public Class MasterEra
    Inherits clsBasePage

    '日付開始日以降
    Private Structure stEraMaster
        Public Number As ArrayList
        Public Japanese As ArrayList
        Public FirstDate As ArrayList
        Public Alphabetical As ArrayList
    End Structure

    Private mCallerPage As clsBasePage
    Public Sub New(callerPage As clsBasePage)
        mCallerPage = callerPage
    End Sub

    '元号マスター
    Public Sub GetTableEra(ByRef pErrMsg As String)

        ' Four parallel lists with one item per row in query order, so index i in each list
        ' describes the same era.
        Dim wEraMaster As stEraMaster
        wEraMaster.Number = New ArrayList()
        wEraMaster.Japanese = New ArrayList()
        wEraMaster.FirstDate = New ArrayList()
        wEraMaster.Alphabetical = New ArrayList()

        Dim sec As SqlConnection = CreateConnection()
        ''DBに接続する
        Dim wStrErr As String
        wStrErr = OpenConnection(sec)
        Dim strSelect As String
        Dim dt As DataTable
        strSelect = String.Concat("SELECT * FROM SENCOM")
        ' c_key is compared and sorted as text, highest first; this order decides which entry wins
        ' in JapaneseCulture's first-match loops.
        strSelect += " WHERE c_hd = '50' AND c_id = '38' AND c_key > '4'" '元号マスター
        strSelect += " ORDER BY c_key DESC;"
        dt = GetTable(strSelect, sec, pErrMsg)
        ' On a query error the lists stay empty but are still saved, so GetEraInfo returns an
        ' empty list.
        If pErrMsg.Length = 0 Then
            For iRow As Integer = 0 To dt.Rows.Count - 1
                wEraMaster.Number.Add(dt.Rows(iRow).Item("c_key").ToString)
                wEraMaster.Japanese.Add(dt.Rows(iRow).Item("c_data").ToString)
                wEraMaster.FirstDate.Add(dt.Rows(iRow).Item("c_sdata").ToString)
                wEraMaster.Alphabetical.Add(dt.Rows(iRow).Item("c_ssdata").ToString)
            Next
        End If
        Call saveEraMaster(wEraMaster)

        If Not dt Is Nothing Then
            dt.Dispose()
            dt = Nothing
        End If

        ' ''DBから切断
        CloseConnection(sec)
        sec = Nothing
    End Sub

    Public Function GetEraInfo() As List(Of JapaneseCulture.stEraInfo)

        Dim wEraMaster As New stEraMaster
        Call restoreEraMaster(wEraMaster)

        Dim wReturn As New List(Of JapaneseCulture.stEraInfo)
        ' Nothing means no lists were stored in this page's view state, and an empty list is
        ' returned.
        If Not wEraMaster.Number Is Nothing Then
            For iRow As Integer = 0 To wEraMaster.Number.Count - 1
                Dim wEraInfo As New JapaneseCulture.stEraInfo
                wEraInfo.Number = wEraMaster.Number(iRow).ToString
                wEraInfo.Japanese = wEraMaster.Japanese(iRow).ToString
                ' If the date text does not parse, FirstDate stays DateTime.MinValue, which
                ' IsEra2019Date treats as on or before every date.
                DateTime.TryParse(wEraMaster.FirstDate(iRow).ToString, wEraInfo.FirstDate)
                wEraInfo.Alphabetical = wEraMaster.Alphabetical(iRow).ToString
                wReturn.Add(wEraInfo)
            Next
        End If
        Return wReturn
    End Function

    ''' <summary>
    ''' restoreEraMaster must read the same four keys used here.
    ''' </summary>
    Private Sub saveEraMaster(ByRef EraMaster As stEraMaster)
        mCallerPage.ViewStateAdd(NAME_MASTER_ERA_Number, EraMaster.Number)
        mCallerPage.ViewStateAdd(NAME_MASTER_ERA_Japanese, EraMaster.Japanese)
        mCallerPage.ViewStateAdd(NAME_MASTER_ERA_FirstDate, EraMaster.FirstDate)
        mCallerPage.ViewStateAdd(NAME_MASTER_ERA_Alphabetical, EraMaster.Alphabetical)
    End Sub
    Private Sub restoreEraMaster(ByRef EraMaster As stEraMaster)
        EraMaster.Number = mCallerPage.ViewStateGetArrayList(NAME_MASTER_ERA_Number)
        EraMaster.Japanese = mCallerPage.ViewStateGetArrayList(NAME_MASTER_ERA_Japanese)
        EraMaster.FirstDate = mCallerPage.ViewStateGetArrayList(NAME_MASTER_ERA_FirstDate)
        EraMaster.Alphabetical = mCallerPage.ViewStateGetArrayList(NAME_MASTER_ERA_Alphabetical)
    End Sub

End Class
