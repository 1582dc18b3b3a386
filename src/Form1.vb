''' <summary>
''' Runs one action per button: creating an Inserta, showing frmLotesPendientes owned by this form,
''' or calling fn and showing any exception message.
''' </summary>
Public Class Form1

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim objInsert As New Inserta
        objInsert = Nothing

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim Lotes As New frmLotesPendientes

        Lotes.Show(Me)


        Lotes = Nothing
    End Sub

    

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Try

       
        Dim Rpta As Boolean = fn(1)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Function fn(ByVal i As Int16) As Boolean
        Try
            Dim x As Int16

            ' 40000 exceeds Int16's maximum of 32767, so Parse throws an OverflowException that fn
            ' rethrows to Button3's handler.
            x = Int16.Parse(40000)
            Return True
        Catch ex As Exception
            fn = False
            Throw ex
        End Try
    End Function
End Class
