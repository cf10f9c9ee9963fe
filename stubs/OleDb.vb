'------------------------------------------------------------------------------------
' A stand-in for the Jet OLE DB provider, which Mono lacks, over SQLite (Mono.Data.Sqlite).
' It is compiled into the control only when the build is not on Windows; there the real
' provider serves. It holds only the members that AccessDatabase calls.
'------------------------------------------------------------------------------------
Imports System.Collections.Generic
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Public Property ConnectionString As String
        Friend Sqlite As SqliteConnection

        'Data Source= の SQLite ファイルを開く。ファイルが無ければ作らずに失敗する
        Public Sub Open()
            Dim given As New DbConnectionStringBuilder()
            Dim target As New SqliteConnectionStringBuilder()
            given.ConnectionString = ConnectionString
            target.DataSource = CStr(given("Data Source")).Replace("\", "/")
            target.FailIfMissing = True
            Sqlite = New SqliteConnection(target.ConnectionString)
            Try
                Sqlite.Open()
            Catch ex As SqliteException
                Throw New OleDbException(ex)
            End Try
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub
    End Class

    Friend Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public Property CommandType As CommandType
        Public ReadOnly Property Parameters As New List(Of OleDbParameter)
    End Class

    Friend Class OleDbParameter
        Public ReadOnly Value As Object

        Public Sub New(ByVal name As String, ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    Friend Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        'パラメタは ? の順に結び付け、結果の行を DataSet に加えた表に入れる
        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Dim parameter As OleDbParameter
            ' Unlike the OleDb adapter, which opens a closed connection by itself, this needs Open
            ' called first, since Sqlite stays Nothing until then; CommandType is never read, so
            ' the text always runs as plain SQL.
            Using command As New SqliteCommand(SelectCommand.CommandText, SelectCommand.Connection.Sqlite)
                For Each parameter In SelectCommand.Parameters
                    command.Parameters.AddWithValue(Nothing, parameter.Value)
                Next
                Try
                    Return New SqliteDataAdapter(command).Fill(dataSet)
                Catch ex As SqliteException
                    Throw New OleDbException(ex)
                End Try
            End Using
        End Function
    End Class

    Friend Class OleDbException
        Inherits Runtime.InteropServices.ExternalException

        Public Sub New(ByVal cause As SqliteException)
            MyBase.New(cause.Message, cause.HResult)
        End Sub
    End Class

End Namespace
