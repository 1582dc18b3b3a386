' Stand-in for Microsoft Enterprise Library Data (Database, DatabaseFactory and
' Oracle.OracleDatabase), which no registry serves. Only the members the program calls. Each
' command runs through the Oracle client stand-in: without a transaction it opens and closes
' its own connection; with one, it runs on that transaction's connection.
Imports System.Configuration
Imports System.Data
Imports System.Data.OracleClient
Imports Npgsql

Namespace Microsoft.Practices.EnterpriseLibrary.Data

    Public MustInherit Class Database
        Private ReadOnly sConexion As String

        Protected Sub New(ByVal connectionString As String)
            sConexion = connectionString
        End Sub

        Public Function CreateConnection() As OracleConnection
            Return New OracleConnection(sConexion)
        End Function

        Public Function GetStoredProcCommand(ByVal storedProcedureName As String) As OracleCommand
            Return New OracleCommand(storedProcedureName, CommandType.StoredProcedure)
        End Function

        Public Function GetSqlStringCommand(ByVal query As String) As OracleCommand
            Return New OracleCommand(query, CommandType.Text)
        End Function

        Public Sub AddInParameter(ByVal command As OracleCommand, ByVal name As String, ByVal dbType As DbType, ByVal value As Object)
            command.Add(name, dbType, value, ParameterDirection.Input)
        End Sub

        ''' <summary>
        ''' size is the output's size, as in Enterprise Library; PostgreSQL needs none.
        ''' </summary>
        Public Sub AddOutParameter(ByVal command As OracleCommand, ByVal name As String, ByVal dbType As DbType, ByVal size As Integer)
            command.Add(name, dbType, Nothing, ParameterDirection.Output)
        End Sub

        Public Function GetParameterValue(ByVal command As OracleCommand, ByVal name As String) As Object
            Return command.Parameters.Find(Function(p) p.ParameterName = name.ToLowerInvariant()).Value
        End Function

        Public Function ExecuteNonQuery(ByVal command As OracleCommand) As Integer
            Dim cn As OracleConnection = CreateConnection()
            cn.Open()
            Try
                Return Ejecutar(command, cn.Inner, Nothing, Function(c) c.ExecuteNonQuery())
            Finally
                cn.Close()
            End Try
        End Function

        Public Function ExecuteNonQuery(ByVal command As OracleCommand, ByVal transaction As OracleTransaction) As Integer
            Return Ejecutar(command, transaction.Inner.Connection, transaction.Inner, Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteDataSet(ByVal command As OracleCommand) As DataSet
            Dim cn As OracleConnection = CreateConnection()
            cn.Open()
            Try
                Return Ejecutar(command, cn.Inner, Nothing, Function(c)
                                                                 Dim ds As New DataSet
                                                                 Call New NpgsqlDataAdapter(c).Fill(ds)
                                                                 Return ds
                                                             End Function)
            Finally
                cn.Close()
            End Try
        End Function

        Private Function Ejecutar(Of T)(ByVal command As OracleCommand, ByVal cn As NpgsqlConnection, ByVal tr As NpgsqlTransaction, ByVal accion As Func(Of NpgsqlCommand, T)) As T
            Using c As NpgsqlCommand = command.Build(cn, tr)
                Try
                    Return accion(c)
                Catch ex As PostgresException
                    Throw New OracleException(ex)
                Finally
                    c.Parameters.Clear()
                End Try
            End Using
        End Function
    End Class

    Public Class DatabaseFactory
        ''' <summary>
        ''' The database of the connection string of that name in the program's config file.
        ''' </summary>
        Public Shared Function CreateDatabase(ByVal name As String) As Database
            ' This stub always builds an OracleDatabase, whatever the connection string's
            ' providerName is. Enterprise Library picks the Database type from that provider name.
            Return New Oracle.OracleDatabase(ConfigurationManager.ConnectionStrings(name).ConnectionString)
        End Function
    End Class

End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.Data.Oracle

    Public Class OracleDatabase
        Inherits Database

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

End Namespace
