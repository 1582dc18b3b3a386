' Stand-in for System.Data.OracleClient (no Oracle server or native client can be had here).
' Only what the program uses: OracleConnection, OracleTransaction, OracleCommand and
' OracleException. The work is handed on to Npgsql against PostgreSQL: a stored procedure
' becomes a PostgreSQL function of the same name, called with named arguments, whose OUT
' parameters fill the command's output parameters.
Imports System.Collections.Generic
Imports System.Data
Imports Npgsql
Imports NpgsqlTypes

Namespace System.Data.OracleClient

    Public Class OracleConnection
        Friend Inner As NpgsqlConnection

        Friend Sub New(ByVal connectionString As String)
            Inner = New NpgsqlConnection(connectionString)
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Try
                Inner.Open()
            Catch ex As NpgsqlException
                Throw New OracleException(ex)
            End Try
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function BeginTransaction() As OracleTransaction
            Return New OracleTransaction(Inner.BeginTransaction())
        End Function
    End Class

    Public Class OracleTransaction
        Implements IDisposable
        Friend Inner As NpgsqlTransaction

        Friend Sub New(ByVal tr As NpgsqlTransaction)
            Inner = tr
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' A stored-procedure call or an SQL text, with the parameters the Database adds to it.
    ''' </summary>
    Public Class OracleCommand
        Friend CommandText As String
        Friend CommandType As CommandType
        Friend Parameters As New List(Of NpgsqlParameter)

        Friend Sub New(ByVal text As String, ByVal type As CommandType)
            CommandText = text
            CommandType = type
        End Sub

        ''' <summary>
        ''' Oracle converts the values the program passes; here each one is turned into the .NET
        ''' type that matches its DbType. A date given as text (DD-MON-YYYY or dd/MM/yyyy) goes as
        ''' untyped text, so PostgreSQL reads it into the function's date parameter.
        ''' </summary>
        Friend Sub Add(ByVal name As String, ByVal type As DbType, ByVal value As Object, ByVal direction As ParameterDirection)
            Dim p As New NpgsqlParameter With {.ParameterName = name.ToLowerInvariant(), .Direction = direction}
            If direction = ParameterDirection.Output Then
                p.DbType = If(type = DbType.UInt32, DbType.Int64, type)
            ElseIf value Is Nothing OrElse IsDBNull(value) Then
                p.Value = DBNull.Value
                If type <> DbType.Date Then p.DbType = If(type = DbType.UInt32, DbType.Int64, type)
            Else
                Select Case type
                    Case DbType.String : p.NpgsqlDbType = NpgsqlDbType.Text : p.Value = CStr(value)
                    Case DbType.Int16 : p.NpgsqlDbType = NpgsqlDbType.Smallint : p.Value = CShort(value)
                    Case DbType.Int32 : p.NpgsqlDbType = NpgsqlDbType.Integer : p.Value = CInt(value)
                    Case DbType.Int64, DbType.UInt32 : p.NpgsqlDbType = NpgsqlDbType.Bigint : p.Value = CLng(value)
                    Case DbType.Double : p.NpgsqlDbType = NpgsqlDbType.Double : p.Value = CDbl(value)
                    Case DbType.Date
                        If TypeOf value Is String Then
                            p.NpgsqlDbType = NpgsqlDbType.Unknown : p.Value = value
                        Else
                            p.NpgsqlDbType = NpgsqlDbType.Date : p.Value = CDate(value)
                        End If
                    Case Else : p.DbType = type : p.Value = value
                End Select
            End If
            Parameters.Add(p)
        End Sub

        Friend Function Build(ByVal cn As NpgsqlConnection, ByVal tr As NpgsqlTransaction) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(CommandText, cn, tr)
            cmd.CommandType = CommandType
            For Each p As NpgsqlParameter In Parameters
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function
    End Class

    ''' <summary>
    ''' A database error, carrying the message of the PostgreSQL error behind it.
    ''' </summary>
    Public Class OracleException
        Inherits Exception

        Friend Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

End Namespace
