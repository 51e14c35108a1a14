Imports System.Configuration
Imports System.Data.Common

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Runs queries on the database that web.config's LabDb connection names, through the provider
    ''' that the connection's providerName registers.
    ''' </summary>
    Friend Module DataAccess

        ''' <summary>
        ''' Runs the query with its values bound in order as @p0, @p1, ... (Nothing as NULL) and
        ''' returns the rows.
        ''' </summary>
        Friend Function GetDataTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("LabDb")
            Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(setting.ProviderName)
            Using connection As DbConnection = factory.CreateConnection()
                connection.ConnectionString = setting.ConnectionString
                Using command As DbCommand = connection.CreateCommand()
                    command.CommandText = sql
                    For i As Integer = 0 To values.Length - 1
                        Dim parameter As DbParameter = command.CreateParameter()
                        parameter.ParameterName = "p" & i
                        parameter.Value = If(values(i), DBNull.Value)
                        command.Parameters.Add(parameter)
                    Next
                    Dim adapter As DbDataAdapter = factory.CreateDataAdapter()
                    adapter.SelectCommand = command
                    Dim table As New DataTable
                    adapter.Fill(table)
                    Return table
                End Using
            End Using
        End Function

    End Module

End Namespace
