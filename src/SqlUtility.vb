Imports System.Data.SqlClient

''' <summary>
''' Connections to the SQL Server databases and the running of statements on them.
''' </summary>
Public Class SqlUtility

    Public Shared InterfaceDBConn As SqlConnection

    ''' <summary>
    ''' Returns a new connection that is not open yet.
    ''' </summary>
    Public Shared Function GetConnection(ByVal connectionString As String) As SqlConnection
        Return New SqlConnection(connectionString)
    End Function

    ''' <summary>
    ''' Opens the connection, runs the statement and closes the connection again. Errors
    ''' propagate to the caller.
    ''' </summary>
    Public Shared Sub ExecuteCommand(ByVal sql As String, ByVal conn As SqlConnection)
        conn.Open()
        Try
            Using command As New SqlCommand(sql, conn)
                command.ExecuteNonQuery()
            End Using
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the statements in order on one opening of the connection. Stops at the first
    ''' failure and returns False; returns True when all of them ran.
    ''' </summary>
    Public Shared Function ExecuteCommands(ByVal statements As List(Of String), ByVal conn As SqlConnection) As Boolean
        conn.Open()
        Try
            For Each sql As String In statements
                Using command As New SqlCommand(sql, conn)
                    command.ExecuteNonQuery()
                End Using
            Next
            Return True
        Catch ex As SqlException
            Return False
        Finally
            conn.Close()
        End Try
    End Function

End Class
