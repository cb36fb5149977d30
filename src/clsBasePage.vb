Imports System.Configuration
Imports System.Data.SqlClient

Public Class clsBasePage
    Inherits System.Web.UI.Page

    'ViewStateのキー（元号マスター）
    Public Const NAME_MASTER_ERA_Number As String = "MASTER_ERA_Number"
    Public Const NAME_MASTER_ERA_Japanese As String = "MASTER_ERA_Japanese"
    Public Const NAME_MASTER_ERA_FirstDate As String = "MASTER_ERA_FirstDate"
    Public Const NAME_MASTER_ERA_Alphabetical As String = "MASTER_ERA_Alphabetical"

    'web.configの接続文字列で接続を作る
    Public Function CreateConnection() As SqlConnection
        ' The connection string is read from the web.config entry named DB on each call; the
        ' connection comes back still closed, and a missing entry makes this line throw.
        Return New SqlConnection(ConfigurationManager.ConnectionStrings("DB").ConnectionString)
    End Function

    'DBに接続する。エラー時はメッセージを返す
    Public Function OpenConnection(sec As SqlConnection) As String
        ' Failure is reported through the return value instead of an exception: an empty string
        ' means the connection is open, and anything else is the reason it failed.
        Try
            sec.Open()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function GetTable(strSelect As String, sec As SqlConnection, ByRef pErrMsg As String) As DataTable
        pErrMsg = ""
        Try
            Dim dt As New DataTable
            ' Fill opens a closed connection and closes it again, so callers need not call
            ' OpenConnection first; on any error the result is Nothing and pErrMsg holds the
            ' message.
            Using da As New SqlDataAdapter(strSelect, sec)
                da.Fill(dt)
            End Using
            Return dt
        Catch ex As Exception
            pErrMsg = ex.Message
            Return Nothing
        End Try
    End Function

    'DBから切断
    Public Sub CloseConnection(sec As SqlConnection)
        sec.Close()
    End Sub

    Public Sub ViewStateAdd(pName As String, pValue As Object)
        ViewState(pName) = pValue
    End Sub

    Public Function ViewStateGetArrayList(pName As String) As ArrayList
        ' A key that was never stored gives Nothing, and a value of another type makes CType
        ' throw.
        Return CType(ViewState(pName), ArrayList)
    End Function

End Class
