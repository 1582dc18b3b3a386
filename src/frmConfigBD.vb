Imports System.Configuration
''' <summary>
''' Shows the connections the program reads from its own .config (connection strings Oracle,
''' Oracle_2 and OracleVTime, app setting ConexionInformix) and saves them back on Guardar.
''' </summary>
Public Class frmConfigBD

    ''' <summary>
    ''' Load reads the program's .config file from disk rather than ConfigurationManager's cached
    ''' sections. The indexers give Nothing for a name the file lacks, so if any of the four entries
    ''' is missing, its line throws before the form is shown.
    ''' </summary>
    Private Sub frmConfigBD_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim c As Configuration = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
        txtOracle.Text = c.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString
        txtOracle2.Text = c.ConnectionStrings.ConnectionStrings("Oracle_2").ConnectionString
        txtOracleVTime.Text = c.ConnectionStrings.ConnectionStrings("OracleVTime").ConnectionString
        txtInformix.Text = c.AppSettings.Settings("ConexionInformix").Value
    End Sub

    Private Sub btnGuardar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGuardar.Click
        Try
            ' The file is opened again, not kept from Load. A missing entry throws before Save
            ' runs, so nothing is written.
            Dim c As Configuration = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
            c.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString = txtOracle.Text.Trim
            c.ConnectionStrings.ConnectionStrings("Oracle_2").ConnectionString = txtOracle2.Text.Trim
            c.ConnectionStrings.ConnectionStrings("OracleVTime").ConnectionString = txtOracleVTime.Text.Trim
            c.AppSettings.Settings("ConexionInformix").Value = txtInformix.Text.Trim
            ' Modified writes back only the settings that changed.
            c.Save(ConfigurationSaveMode.Modified)
            ' ConfigurationManager keeps the sections it already read; these are read again.
            ConfigurationManager.RefreshSection("connectionStrings")
            ' Later ConfigurationManager lookups, such as DatabaseFactory.CreateDatabase, get the
            ' values just saved only after these refreshes.
            ConfigurationManager.RefreshSection("appSettings")
            Me.Close()
        Catch ex As Exception
            ' The form stays open with the user's text, so the save can be retried.
            MsgBox("Problemas al guardar las conexiones." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Validador TEDEF")
        End Try
    End Sub

    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        Me.Close()
    End Sub
End Class
