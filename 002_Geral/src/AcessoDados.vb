Imports System.Data.SqlClient
''' <summary>
''' Runs SQL on the SQL Server named by ConectionString. Each call opens and closes its own
''' connection. Parameters are optional: new SQL passes its values as SqlParameter (@name).
''' </summary>
Public Class AcessoDados

    Public Property ConectionString As String = String.Empty

    ''' <summary>
    ''' Returns the rows of the query. A failed query throws, and the caller decides.
    ''' </summary>
    Function DataTable_Get(ByVal sSql As String, ByVal ParamArray oParametros() As SqlParameter) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(ConectionString), cmd As New SqlCommand(sSql, cn)
            cmd.Parameters.AddRange(oParametros)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Runs one statement. False when the connection or the statement fails.
    ''' </summary>
    Function ExecutaSql(ByVal sSql As String, ByVal ParamArray oParametros() As SqlParameter) As Boolean
        Try
            Using cn As New SqlConnection(ConectionString), cmd As New SqlCommand(sSql, cn)
                cmd.Parameters.AddRange(oParametros)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs every statement in one transaction: all of them or none. False when any fails.
    ''' </summary>
    Function ExecutaSqlEmTransacao(ByVal lSql As List(Of String)) As Boolean
        Try
            Using cn As New SqlConnection(ConectionString)
                cn.Open()
                Using tr As SqlTransaction = cn.BeginTransaction()
                    Try
                        For Each sSql As String In lSql
                            Using cmd As New SqlCommand(sSql, cn, tr)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                        tr.Commit()
                    Catch ex As Exception
                        tr.Rollback()
                        Return False
                    End Try
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
