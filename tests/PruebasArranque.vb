''' <summary>
''' The start: My.MyApplication opens the default instance of frmLotesPendientes as main window.
''' </summary>
Public Class PruebasArranque

    <Fact>
    Public Sub El_arranque_abre_la_lista_de_lotes_como_ventana_principal()
        Dim g As New Guion
        Dim esInstanciaPorDefecto As Boolean = False, titulo As String = ""
        g.Correr(Sub()
                     ' The timer is made on the test thread before Run starts the message loop, so
                     ' its ticks keep polling until the main window is visible. Closing that
                     ' window ends Run, which lets Correr return.
                     Dim reloj As New Windows.Forms.Timer With {.Interval = 200}
                     AddHandler reloj.Tick, Sub()
                                                Dim principal As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = "frmLotesPendientes" AndAlso f.Visible)
                                                If principal Is Nothing Then Return
                                                reloj.Stop()
                                                ' This is a reference check against My.Forms, on the
                                                ' thread that owns the default instance. A window
                                                ' that was built as a second instance would fail it,
                                                ' even with the right name and title.
                                                esInstanciaPorDefecto = principal Is Guion.Formularios.frmLotesPendientes
                                                titulo = principal.Text
                                                principal.Close()
                                            End Sub
                     reloj.Start()
                     Dim aplicacion As New Validador_TEDEF.My.MyApplication
                     aplicacion.Run(New String() {})
                 End Sub)
        Assert.True(esInstanciaPorDefecto)
        Assert.Equal("Listado de lotes pendientes de carga.", titulo)
    End Sub

End Class
