Imports System.Configuration
Imports System.Reflection

''' <summary>
''' Conexiones BD: the picture of the main window opens frmConfigBD on the program's own .config.
''' </summary>
Public Class PruebasConexiones

    <Fact>
    Public Sub Guardar_cambia_la_conexion_que_usa_el_siguiente_objeto_de_datos()
        ' The program's own .config is read before the dialog runs, so the Finally can restore
        ' original even when an assertion or the dialog fails.
        Dim c As Configuration = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
        Dim original As String = c.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString
        Dim mostrado As String = "", base As String = ""
        Dim g As New Guion
        ' mostrado proves that the dialog starts from the saved string. Only the database name is
        ' swapped, so the new connection still reaches the same server, and current_database()
        ' tells which database was used.
        g.Cuando("frmConfigBD", Sub(f)
                                    Dim dlg = DirectCast(f, Validador_TEDEF.frmConfigBD)
                                    mostrado = dlg.txtOracle.Text
                                    dlg.txtOracle.Text = original.Replace("Database=tedef", "Database=vtime")
                                    dlg.btnGuardar.PerformClick()
                                End Sub)
        Try
            g.Correr(Sub()
                         Dim principal = Guion.Formularios.frmLotesPendientes
                         principal.Show()
                         ' A PictureBox has no PerformClick and OnClick is protected, so the click
                         ' is raised through reflection. The frmConfigBD it opens is modal, and
                         ' the action queued above answers it from Guion's timer.
                         GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(principal.pbConexiones, {EventArgs.Empty})
                         ' This Liquidaciones is created after Guardar and inside the same
                         ' process. Reading vtime here shows that the next data object picks up
                         ' the saved string without a restart.
                         base = New Validador_TEDEF.Liquidaciones().ListaDatos("select current_database()").Rows(0)(0).ToString
                     End Sub)
        Finally
            ' The file is reopened because the dialog saved it after c was loaded. RefreshSection
            ' then drops the cached connectionStrings, so later tests connect with original again.
            c = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
            c.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString = original
            c.Save(ConfigurationSaveMode.Modified)
            ConfigurationManager.RefreshSection("connectionStrings")
        End Try
        Assert.Equal(original, mostrado)
        Assert.Equal("vtime", base)
    End Sub

    <Fact>
    Public Sub Cancelar_no_guarda_nada()
        Dim c As Configuration = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
        Dim original As String = c.AppSettings.Settings("ConexionInformix").Value
        Dim g As New Guion
        g.Cuando("frmConfigBD", Sub(f)
                                    Dim dlg = DirectCast(f, Validador_TEDEF.frmConfigBD)
                                    dlg.txtInformix.Text = "otra"
                                    dlg.btnCancelar.PerformClick()
                                End Sub)
        ' frmConfigBD is shown on its own, without the main window. The queued action types into
        ' txtInformix and then cancels.
        g.Correr(Sub() Guion.Formularios.frmConfigBD.ShowDialog())
        ' The file is reopened so the assertion reads what is on disk, not the copy loaded before
        ' the dialog ran.
        c = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
        Assert.Equal(original, c.AppSettings.Settings("ConexionInformix").Value)
    End Sub

End Class
