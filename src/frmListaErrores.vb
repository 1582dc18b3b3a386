''' <summary>
''' Lists the validation errors of a lote. The user edits only sDato; Aceptar hands the rows, with
''' their iFila, iCampo and OBSERVACIONES, to the next validation as dtDatosCorregidos.
''' </summary>
Public Class frmListaErrores
    Public bCorrigioErrores As Boolean
    Public bCancelarCorreccion As Boolean
    Public dtDatosCorregidos As DataTable

    Private Sub DataGridView1_DataBindingComplete(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs) Handles DataGridView1.DataBindingComplete
        For Each oColumna As DataGridViewColumn In DataGridView1.Columns
            oColumna.ReadOnly = (oColumna.Name <> "sDato")
        Next
        lblQx.Text = "Total Errores: " & Trim(DataGridView1.Rows.Count)
    End Sub

    Private Sub btnAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAceptar.Click
        ' The edited row is committed to the table before it is copied.
        DataGridView1.EndEdit()
        Me.BindingContext(DataGridView1.DataSource).EndCurrentEdit()
        dtDatosCorregidos = CType(DataGridView1.DataSource, DataTable).Copy()
        bCorrigioErrores = True
        bCancelarCorreccion = False
        Me.Close()
    End Sub

    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        Me.Close()
    End Sub
End Class
