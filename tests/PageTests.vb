Imports System.Net
Imports System.Text.RegularExpressions

'serve.sh testが起動したnginx経由で画面を開く
Public Class PageTests
    <Fact>
    Public Sub TestGengouPage_ShowsEachStringOnceWithItsDate()
        Dim wClient As New WebClient With {.Encoding = Text.Encoding.UTF8}
        Dim wHtml As String = wClient.DownloadString("http://127.0.0.1:8080/TestGengou.aspx")
        Assert.Contains("壱新1年5月1日 2019年5月1日<br />", wHtml)
        Assert.Contains("弐新1年8月20日 2020年8月20日<br />", wHtml)
        ' A string whose era is not in the master shows the date 0001年1月1日, which is
        ' DateTime.MinValue.
        Assert.Contains("昭和64年1月7日 0001年1月1日<br />", wHtml)
        For Each wText As String In {"昭和64年1月7日", "平成1年1月8日", "平成31年4月30日", "壱新1年1月1日", "壱新1年5月1日", "壱新1年12月31日",
                                     "壱新2年8月19日", "壱新2年12月31日", "壱新3年1月1日", "弐新1年1月1日", "弐新1年8月20日", "弐新2年1月1日"}
            ' Anchoring at a line start and requiring the trailing space makes each string count
            ' only as the leading text of its own line, and Single demands exactly one such line.
            Assert.Single(Regex.Matches(wHtml, "^" & wText & " ", RegexOptions.Multiline))
        Next
    End Sub
End Class
