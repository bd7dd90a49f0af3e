Imports System.Configuration
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        ' An open connection from the connection setting "POSConnection" of web.config.
        Public Function EstablishConnection() As MySqlConnection
            Dim cnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POSConnection").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        ' The rows of a query; the values are bound to @p0, @p1, ... in their order.
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim table As New DataTable
            Using adapter As New MySqlDataAdapter(Command(sql, cnn, values))
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ' Runs a statement with its values bound as in List; returns the number of rows it changed.
        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As Integer
            Return Command(sql, cnn, values).ExecuteNonQuery()
        End Function

        Private Function Command(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

    End Class

    Public Class FormatClass
        Public MaterialQtyFormat As String = ""
    End Class

    Public Class UtilityFunction

        ' Fills the number formats from the settings row of the property table.
        Public Sub FormatParam(ByVal formatObject As FormatClass, ByVal langID As Integer, ByVal cnn As MySqlConnection)
            Dim table As DataTable = New CDBUtil().List("SELECT MaterialQtyFormat FROM property", cnn)
            If table.Rows.Count > 0 Then formatObject.MaterialQtyFormat = table.Rows(0)("MaterialQtyFormat")
        End Sub

    End Class

End Namespace
