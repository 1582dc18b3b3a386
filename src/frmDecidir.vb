''' <summary>
''' Dialog that shows a claim's identifying values and lets the user pick one of three options with
''' radio buttons, storing the pick in i_opcion for the caller to read once the dialog closes; init
''' fills the labels and text boxes before showing, and Load starts on option 1.
''' </summary>
Public Class frmDecidir
    ''' <summary>
    ''' Holds 1, 2 or 3; each handler writes its number whenever its button's checked state changes,
    ''' unchecking included.
    ''' </summary>
    Public i_opcion As Int16
    Private Sub btnAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAceptar.Click
        Me.Close()
    End Sub

    Private Sub rb1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb1.CheckedChanged
        i_opcion = 1
        ' Option 1 enables only GroupBox1, option 2 only GroupBox2, option 3 neither.
        GroupBox1.Enabled = rb1.Checked
        GroupBox2.Enabled = Not rb1.Checked
    End Sub

    Private Sub rb2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb2.CheckedChanged
        i_opcion = 2
        GroupBox1.Enabled = Not rb2.Checked
        GroupBox2.Enabled = rb2.Checked
    End Sub

    Private Sub rb3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb3.CheckedChanged
        i_opcion = 3
        GroupBox1.Enabled = Not rb3.Checked
        GroupBox2.Enabled = Not rb3.Checked
    End Sub
    Public Sub init(ByVal s_ruc As String, ByVal s_sede As String, ByVal s_tipo_doc As String, ByVal s_nro_doc As String, ByVal s_corr_presta As String, ByVal s_nro_siniestro As String, ByVal s_cod_ramo_sp As String, ByVal s_seccion_sp As String, ByVal s_lote As String, ByVal s_clinica As String)
        Me.lblRUC.Text = s_ruc
        Me.lblSEDE.Text = s_sede
        Me.lblTipoDoc.Text = s_tipo_doc
        Me.lblNroDoc.Text = s_nro_doc
        Me.lblCorrPres.Text = s_corr_presta
        Me.txtSiniestro1.Text = s_nro_siniestro
        Me.txtRamo1.Text = s_cod_ramo_sp
        Me.txtSeccion1.Text = s_seccion_sp
        ' Second ramo and section are read from frmLotesPendientes's default instance, so those
        ' boxes must be filled first.
        Me.txtRamo2.Text = My.Forms.frmLotesPendientes.txtCodRamo.Text
        Me.txtSeccion2.Text = My.Forms.frmLotesPendientes.txtSeccion.Text
        Me.lblLote.Text = s_lote
        Me.lblClinica.Text = s_clinica
    End Sub

    Private Sub frmDecidir_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        rb1.Checked = True
        ' Set explicitly because no CheckedChanged fires if rb1 was already checked.
        i_opcion = 1
    End Sub
End Class
