Imports System.Configuration
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    ''' <summary>
    ''' Opens the database named by the "Inventory" connection string of Web.config and runs SQL on it.
    ''' </summary>
    Public Class CDBUtil

        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("Inventory").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Return List(sql, objCnn, Nothing)
        End Function

        ''' <summary>
        ''' Returns the rows that sql selects. values are bound to the @names that sql uses.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                             ByVal ParamArray values() As MySqlParameter) As DataTable
            Dim tbl As New DataTable
            Using adapter As New MySqlDataAdapter(NewCommand(sql, objCnn, objTrans, values))
                adapter.Fill(tbl)
            End Using
            Return tbl
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection) As Integer
            Return sqlExecute(sql, objCnn, Nothing)
        End Function

        ''' <summary>
        ''' Runs one or more statements and returns the rows they matched.
        ''' </summary>
        Public Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                   ByVal ParamArray values() As MySqlParameter) As Integer
            Using cmd As MySqlCommand = NewCommand(sql, objCnn, objTrans, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Function NewCommand(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                    ByVal values() As MySqlParameter) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, objCnn, objTrans)
            cmd.Parameters.AddRange(values)
            Return cmd
        End Function

    End Class
End Namespace
