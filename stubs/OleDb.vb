' Stand-in for the System.Data.OleDb members that eMailService calls, for the Jet provider where the
' OS is not Windows (Mono has no OleDb): the given SQL runs on the Data Source file with SQLite.
' A SQLite file carries no password, so "Jet OLEDB:Database Password" is not passed on.
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As SqliteConnection

        Public Sub New(connectionString As String)
            Dim settings As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Connection = New SqliteConnection("Mode=ReadWrite;Pooling=False;Data Source=" & CStr(settings("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly SelectCommand As String
        Private ReadOnly Connection As OleDbConnection

        Public Sub New(selectCommand As String, connection As OleDbConnection)
            Me.SelectCommand = selectCommand
            Me.Connection = connection
        End Sub

        Public Function Fill(dataSet As DataSet) As Integer
            Using command = Connection.Connection.CreateCommand()
                command.CommandText = SelectCommand
                Dim table As New DataTable("Table")
                Using reader = command.ExecuteReader()
                    table.Load(reader)
                End Using
                dataSet.Tables.Add(table)
                Return table.Rows.Count
            End Using
        End Function
    End Class
End Namespace
