' Wraps an Oracle database, opened from the connection string named Oracle in the running
' executable's configuration, behind query and stored-procedure calls for the validator. The
' constructor fills the shared db field once. Every method then builds a command on it, binds
' named parameters and returns one of three things: the first table of the result, the
' ExecuteNonQuery count, or an output parameter turned into a number or flag. Construction must
' succeed before any method is used, since each one dereferences db. Database errors are not
' handled here but rethrown to the caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Configuration
Imports System.Windows.Forms.Application

Public Class Liquidaciones

    'Variables
    Public db As Database = Nothing

    'Constructor de la Clase
    Public Sub New()
        Dim c As Configuration = Nothing
        Try

            ' OpenExeConfiguration reads the configuration of the running executable. If it has no
            ' Oracle entry, ConnectionStrings returns Nothing, so reading ConnectionString throws
            ' and control goes to the Catch below.
            c = ConfigurationManager.OpenExeConfiguration(System.Windows.Forms.Application.ExecutablePath)
            db = New Microsoft.Practices.EnterpriseLibrary.Data.Oracle.OracleDatabase(c.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString)

        Catch ex As Exception
            ' The failure is only shown in a message box. The object is still created with db left
            ' as Nothing, so the first later call fails with a NullReferenceException.
            MsgBox("Surgieron errores al intentar conectarse a la Base de Datos <Liquidaciones.Oracle>." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Validador TEDEF")
        Finally
            If Not c Is Nothing Then c = Nothing
        End Try
    End Sub


    'Lista de Clinicas pertenecientes al Proyecto
    Public Function ListaClinica() As DataTable
        Try
            Dim Comando As OracleClient.OracleCommand

            ' Ordering by IdClinica returns the clinics in a stable order from call to call.
            Comando = db.GetSqlStringCommand("Select IdClinica, NombreClinica From Clinica Order By IdClinica")
            Return db.ExecuteDataSet(Comando).Tables(0)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Lista el tipo de documento que se usara para la validacion
    Public Function ListaTipoDocumento() As DataTable
        Try
            Dim Comando As OracleClient.OracleCommand

            Comando = db.GetSqlStringCommand("select idnrodoc, descripcion from tipodocumento")
            Return db.ExecuteDataSet(Comando).Tables(0)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Function para obtener lista de Liquidaciones
    Public Function ListaDatos(ByVal SQl As String) As DataTable
        Try
            Dim Comando As OracleClient.OracleCommand

            ' The statement runs exactly as the caller built it, and only the first table of the
            ' result is returned. ListaDetalles below works the same way.
            Comando = db.GetSqlStringCommand(SQl)
            Return db.ExecuteDataSet(Comando).Tables(0)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    'Function para listar las cabeceras de las liquidaciones
    Public Function ListaDetalles(ByVal sql As String) As DataTable
        Try
            Dim Comando As OracleClient.OracleCommand

            Comando = db.GetSqlStringCommand(sql)
            Return db.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Passes the estado and observacion plus six lote, prestador and documento de pago strings to
    ''' the ActualizaFactura procedure. Parameters are bound by name, so each name must match the
    ''' procedure's argument.
    ''' </summary>
    Public Function ActualizaFactura(ByVal v_i_nro_estado As Integer, ByVal v_c_observacion As String, ByVal v_c_nro_tipo_lote As String, ByVal v_c_nro_lote As String, ByVal v_c_nro_ruc_presta_servi As String, ByVal v_c_nro_sede_presta_servi As String, ByVal v_c_nro_tip_docpago As String, ByVal v_c_nro_doc_pago As String) As Integer
        Try
            Dim Comando As OracleClient.OracleCommand

            Comando = db.GetStoredProcCommand("ActualizaFactura")

            db.AddInParameter(Comando, "v_i_nro_estado", DbType.Int32, v_i_nro_estado)
            db.AddInParameter(Comando, "v_c_observacion", DbType.String, v_c_observacion)
            db.AddInParameter(Comando, "v_c_nro_tipo_lote", DbType.String, v_c_nro_tipo_lote)
            db.AddInParameter(Comando, "v_c_nro_lote", DbType.String, v_c_nro_lote)
            db.AddInParameter(Comando, "v_c_nro_ruc_presta_servi", DbType.String, v_c_nro_ruc_presta_servi)
            db.AddInParameter(Comando, "v_c_nro_sede_presta_servi", DbType.String, v_c_nro_sede_presta_servi)
            db.AddInParameter(Comando, "v_c_nro_tip_docpago", DbType.String, v_c_nro_tip_docpago)
            db.AddInParameter(Comando, "v_c_nro_doc_pago", DbType.String, v_c_nro_doc_pago)

            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function InsertaRuta(ByVal v_descripcion As String, ByVal v_carpeta As String, ByVal v_salida As Integer) As Integer
        Try
            Dim Comando As OracleClient.OracleCommand
            Comando = db.GetStoredProcCommand("INSERTA_RUTA")

            db.AddInParameter(Comando, "v_descripcion", DbType.String, v_descripcion)
            db.AddInParameter(Comando, "v_carpeta", DbType.String, v_carpeta)
            ' The third argument is the output size; the procedure's v_salida is returned.
            db.AddOutParameter(Comando, "v_salida", DbType.Int32, 4)

            ' The output value can only be read after the procedure has run. If v_salida comes
            ' back null, CInt throws.
            db.ExecuteNonQuery(Comando)
            Return CInt(db.GetParameterValue(Comando, "v_salida"))
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function bExisteClinica(ByVal cRUC As String, ByVal cSede As String) As Boolean
        Try
            Dim Comando As OracleClient.OracleCommand
            Comando = db.GetStoredProcCommand("VExisteClinica")

            db.AddInParameter(Comando, "pRUC", DbType.String, cRUC)
            ' The sede is an integer string. Empty, non-numeric or out-of-range text matches no
            ' clinic.
            Dim lSede As Long
            ' The sede is checked before any database call, so a bad sede returns False without
            ' running the procedure.
            If Not Int64.TryParse(cSede, lSede) Then Return False
            db.AddInParameter(Comando, "pID", DbType.Int64, lSede)
            db.AddOutParameter(Comando, "pResultado", DbType.Int16, 1)

            db.ExecuteNonQuery(Comando)
            Dim lRESULTADO As Integer = CInt(db.GetParameterValue(Comando, "pResultado"))

            ' Only a pResultado of exactly 1 counts as a match. For example, 0 or 2 both give
            ' False.
            If lRESULTADO = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    Public Function b_clinica_trabaja_con_trama_9(ByVal s_RUC As String, ByVal s_SEDE As String) As Boolean
        Try
            Dim Comando As OracleClient.OracleCommand
            Comando = db.GetStoredProcCommand("b_clinica_trabaja_con_trama_9")

            db.AddInParameter(Comando, "pRUC", DbType.String, s_RUC)
            ' Unlike bExisteClinica, the sede goes through Int64.Parse. Empty or non-numeric text
            ' throws here, and the exception reaches the caller instead of a False result.
            db.AddInParameter(Comando, "pID", DbType.Int64, Int64.Parse(s_SEDE))
            db.AddOutParameter(Comando, "pResultado", DbType.Int16, 1)

            db.ExecuteNonQuery(Comando)
            Dim lRESULTADO As Integer = CInt(db.GetParameterValue(Comando, "pResultado"))

            If lRESULTADO = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function
End Class
