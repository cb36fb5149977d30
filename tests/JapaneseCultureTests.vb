Imports System.Globalization
Imports System.Threading

Public Class JapaneseCultureTests
    Private ReadOnly mCulture As JapaneseCulture

    '画面と同じ作り方：ja-JPの和暦書式、元号マスターの順（新しい元号が先）
    Public Sub New()
        ' xUnit builds the class anew for each test, so every test starts with the ja-JP thread
        ' culture even after another test has switched it.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("ja-JP")
        Dim wFormat As DateTimeFormatInfo = New CultureInfo("ja-JP").DateTimeFormat
        ' The format of a new CultureInfo is writable, and JapaneseCalendar is one of the
        ' calendars ja-JP accepts; a calendar outside that list would make this setter throw.
        wFormat.Calendar = New JapaneseCalendar()
        mCulture = New JapaneseCulture(wFormat)
        ' Era 5 begins on 2019-05-01 and era 6 on 2020-08-20, so 2020-08-19 falls in era 5's
        ' second year and 2020-08-20 in era 6's first year; the tests below check that boundary.
        mCulture.EraInfo = New List(Of JapaneseCulture.stEraInfo) From {
            Era("6", "弐新", "N", New DateTime(2020, 8, 20)),
            Era("5", "壱新", "I", New DateTime(2019, 5, 1))}
    End Sub

    Private Shared Function Era(pNumber As String, pJapanese As String, pAlpha As String, pFirst As DateTime) As JapaneseCulture.stEraInfo
        Return New JapaneseCulture.stEraInfo With {.Number = pNumber, .Japanese = pJapanese, .Alphabetical = pAlpha, .FirstDate = pFirst}
    End Function

    <Fact>
    Public Sub ParseEra2019_ReadsEachEraByName()
        Assert.Equal(New DateTime(2019, 5, 1), mCulture.ParseEra2019("壱新1年5月1日"))
        Assert.Equal(New DateTime(2020, 8, 20), mCulture.ParseEra2019("弐新1年8月20日"))
    End Sub

    <Fact>
    Public Sub TryParseEra2019_GivesTrueAndTheDate()
        Dim wDate As DateTime
        Assert.True(mCulture.TryParseEra2019("壱新2年8月19日", wDate))
        Assert.Equal(New DateTime(2020, 8, 19), wDate)
        'スレッドのカルチャーによらず、和暦の書式で読む
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Assert.True(mCulture.TryParseEra2019("弐新1年8月20日", wDate))
        Assert.Equal(New DateTime(2020, 8, 20), wDate)
    End Sub

    <Fact>
    Public Sub ToJpEra2019_WritesTheNewEraWithFirstYearText()
        ' Output writes year 1 as 元年, while the parsing tests read it as 1年.
        Assert.Equal("壱新元年5月1日", mCulture.ToJpEra2019(New DateTime(2019, 5, 1), "ggy年M月d日"))
    End Sub

    <Fact>
    Public Sub ReplaceEra2019NameJpToAlpha_ReplacesTheEraName()
        Assert.Equal("I1年5月1日", mCulture.ReplaceEra2019NameJpToAlpha("壱新1年5月1日"))
        ' An era name missing from EraInfo is left as it is.
        Assert.Equal("平成2年", mCulture.ReplaceEra2019NameJpToAlpha("平成2年"))
    End Sub

    <Fact>
    Public Sub Parse_AcceptsEveryPrefixAndFullWidthDigits()
        Dim wFirst As New DateTime(2019, 5, 1)
        Assert.Equal(wFirst, mCulture.ParseEra2019("壱1年5月1日"))
        Assert.Equal(wFirst, mCulture.ParseEra2019("I1年5月1日"))
        Assert.Equal(New DateTime(2020, 8, 19), mCulture.ParseEra2019("i2/8/19"))
        ' The era number can stand for the era: in 51年 the leading 5 picks era 5 and the rest is
        ' year 1.
        Assert.Equal(wFirst, mCulture.ParseEra2019("51年5月1日"))
        Assert.Equal(wFirst, mCulture.ParseEra2019("壱新１年５月１日"))
    End Sub

    <Fact>
    Public Sub Parse_UnknownEraGivesMinValueOrFalse()
        Dim wDate As DateTime
        ' An era absent from EraInfo gives MinValue rather than an exception, but a valid era with
        ' month 13 makes ParseEra2019 throw, as Parse_BadDateThrows checks.
        Assert.Equal(DateTime.MinValue, mCulture.ParseEra2019("昭和64年1月7日"))
        Assert.False(mCulture.TryParseEra2019("昭和64年1月7日", wDate))
        Assert.False(mCulture.TryParseEra2019("壱新1年13月1日", wDate))
    End Sub

    <Fact>
    Public Sub Parse_BadDateThrows()
        Assert.Throws(Of FormatException)(Function() mCulture.ParseEra2019("壱新1年13月1日"))
    End Sub

    <Fact>
    Public Sub ToJpEra2019_PicksTheEraAndItsYear()
        Assert.Equal("壱新2年8月19日", mCulture.ToJpEra2019(New DateTime(2020, 8, 19), "ggy年M月d日"))
        Assert.Equal("弐新元年8月20日", mCulture.ToJpEra2019(New DateTime(2020, 8, 20), "ggy年M月d日"))
        ' Dates before the first listed era keep the calendar's own era name, and year 1 of that
        ' era is written as 元年.
        Assert.Equal("平成31年4月30日", mCulture.ToJpEra2019(New DateTime(2019, 4, 30), "ggy年M月d日"))
        Assert.Equal("平成元年5月1日", mCulture.ToJpEra2019(New DateTime(1989, 5, 1), "ggy年M月d日"))
    End Sub
End Class
