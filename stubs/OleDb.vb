' Stand-in for System.Data.OleDb as the program uses it to reach Informix (Mono does not implement
' OLE DB, and no Informix server can be had here). Only what InsertarDatos.sp_tedef_stro uses:
' OleDbConnection (ConnectionString, Open, Close) and OleDbDataAdapter(sql, connection) with
' SelectCommand.Parameters.AddWithValue and Fill. The work is handed on to Npgsql against
' PostgreSQL: "Data Source=database@host", "User ID" and "Password" become the Npgsql connection,
' and Informix's "execute procedure NAME (?, ...)" runs the PostgreSQL function NAME with the
' parameters in their order. Compiled into the program itself (see src/ValidadorTEDEF.vbproj), so
' that it takes precedence over System.Data's own OLE DB types.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Inner As NpgsqlConnection

        Public Sub Open()
            Dim entrada As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim fuente() As String = CStr(entrada("Data Source")).Split("@"c)
            Dim salida As New NpgsqlConnectionStringBuilder With {.Database = fuente(0), .Host = fuente(fuente.Length - 1)}
            If entrada.ContainsKey("User ID") Then salida.Username = CStr(entrada("User ID"))
            If entrada.ContainsKey("Password") Then salida.Password = CStr(entrada("Password"))
            Inner = New NpgsqlConnection(salida.ConnectionString)
            Inner.Open()
        End Sub

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public ReadOnly Parameters As New OleDbParameterCollection
    End Class

    ''' <summary>
    ''' OLE DB binds "?" by position, so only the order of the values matters, not their names.
    ''' </summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Valores As New List(Of Object)

        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            Valores.Add(value)
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly SelectCommand As New OleDbCommand
        Private ReadOnly sql As String
        Private ReadOnly connection As OleDbConnection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Me.sql = sql
            Me.connection = connection
        End Sub

        ''' <summary>
        ''' "execute procedure NAME (?, ?)" becomes "SELECT * FROM NAME($1, $2)". A value that is
        ''' text goes untyped, so PostgreSQL converts it to the type of the function's parameter,
        ''' as the OLE DB provider does for the procedure's.
        ''' </summary>
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim n As Integer = 0
            Dim texto As String = Regex.Replace(sql, "^\s*execute\s+procedure\s+(\w+)", "SELECT * FROM $1", RegexOptions.IgnoreCase)
            texto = Regex.Replace(texto, "\?", Function(m)
                                                   n += 1
                                                   Return "$" & n
                                               End Function)
            Dim cmd As New NpgsqlCommand(texto, connection.Inner)
            For Each valor As Object In SelectCommand.Parameters.Valores
                If TypeOf valor Is String Then
                    cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = valor})
                Else
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = valor})
                End If
            Next
            Return New NpgsqlDataAdapter(cmd).Fill(dataSet, srcTable)
        End Function
    End Class

End Namespace
