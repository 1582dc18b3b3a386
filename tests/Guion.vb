Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs a test body on its own STA thread, as the program runs on its window thread: the default
''' forms (My.Forms) belong to that thread, and a timer there plays the user in the dialogs the
''' body opens. A message box is answered from Respuestas (the first key its text contains), else
''' Yes or OK; one of the program's dialogs gets the next action queued under its name.
''' </summary>
Public Class Guion
    Public ReadOnly Mensajes As New List(Of String)
    Public ReadOnly Respuestas As New Dictionary(Of String, DialogResult)
    Private ReadOnly acciones As New Dictionary(Of String, Queue(Of Action(Of Form)))
    Private ReadOnly enCurso As New HashSet(Of Form)
    Private Shared ReadOnly tipoMsgBox As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.MessageBox+MessageBoxForm")

    Friend Shared ReadOnly Property Formularios() As Validador_TEDEF.My.MyProject.MyForms
        Get
            Return Validador_TEDEF.My.MyProject.Forms
        End Get
    End Property

    Public Sub Cuando(ByVal formulario As String, ByVal accion As Action(Of Form))
        If Not acciones.ContainsKey(formulario) Then acciones(formulario) = New Queue(Of Action(Of Form))
        acciones(formulario).Enqueue(accion)
    End Sub

    Public Sub Correr(ByVal cuerpo As Action)
        Dim fallo As Exception = Nothing
        Dim hilo As New Thread(Sub()
                                   Dim reloj As New Windows.Forms.Timer With {.Interval = 50}
                                   AddHandler reloj.Tick, AddressOf Atender
                                   reloj.Start()
                                   Try
                                       cuerpo()
                                   Catch ex As Exception
                                       fallo = ex
                                   Finally
                                       reloj.Stop()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           f.Dispose()
                                       Next
                                   End Try
                               End Sub)
        hilo.SetApartmentState(ApartmentState.STA)
        hilo.Start()
        If Not hilo.Join(TimeSpan.FromMinutes(1)) Then Throw New TimeoutException("La prueba no terminó: " & String.Join(" | ", Mensajes))
        If fallo IsNot Nothing Then Throw New Exception(fallo.Message, fallo)
    End Sub

    ''' <summary>
    ''' The main window as the user works it: the ramo typed in Código de RAMO and left (its
    ''' LostFocus looks the sección up), the lotes marcados checked, Procesar clicked. despues
    ''' sees the window once the process ended.
    ''' </summary>
    Public Sub Procesar(ByVal ramo As String, Optional ByVal marcado As Func(Of ListViewItem, Boolean) = Nothing, Optional ByVal despues As Action(Of Validador_TEDEF.frmLotesPendientes) = Nothing)
        Correr(Sub()
                   Dim principal = Formularios.frmLotesPendientes
                   principal.Show()
                   Escribir(principal.txtCodRamo, ramo)
                   For Each item As ListViewItem In principal.ListView1.Items
                       item.Checked = marcado Is Nothing OrElse marcado(item)
                   Next
                   principal.btnProcesar.PerformClick()
                   If despues IsNot Nothing Then despues(principal)
               End Sub)
    End Sub

    ''' <summary>
    ''' Types into a box and leaves it, so its LostFocus runs.
    ''' </summary>
    Public Shared Sub Escribir(ByVal caja As TextBox, ByVal texto As String)
        caja.Focus()
        caja.Text = texto
        caja.FindForm().SelectNextControl(caja, True, True, True, True)
        Application.DoEvents()
    End Sub

    Private Sub Atender(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible OrElse enCurso.Contains(f) Then Continue For
            If f.GetType() Is tipoMsgBox Then
                Dim texto As String = CStr(tipoMsgBox.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                Mensajes.Add(texto)
                Dim botones As MessageBoxButtons = CType(tipoMsgBox.GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), MessageBoxButtons)
                Dim clave As String = Respuestas.Keys.FirstOrDefault(Function(k) texto.Contains(k))
                f.DialogResult = If(clave IsNot Nothing, Respuestas(clave), If(botones = MessageBoxButtons.YesNo, DialogResult.Yes, DialogResult.OK))
            ElseIf f.Modal AndAlso acciones.ContainsKey(f.Name) AndAlso acciones(f.Name).Count > 0 Then
                ' Run from the message queue, not inside Tick: Mono's timer does not tick again
                ' while a Tick runs, and the action may open a message box.
                Dim accion As Action(Of Form) = acciones(f.Name).Dequeue()
                enCurso.Add(f)
                f.BeginInvoke(New MethodInvoker(Sub()
                                                    Try
                                                        accion(f)
                                                    Finally
                                                        enCurso.Remove(f)
                                                    End Try
                                                End Sub))
            End If
        Next
    End Sub
End Class
