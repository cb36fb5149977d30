Imports System.Web.Hosting

'元号マスターの読み込みは、このフォルダーをASP.NETアプリとして（web.configの接続文字列で）動かし、
'serve.sh testが起動したSQL Serverの代役から読む
Public Class MasterEraTests
    ''' <summary>
    ''' The host runs in a new application domain rooted at the folder above the test binaries,
    ''' where web.config supplies the DB connection string; the type must be a MarshalByRefObject so
    ''' that calls reach it through a proxy.
    ''' </summary>
    Private ReadOnly mHosted As HostedMasterEra = CType(ApplicationHost.CreateApplicationHost(GetType(HostedMasterEra), "/", IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "/..")), HostedMasterEra)

    <Fact>
    Public Sub GetTableEra_ReadsTheEraMasterNewestFirst()
        ' The empty brackets mean GetTableEra left no error message.
        Assert.Equal("[] 6 弐新 N 2020/08/20, 5 壱新 I 2019/05/01", mHosted.ReadEraMaster())
    End Sub

    <Fact>
    Public Sub GetEraInfo_NothingStoredGivesEmptyList()
        ' A page outside any request has nothing in ViewState, and the test expects an empty list,
        ' not Nothing or an exception.
        Assert.Empty(New MasterEra(New clsBasePage()).GetEraInfo())
    End Sub

    <Fact>
    Public Sub GetTable_MissingTableGivesErrorMessage()
        Assert.Contains("no such table: NOSUCHTABLE", mHosted.GetTableError("SELECT * FROM NOSUCHTABLE"))
    End Sub
End Class

Public Class HostedMasterEra
    Inherits MarshalByRefObject

    Public Function ReadEraMaster() As String
        Dim wMaster As New MasterEra(New clsBasePage())
        Dim wErrMsg As String = Nothing
        wMaster.GetTableEra(wErrMsg)
        Dim wEras As New List(Of String)
        For Each wEra As JapaneseCulture.stEraInfo In wMaster.GetEraInfo()
            wEras.Add(String.Format("{0} {1} {2} {3:yyyy/MM/dd}", wEra.Number, wEra.Japanese, wEra.Alphabetical, wEra.FirstDate))
        Next
        Return "[" & wErrMsg & "] " & String.Join(", ", wEras)
    End Function

    Public Function GetTableError(strSelect As String) As String
        Dim wPage As New clsBasePage()
        Dim wConnection = wPage.CreateConnection()
        Dim wErrMsg As String = Nothing
        Dim wTable = wPage.GetTable(strSelect, wConnection, wErrMsg)
        wPage.CloseConnection(wConnection)
        ' A missing table means failure, so the error message is returned; any result, even one
        ' with no rows, gives the word rows.
        Return If(wTable Is Nothing, wErrMsg, "rows")
    End Function
End Class
