Imports System.Data.Common

Namespace Polst.BusinessLogic

    ''' <summary>
    ''' Runs SQL against the database of the "Polst" connection string, through the provider that
    ''' Web.config names. Values are bound as parameters @p0, @p1, … in the order given.
    ''' </summary>
    Friend Module Db

        Private Function Factory() As DbProviderFactory
            Return DbProviderFactories.GetFactory(ConfigurationManager.ConnectionStrings("Polst").ProviderName)
        End Function

        Private Function Command(ByVal sql As String, ByVal values() As Object) As DbCommand
            Dim cn As DbConnection = Factory().CreateConnection()
            cn.ConnectionString = ConfigurationManager.ConnectionStrings("Polst").ConnectionString
            Dim cmd As DbCommand = cn.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = "@p" & i
                ' Dates are stored as sortable text, as the sample data is.
                If TypeOf values(i) Is Date Then values(i) = CDate(values(i)).ToString("yyyy-MM-dd HH:mm:ss")
                p.Value = If(values(i), DBNull.Value)
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function

        Public Function Table(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim adapter As DbDataAdapter = Factory().CreateDataAdapter()
            adapter.SelectCommand = Command(sql, values)
            Dim dt As New DataTable()
            adapter.Fill(dt)
            adapter.SelectCommand.Connection.Dispose()
            Return dt
        End Function

        ''' <summary>Runs a statement and returns the first column of its first row, if any.</summary>
        Public Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using cmd As DbCommand = Command(sql, values), cn As DbConnection = cmd.Connection
                cn.Open()
                Return cmd.ExecuteScalar()
            End Using
        End Function

    End Module

End Namespace
