' Lets the user choose how to handle a batch whose RUC, sede, lote and clinic are shown in labels:
' either one option (1–3) for every row, or a per-row action typed into the grid's Column1. A
' caller fills the labels with init, then after the form closes reads the public fields b_todo_ok,
' b_accion_todos and i_opcion. Load resets to per-row mode with option 2 selected. Only Aceptar
' with passing validation sets b_todo_ok to True.
Imports Ionic.Utils.Zip

Imports System.IO.Path
Imports System.IO
Public Class frmDecidirPorLote
    ''' <summary>
    ''' True while chkAccion is checked, meaning one option applies to all rows.
    ''' </summary>
    Public b_accion_todos As Boolean
    Public i_opcion As Int16
    ''' <summary>
    ''' False after load or cancel; True only once validarDatos succeeds.
    ''' </summary>
    Public b_todo_ok As Boolean

    Public Sub init(ByVal s_ruc As String, ByVal s_sede As String, ByVal s_lote As String, ByVal s_clinica As String)
        lblRUC.Text = s_ruc
        lblSEDE.Text = s_sede
        lblLote.Text = s_lote
        lblClinica.Text = s_clinica

    End Sub

    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        b_todo_ok = False
        Me.Close()
    End Sub

    Private Sub chkAccion_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAccion.CheckedChanged
        b_accion_todos = chkAccion.Checked
        opt1.Enabled = chkAccion.Checked
        opt2.Enabled = chkAccion.Checked
        opt3.Enabled = chkAccion.Checked
    End Sub

    Private Sub frmDecidirPorLote_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        b_todo_ok = False
        opt2.Checked = True
        chkAccion.Checked = False
        ' Called directly because assigning False to an already unchecked box raises no event, yet
        ' the option buttons still need disabling.
        chkAccion_CheckedChanged(sender, e)
        i_opcion = 2
        b_accion_todos = False

        lblQx.Text = "Total Registros: " & Trim(DataGridView1.Rows.Count)

    End Sub

    Private Sub opt1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles opt1.CheckedChanged
        i_opcion = 1
    End Sub

    Private Sub opt2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles opt2.CheckedChanged
        i_opcion = 2
    End Sub

    Private Sub opt3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles opt3.CheckedChanged
        i_opcion = 3
    End Sub

    Private Sub btnAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAceptar.Click
        If validarDatos() = True Then
            b_todo_ok = True
            Me.Close()
        End If
    End Sub

    Private Function validarDatos() As Boolean

        ' The grid is checked only in per-row mode; with the box checked, any grid content passes.
        If chkAccion.Checked = False Then
            'validar vs el Grid

            For i As Integer = 0 To DataGridView1.Rows.Count - 1
                ' Nothing is tested first because the next test calls ToString, which would throw
                ' on Nothing. The message is 1-based: i = 0 reports row 1.
                If DataGridView1("Column1", i).Value Is Nothing Then
                    MsgBox("Debe indicar una acción a tomar en la file " & Trim(i + 1))
                    Return False
                End If
                If DataGridView1("Column1", i).Value.ToString.Trim = "" Then
                    MsgBox("Debe indicar una acción a tomar en la file " & Trim(i + 1))
                    Return False
                End If
            Next

        End If

        Return True
    End Function
End Class
