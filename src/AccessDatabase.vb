'------------------------------------------------------------------------------------
'EzTools
'  AccessDatabase.vb
'   DataBaseに接続する
'------------------------------------------------------------------------------------
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports EzZipCode.EzZipCode
''' <summary>
''' Holds one OLE DB connection, one command and one adapter, and every query on an instance reuses
''' them. The command's text and parameters therefore carry over from one call until the next call
''' replaces or clears them.
''' </summary>
Friend Class AccessDatabase
    'AccessDatabase
    Private oCon As New OleDbConnection
    Private oCmd As New OleDbCommand
    Private oAdp As New OleDbDataAdapter

    ''' <summary>
    ''' Only builds and stores a Jet 4.0 connection string. The connection is opened per query in
    ''' ExecuteQuery, not here.
    ''' </summary>
    Public Sub New(ByVal strDB As String, ByVal strPWD As String)
        '-------------------------------------------------------------------------------
        'Parameter 
        '   strDB :DataBaseのフルパス
        '   strPWD:；passward
        '-------------------------------------------------------------------------------
        Dim strCon As String
        Try
            strCon = "Data Source=" & strDB & ";"
            strCon = strCon & "Mode=ReadWrite;"
            strCon = strCon & "Provider=Microsoft.Jet.OLEDB.4.0;"
            strCon = strCon & "USER ID=Admin;"
            strCon = strCon & "Password='';"

            ' The database password clause is added only for a non-empty strPWD. PostBack_SEL
            ' passes an empty one, so its string has no such clause.
            If strPWD <> "" Then
                strCon = strCon & "Jet OLEDB:Database Password=" & strPWD & ";"
            End If
            oCon.ConnectionString = strCon

        Catch ex As OleDbException
            Err.Raise(ex.ErrorCode, ex.Source, ex.ToString)
        End Try
    End Sub

    Public Function ExecuteQuery(ByVal strSQL As String) As DataTable
        Dim dst As DataSet
        dst = New DataSet
        Try
            ' The connection is opened on each call and closed in Finally, so it stays open only
            ' while Fill runs, including when Fill throws.
            oCon.Open()
            oCmd.Connection = oCon
            oCmd.CommandText = strSQL
            oCmd.CommandType = CommandType.Text
            oAdp.SelectCommand = oCmd
            oAdp.Fill(dst)
            ' Only the first table filled into the DataSet is returned. Any further result sets
            ' are dropped.
            ExecuteQuery = dst.Tables(0)
        Catch ex As OleDbException
            Err.Raise(ex.ErrorCode, ex.Source, ex.ToString)
        Finally
            oCon.Close()
        End Try
    End Function

    'パラメタ付きでSQLを実行する
    Public Function ExecuteQuery(ByVal strSQL As String, ByVal ParamArray values() As Object) As DataTable
        Dim value As Object
        Try
            ' The "?" markers are positional, so values bind in the order given. Clearing before
            ' and after the call keeps one call's values from reaching a later query on the shared
            ' oCmd, including a call to the parameterless overload.
            oCmd.Parameters.Clear()
            For Each value In values
                oCmd.Parameters.Add(New OleDbParameter("?", value))
            Next
            Return ExecuteQuery(strSQL)
        Finally
            oCmd.Parameters.Clear()
        End Try
    End Function

End Class
