''' <summary>
''' Structure errors of one zip (a missing trama, or a trama not named after the zip). Each
''' EstructuraError adds a row to TError; setErrores reads IDERROR and DESCRIPCION from it.
''' </summary>
Public Class AdminErrores
    Private TError As New DataTable

    Public Function ListaErrores() As DataTable
        Try
            ' The same TError instance, so the rows of earlier structure errors stay in it.
            Return TError
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Sub EstructuraError(ByVal IDERROR As String, ByVal DESCRIPCION As String)
        Try
            If TError.Columns.Count = 0 Then
                TError.Columns.Add("IDERROR", GetType(System.String))
                TError.Columns.Add("DESCRIPCION", GetType(System.String))
            End If
            Dim drFila As DataRow = TError.NewRow()
            drFila.Item("IDERROR") = IDERROR
            drFila.Item("DESCRIPCION") = DESCRIPCION
            TError.Rows.Add(drFila)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
