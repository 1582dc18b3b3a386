' Stores invoices with their detail, service, product, diagnosis and dental lines, error rows and
' processed-file records through Oracle stored procedures, and looks up claim and section data in
' further Oracle databases and an OleDb source. The constructor builds three Database objects.
' iniTrTEDEF and iniTrINSUNIX open transactions that the inserts on db and the POS5I900 call on
' db2 then join, until the matching endTr method disposes them. No method here commits, so
' committing has to happen on the public transaction fields before endTr. Most database methods
' append failures to a text log in the application folder and rethrow.
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OracleClient
Imports System.Configuration
Imports System.IO
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Oracle
Imports Microsoft.Practices.EnterpriseLibrary
Imports System.Security.Cryptography
Imports Ionic.Utils.Zip

''' <summary>
''' All connection and transaction state lives in public fields, so the code that opens a
''' transaction and the code that inserts into it must use the same instance; nothing here locks
''' those fields.
''' </summary>
Public Class InsertarDatos

    ''' <summary>
    ''' Main database, built from the "Oracle" connection string. It is used by nearly every insert,
    ''' check and lookup, and it supplies the TEDEF transaction's connection.
    ''' </summary>
    Public db As Microsoft.Practices.EnterpriseLibrary.Data.Database = Nothing
    ''' <summary>
    ''' Built from "Oracle_2" and used only by execSP_POS5I900 and the INSUNIX transaction.
    ''' </summary>
    Public db2 As Microsoft.Practices.EnterpriseLibrary.Data.Database = Nothing
    ''' <summary>
    ''' Built from "OracleVTime" and used only by sp_getDatosVTIME. Any of the three stays Nothing
    ''' when the constructor fails before reaching it.
    ''' </summary>
    Public db3 As Microsoft.Practices.EnterpriseLibrary.Data.Database = Nothing

    ''' <summary>
    ''' Connection and transaction opened by iniTrTEDEF. They stay set until endTrTEDEF disposes the
    ''' transaction and clears the connection.
    ''' </summary>
    Public cnTEDEF As OracleConnection
    Public trTEDEF As OracleTransaction
    ''' <summary>
    ''' While True, the invoice, detail, service, product, diagnosis, dental and interface inserts
    ''' pass trTEDEF to ExecuteNonQuery. The error, file-record and lookup calls still run on their
    ''' own connections.
    ''' </summary>
    Public bIniTrTEDEF As Boolean = False
    ''' <summary>
    ''' Reset to True when a transaction starts and set to False when starting fails. Being public,
    ''' it can also be lowered by callers to record a failed step.
    ''' </summary>
    Public bProcesTEDEFOK As Boolean = True

    ''' <summary>
    ''' Same pair as cnTEDEF and trTEDEF, but opened from db2 and used only by execSP_POS5I900.
    ''' </summary>
    Public cnINSUNIX As OracleConnection
    Public trINSUNIX As OracleTransaction
    ''' <summary>
    ''' While True, POS5I900 runs in trINSUNIX instead of on a one-off connection.
    ''' </summary>
    Public bIniTrINSUNIX As Boolean = False
    Public bProcesINSUNIXOK As Boolean = True


    ''' <summary>
    ''' Reads the exe configuration once per connection string name. A missing name makes the lookup
    ''' return Nothing, and the .ConnectionString access then throws, so the remaining fields stay
    ''' Nothing. The error is only shown and not rethrown: the object is still created, and later
    ''' calls that use a Nothing field fail with NullReferenceException.
    ''' </summary>
    Public Sub New()
        Dim Configuracion As Configuration = Nothing
        Dim Configuracion_2 As Configuration = Nothing
        Dim Configuracion_3 As Configuration = Nothing

        Try
            Configuracion = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
            db = New OracleDatabase(Configuracion.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString)

            Configuracion_2 = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
            db2 = New OracleDatabase(Configuracion_2.ConnectionStrings.ConnectionStrings("Oracle_2").ConnectionString)

            Configuracion_3 = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
            db3 = New OracleDatabase(Configuracion_3.ConnectionStrings.ConnectionStrings("OracleVTime").ConnectionString)

        Catch ex As Exception
            ' MsgBox is modal, so a connection setup failure halts the run until someone dismisses
            ' the dialog.
            MsgBox("Surgieron errores al intentar conectarse a la Base de Datos <InsertarDatos.Oracle>." _
            & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Validador TEDEF")

        Finally

            If Not Configuracion Is Nothing Then Configuracion = Nothing
            If Not Configuracion_2 Is Nothing Then Configuracion_2 = Nothing
            If Not Configuracion_3 Is Nothing Then Configuracion_3 = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Opens a dedicated connection from db and starts a transaction on it. It must run before the
    ''' inserts that should share the transaction. Calling it again without endTrTEDEF replaces the
    ''' fields and leaves the first connection open.
    ''' </summary>
    Public Sub iniTrTEDEF()
        Try
            cnTEDEF = db.CreateConnection
            cnTEDEF.Open()
            trTEDEF = cnTEDEF.BeginTransaction()
            ' The flag is set only after BeginTransaction succeeds, so a failed Open leaves the
            ' inserts on their own connections.
            bIniTrTEDEF = True
            bProcesTEDEFOK = True
        Catch ex As Exception
            ' The exception is rethrown, and bProcesTEDEFOK is left False so code checking it
            ' can see the start failed; no transaction is open.
            bProcesTEDEFOK = False
            bIniTrTEDEF = False
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Needs a prior successful iniTrTEDEF, because trTEDEF is disposed before any null check and
    ''' this line throws when it is Nothing. Disposing a transaction that was never committed rolls
    ''' it back, so trTEDEF.Commit must come before this call for the inserts to stay.
    ''' </summary>
    Public Sub endTrTEDEF()
        trTEDEF.Dispose()
        If cnTEDEF Is Nothing Then
        Else
            If cnTEDEF.State = Data.ConnectionState.Open Then cnTEDEF.Close()
            cnTEDEF = Nothing
        End If
        ' Clearing the flag sends later inserts back to one-off connections; trTEDEF itself still
        ' refers to the disposed transaction.
        bIniTrTEDEF = False
    End Sub

    ''' <summary>
    ''' Same pattern as iniTrTEDEF but on db2. On failure bProcesINSUNIXOK is left False and the
    ''' exception is rethrown.
    ''' </summary>
    Public Sub iniTrINSUNIX()
        Try
            cnINSUNIX = db2.CreateConnection
            cnINSUNIX.Open()
            trINSUNIX = cnINSUNIX.BeginTransaction()
            bIniTrINSUNIX = True
            bProcesINSUNIXOK = True
        Catch ex As Exception
            bProcesINSUNIXOK = False
            bIniTrINSUNIX = False
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same precondition and commit order as endTrTEDEF, applied to trINSUNIX and cnINSUNIX.
    ''' </summary>
    Public Sub endTrINSUNIX()
        trINSUNIX.Dispose()
        If cnINSUNIX Is Nothing Then
        Else
            If cnINSUNIX.State = Data.ConnectionState.Open Then cnINSUNIX.Close()
            cnINSUNIX = Nothing
        End If
        bIniTrINSUNIX = False
    End Sub

    ''' <summary>
    ''' Inserts one invoice header through procedure InsertaFactura and returns whatever
    ''' ExecuteNonQuery reports. Dates and times travel as strings, the service count as Int32 and
    ''' amounts as Double. Each parameter name must match one of the procedure's parameters.
    ''' </summary>
    Public Function InsertaFactura(ByVal D_FEC_ENVIO As String, ByVal D_HORA_ENVIO As String, ByVal C_NRO_TIPO_LOTE As String _
                , ByVal C_NRO_LOTE As String, ByVal C_NRO_ENTIDAD_FINANCIA As String, ByVal C_NRO_RUC_PRESTA_SERVI As String _
                , ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal C_NRO_DOC_PAGO As String _
                , ByVal C_TIP_ENTIDA_FACTURA As String, ByVal C_FEC_EMISION As String, ByVal C_NRO_MECAPAGO As String _
                , ByVal I_CANT_SERVI_PRESTA As Integer, ByVal C_FEC_INI_PERI_PACTA As String, ByVal F_MONTO_PREPACTADO As Double _
                , ByVal C_NRO_TIPOMONEDA As String, ByVal F_MONTO_NETO As Double, ByVal F_IGV_MONTO As Double _
                , ByVal F_MONTO_TOTAL As Double, ByVal C_NRO_TIPDOC_REF As String, ByVal C_NRO_DOCREF As String _
                , ByVal C_IND_GLOB_DOCFAC As String, ByVal C_FEC_RECEP_TRANSA As String, ByVal D_FEC_RECEP_DOC As String _
                , ByVal C_COD_SEPS_ENTI_PRESTASERVI As String, ByVal C_NRO_RECEP_EPS As String) As Integer

        Try
            ' GetStoredProcCommand only builds the command; nothing reaches the database until
            ' ExecuteNonQuery.
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("InsertaFactura")
            db.AddInParameter(cmd, "d_fec_envio", DbType.String, D_FEC_ENVIO)
            db.AddInParameter(cmd, "d_hora_envio", DbType.String, D_HORA_ENVIO)
            db.AddInParameter(cmd, "c_nro_tipo_lote", DbType.String, C_NRO_TIPO_LOTE)
            db.AddInParameter(cmd, "c_nro_lote", DbType.String, C_NRO_LOTE)
            db.AddInParameter(cmd, "c_nro_entidad_financia", DbType.String, C_NRO_ENTIDAD_FINANCIA)
            db.AddInParameter(cmd, "c_nro_ruc_presta_servi", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_sede_presta_servi", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_tip_docpago", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "c_nro_doc_pago", DbType.String, C_NRO_DOC_PAGO)
            db.AddInParameter(cmd, "c_tip_entida_factura", DbType.String, C_TIP_ENTIDA_FACTURA)
            db.AddInParameter(cmd, "c_fec_emision", DbType.String, C_FEC_EMISION)
            db.AddInParameter(cmd, "c_nro_mecapago", DbType.String, C_NRO_MECAPAGO)
            db.AddInParameter(cmd, "i_cant_servi_presta", DbType.Int32, I_CANT_SERVI_PRESTA)
            db.AddInParameter(cmd, "c_fec_ini_peri_pacta", DbType.String, C_FEC_INI_PERI_PACTA)
            db.AddInParameter(cmd, "f_monto_prepactado", DbType.Double, F_MONTO_PREPACTADO)
            db.AddInParameter(cmd, "c_nro_tipomoneda", DbType.String, C_NRO_TIPOMONEDA)
            db.AddInParameter(cmd, "f_monto_neto", DbType.Double, F_MONTO_NETO)
            db.AddInParameter(cmd, "f_igv_monto", DbType.Double, F_IGV_MONTO)
            db.AddInParameter(cmd, "f_monto_total", DbType.Double, F_MONTO_TOTAL)
            db.AddInParameter(cmd, "c_nro_tipdoc_ref", DbType.String, C_NRO_TIPDOC_REF)
            db.AddInParameter(cmd, "c_nro_docref", DbType.String, C_NRO_DOCREF)
            db.AddInParameter(cmd, "c_ind_glob_docfac", DbType.String, C_IND_GLOB_DOCFAC)
            db.AddInParameter(cmd, "c_fec_recep_transa", DbType.String, C_FEC_RECEP_TRANSA)
            db.AddInParameter(cmd, "d_fec_recep_doc", DbType.String, D_FEC_RECEP_DOC)
            db.AddInParameter(cmd, "c_cod_seps_enti_prestaservi", DbType.String, C_COD_SEPS_ENTI_PRESTASERVI)
            db.AddInParameter(cmd, "c_nro_recep_eps", DbType.String, C_NRO_RECEP_EPS)
            ' This branch is the only difference between transactional and standalone runs.
            ' Without a transaction, the Enterprise Library call opens, uses and closes its own
            ' connection, so the row commits at once.
            If bIniTrTEDEF Then
                InsertaFactura = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                InsertaFactura = db.ExecuteNonQuery(cmd)
            End If

        Catch ex As Exception
            ' The log is opened in append mode and closed right away, so each failure adds one
            ' line naming the method. The exception is then rethrown to the caller.
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaFactura - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one service line of an invoice through procedure InsertaDetalleFac, whose parameters
    ''' carry an i prefix. The first four arguments repeat the invoice key, and I_NRO_CORRELA_PRESTA
    ''' numbers the line within it.
    ''' </summary>
    Public Function InsertaDetalleFActura(ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String _
               , ByVal C_NRO_DOC_PAGO As String, ByVal I_NRO_CORRELA_PRESTA As Integer, ByVal C_COD_ENTI_VINCU As String _
               , ByVal C_COD_SEGURO_PACI As String, ByVal C_NRO_TIP_AFILIA As String, ByVal C_NRO_HISTO_CLINI As String _
               , ByVal C_COD_DOC_AUTORI_PRESTA As String, ByVal C_NRO_DOC_AUTORI_PRESTA As String, ByVal C_COD_DOC_AUTORIPRESTA_SEGUN As String _
               , ByVal C_NRO_DOC_AUTORIPRESTA_SEGUN As String, ByVal C_NRO_AUTOGENERA_AUTORI As String, ByVal C_CODTIP_SERV_PRESTA As String _
               , ByVal C_CODTIP_ORI_SERV_PRESTA As String, ByVal C_NRO_CLASI_PRESTA As String, ByVal C_CODTIP_COBERTURA As String _
               , ByVal C_COD_COBERTURA As String, ByVal C_FEC_INI_PRESTA As String, ByVal C_HORA_INI_PRESTA As String _
               , ByVal C_COD_RESP_PRESTA As String, ByVal C_NRO_RESP_PRESTA As String, ByVal C_COD_ESPECIALIDAD As String _
               , ByVal C_NRO_RUC_ENTI_REFE As String, ByVal C_FEC_TRANSFERENCIA As String, ByVal C_CODTIP_HOSPI As String _
               , ByVal C_FEC_ING_HOSPI As String, ByVal C_FEC_EGRE_HOSPI As String, ByVal C_CODTIP_EGRE_HOSPI As String _
               , ByVal I_NRO_DIAS_ESTANCIA As Integer, ByVal F_PAGO_FIJO As Double, ByVal F_PAGO_VARIABLE As Double _
               , ByVal F_MONTOS_CUBIERTOS As Double, ByVal C_NRO_RUC_PROVE As String, ByVal C_NRO_SEDE_PROVE As String _
               , ByVal C_COD_PRESTA_ORIGEN As String, ByVal C_NRO_RUC_ORIGEN_PRESTA As String, ByVal C_COD_SEDE_ORIGEN_PRESTA As String _
               , ByVal F_MONTO_PRE_PACTADO As Double, ByVal C_APATERNO_PACI As String, ByVal C_AMATERNO_PACI As String _
               , ByVal C_NOMBRES_PACI As String, ByVal C_NRO_ESTA_PACI As String, ByVal C_FEC_NACI_PACI As String _
               , ByVal C_NRO_SEXO As String, ByVal C_COD_FILIACION As String, ByVal C_NRO_RECEPCION As String _
               , ByVal SECCION As String, ByVal NRO_POLIZA As String, ByVal NRO_CERTIFICADO As String) As Integer


        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("InsertaDetalleFac")
            db.AddInParameter(cmd, "iC_NRO_RUC_PRESTA_SERVI", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "iC_NRO_SEDE_PRESTA_SERVI", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "iC_NRO_TIP_DOCPAGO", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "iC_NRO_DOC_PAGO", DbType.String, C_NRO_DOC_PAGO)
            db.AddInParameter(cmd, "iI_NRO_CORRELA_PRESTA", DbType.String, I_NRO_CORRELA_PRESTA)
            db.AddInParameter(cmd, "iC_COD_ENTI_VINCU", DbType.String, C_COD_ENTI_VINCU)
            db.AddInParameter(cmd, "iC_COD_SEGURO_PACI", DbType.String, C_COD_SEGURO_PACI)
            db.AddInParameter(cmd, "iC_NRO_TIP_AFILIA", DbType.String, C_NRO_TIP_AFILIA)
            db.AddInParameter(cmd, "iC_NRO_HISTO_CLINI", DbType.String, C_NRO_HISTO_CLINI)
            db.AddInParameter(cmd, "iC_COD_DOC_AUTORI_PRESTA", DbType.String, C_COD_DOC_AUTORI_PRESTA)
            db.AddInParameter(cmd, "iC_NRO_DOC_AUTORI_PRESTA", DbType.String, C_NRO_DOC_AUTORI_PRESTA)
            db.AddInParameter(cmd, "iC_COD_DOC_AUTORIPRESTA_SEGUN", DbType.String, C_COD_DOC_AUTORIPRESTA_SEGUN)
            db.AddInParameter(cmd, "iC_NRO_DOC_AUTORIPRESTA_SEGUN", DbType.String, C_NRO_DOC_AUTORIPRESTA_SEGUN)
            db.AddInParameter(cmd, "iC_NRO_AUTOGENERA_AUTORI", DbType.String, C_NRO_AUTOGENERA_AUTORI)
            db.AddInParameter(cmd, "iC_CODTIP_SERV_PRESTA", DbType.String, C_CODTIP_SERV_PRESTA)
            db.AddInParameter(cmd, "iC_CODTIP_ORI_SERV_PRESTA", DbType.String, C_CODTIP_ORI_SERV_PRESTA)
            db.AddInParameter(cmd, "iC_NRO_CLASI_PRESTA", DbType.String, C_NRO_CLASI_PRESTA)
            db.AddInParameter(cmd, "iC_CODTIP_COBERTURA", DbType.String, C_CODTIP_COBERTURA)
            db.AddInParameter(cmd, "iC_COD_COBERTURA", DbType.String, C_COD_COBERTURA)
            db.AddInParameter(cmd, "iC_FEC_INI_PRESTA", DbType.String, C_FEC_INI_PRESTA)
            db.AddInParameter(cmd, "iC_HORA_INI_PRESTA", DbType.String, C_HORA_INI_PRESTA)
            db.AddInParameter(cmd, "iC_COD_RESP_PRESTA", DbType.String, C_COD_RESP_PRESTA)
            db.AddInParameter(cmd, "iC_NRO_RESP_PRESTA", DbType.String, C_NRO_RESP_PRESTA)
            db.AddInParameter(cmd, "iC_COD_ESPECIALIDAD", DbType.String, C_COD_ESPECIALIDAD)
            db.AddInParameter(cmd, "iC_NRO_RUC_ENTI_REFE", DbType.String, C_NRO_RUC_ENTI_REFE)
            db.AddInParameter(cmd, "iC_FEC_TRANSFERENCIA", DbType.String, C_FEC_TRANSFERENCIA)
            db.AddInParameter(cmd, "iC_CODTIP_HOSPI", DbType.String, C_CODTIP_HOSPI)
            db.AddInParameter(cmd, "iC_FEC_ING_HOSPI", DbType.String, C_FEC_ING_HOSPI)
            db.AddInParameter(cmd, "iC_FEC_EGRE_HOSPI", DbType.String, C_FEC_EGRE_HOSPI)
            db.AddInParameter(cmd, "iC_CODTIP_EGRE_HOSPI", DbType.String, C_CODTIP_EGRE_HOSPI)
            db.AddInParameter(cmd, "iI_NRO_DIAS_ESTANCIA", DbType.Int32, I_NRO_DIAS_ESTANCIA)
            db.AddInParameter(cmd, "iF_PAGO_FIJO", DbType.Double, F_PAGO_FIJO)
            db.AddInParameter(cmd, "iF_PAGO_VARIABLE", DbType.Double, F_PAGO_VARIABLE)
            db.AddInParameter(cmd, "iF_MONTOS_CUBIERTOS", DbType.Double, F_MONTOS_CUBIERTOS)
            db.AddInParameter(cmd, "iC_NRO_RUC_PROVE", DbType.String, C_NRO_RUC_PROVE)
            db.AddInParameter(cmd, "iC_NRO_SEDE_PROVE", DbType.String, C_NRO_SEDE_PROVE)
            db.AddInParameter(cmd, "iC_COD_PRESTA_ORIGEN", DbType.String, C_COD_PRESTA_ORIGEN)
            db.AddInParameter(cmd, "iC_NRO_RUC_ORIGEN_PRESTA", DbType.String, C_NRO_RUC_ORIGEN_PRESTA)
            db.AddInParameter(cmd, "iC_COD_SEDE_ORIGEN_PRESTA", DbType.String, C_COD_SEDE_ORIGEN_PRESTA)
            db.AddInParameter(cmd, "iF_MONTO_PRE_PACTADO", DbType.Double, F_MONTO_PRE_PACTADO)
            db.AddInParameter(cmd, "iC_APATERNO_PACI", DbType.String, C_APATERNO_PACI)
            db.AddInParameter(cmd, "iC_AMATERNO_PACI", DbType.String, C_AMATERNO_PACI)
            db.AddInParameter(cmd, "iC_NOMBRES_PACI", DbType.String, C_NOMBRES_PACI)
            db.AddInParameter(cmd, "iC_NRO_ESTA_PACI", DbType.String, C_NRO_ESTA_PACI)
            db.AddInParameter(cmd, "iC_FEC_NACI_PACI", DbType.String, C_FEC_NACI_PACI)
            db.AddInParameter(cmd, "iC_NRO_SEXO", DbType.String, C_NRO_SEXO)
            db.AddInParameter(cmd, "iC_COD_FILIACION", DbType.String, C_COD_FILIACION)
            db.AddInParameter(cmd, "iC_NRO_RECEPCION", DbType.String, C_NRO_RECEPCION)
            ' The text "-1" stands for no value: for section, policy and certificate it is
            ' replaced by DBNull, so the column gets NULL. Any other text, including "", is stored
            ' as given.
            db.AddInParameter(cmd, "iSECCION", DbType.String, IIf(SECCION = "-1", DBNull.Value, SECCION))
            db.AddInParameter(cmd, "iNRO_POLIZA", DbType.String, IIf(NRO_POLIZA = "-1", DBNull.Value, NRO_POLIZA))
            db.AddInParameter(cmd, "iNRO_CERTIFICADO", DbType.String, IIf(NRO_CERTIFICADO = "-1", DBNull.Value, NRO_CERTIFICADO))

            If bIniTrTEDEF Then
                InsertaDetalleFActura = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                InsertaDetalleFActura = db.ExecuteNonQuery(cmd)
            End If
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaDetalleFActura - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one service or procedure row under a detail line. The row is identified by the
    ''' invoice key, the detail correlative and its own correlative C_NRO_CORRELA_SERVIPROC.
    ''' </summary>
    Public Function InsertaServiciosProcedimientos(ByVal C_NRO_RUC_PRESTA_SERVI As String _
                , ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal C_NRO_DOC_PAGO As String _
                , ByVal C_NRO_CORRELA_PRESTA As Integer, ByVal C_NRO_CORRELA_SERVIPROC As Integer, ByVal C_TIP_CLASI_GASTOS As String _
                , ByVal C_COD_CLASI_GASTOS As String, ByVal C_TIP_RESP_PRESTA As String, ByVal C_NRO_RESP_PRESTA As String _
                , ByVal C_FEC_PROCE_COMPLE As String, ByVal C_TIP_DOC_AUTORI_PRESTA As String, ByVal C_NRO_DOC_AUTORIZA As String _
                , ByVal I_NRO_VECES_SERVPRESTA As Integer, ByVal F_MONTO_UNITARIO As Double, ByVal F_PAGO_SERV_COMPLE As Double _
                , ByVal F_MONTO_CUBRE_SERVPROC_COMPLE As Double, ByVal F_MONTO_NOCUBRE_SERV_COMPLE As Double _
                , ByVal C_COD_CATA_ESTA_PROCE As String, ByVal C_COD_DIAGNOSTICO As String, ByVal C_COD_DOC_SUSTENTA_COMPLE As String _
                , ByVal C_NRO_DOC_SUSTENTA_COMPLE As String, ByVal C_NRO_RUC_PRESTA_SERV_COMPLE As String, ByVal F_NRO_CANCELA1 As Double _
                , ByVal F_NRO_CANCELA2 As Double, ByVal C_NRO_RUBRO_SERVI As String, ByVal C_COD_CACENLA3 As String, ByVal C_NRO_RECEP_EPS As String) As Integer

        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("insertaserviciosprocedimientos")
            db.AddInParameter(cmd, "c_nro_ruc_presta_servi", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_sede_presta_servi", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_tip_docpago", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "c_nro_doc_pago", DbType.String, C_NRO_DOC_PAGO)
            db.AddInParameter(cmd, "C_NRO_CORRELA_PRESTA", DbType.Int32, C_NRO_CORRELA_PRESTA)
            db.AddInParameter(cmd, "c_nro_correla_serviproc", DbType.Int32, C_NRO_CORRELA_SERVIPROC)
            db.AddInParameter(cmd, "C_TIP_CLASI_GASTOS", DbType.String, C_TIP_CLASI_GASTOS)
            db.AddInParameter(cmd, "c_cod_clasi_gastos", DbType.String, C_COD_CLASI_GASTOS)
            db.AddInParameter(cmd, "C_TIP_RESP_PRESTA", DbType.String, C_TIP_RESP_PRESTA)
            db.AddInParameter(cmd, "c_nro_resp_presta", DbType.String, C_NRO_RESP_PRESTA)
            ' The date text is handed as is to a Date parameter, without going through
            ' fechaToORACLE as the interface inserts do.
            db.AddInParameter(cmd, "c_fec_proce_comple", DbType.Date, C_FEC_PROCE_COMPLE)
            db.AddInParameter(cmd, "C_TIP_DOC_AUTORI_PRESTA", DbType.String, C_TIP_DOC_AUTORI_PRESTA)
            db.AddInParameter(cmd, "C_NRO_DOC_AUTORIZA", DbType.String, C_NRO_DOC_AUTORIZA)
            db.AddInParameter(cmd, "i_nro_veces_servpresta", DbType.Int32, I_NRO_VECES_SERVPRESTA)
            db.AddInParameter(cmd, "f_monto_unitario", DbType.Double, F_MONTO_UNITARIO)
            db.AddInParameter(cmd, "f_pago_serv_comple", DbType.Double, F_PAGO_SERV_COMPLE)
            db.AddInParameter(cmd, "f_monto_cubre_servproc_comple", DbType.Double, F_MONTO_CUBRE_SERVPROC_COMPLE)
            db.AddInParameter(cmd, "f_monto_nocubre_serv_comple", DbType.Double, F_MONTO_NOCUBRE_SERV_COMPLE)
            db.AddInParameter(cmd, "c_cod_cata_esta_proce", DbType.String, C_COD_CATA_ESTA_PROCE)
            db.AddInParameter(cmd, "c_cod_diagnostico", DbType.String, C_COD_DIAGNOSTICO)
            db.AddInParameter(cmd, "c_cod_doc_sustenta_comple", DbType.String, C_COD_DOC_SUSTENTA_COMPLE)
            db.AddInParameter(cmd, "c_nro_doc_sustenta_comple", DbType.String, C_NRO_DOC_SUSTENTA_COMPLE)
            db.AddInParameter(cmd, "c_nro_ruc_presta_serv_comple", DbType.String, C_NRO_RUC_PRESTA_SERV_COMPLE)
            db.AddInParameter(cmd, "f_nro_cancela1", DbType.Double, F_NRO_CANCELA1)
            db.AddInParameter(cmd, "f_nro_cancela2", DbType.Double, F_NRO_CANCELA2)
            ' Trim of Nothing gives "" in Visual Basic, so a Nothing, empty or all-blank rubro
            ' code becomes NULL; other values are sent untrimmed.
            If Trim(C_NRO_RUBRO_SERVI) = "" Then
                db.AddInParameter(cmd, "c_nro_rubro_servi", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "c_nro_rubro_servi", DbType.String, C_NRO_RUBRO_SERVI)
            End If
            db.AddInParameter(cmd, "c_cod_cacenla3", DbType.String, C_COD_CACENLA3)
            db.AddInParameter(cmd, "c_nro_recep_eps", DbType.String, C_NRO_RECEP_EPS)

            If bIniTrTEDEF Then
                InsertaServiciosProcedimientos = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                InsertaServiciosProcedimientos = db.ExecuteNonQuery(cmd)
            End If

        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaServiciosProcedimientos - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one product line under a detail line through procedure insertaproductos. It is keyed
    ''' like the service rows, by the invoice key, the detail correlative and the product
    ''' correlative.
    ''' </summary>
    Public Function InsertaDetalleProductos(ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String _
                , ByVal C_NRO_TIP_DOCPAGO As String, ByVal C_NRO_DOC_PAGO As String, ByVal C_NRO_CORRELA_PRESTA As Integer _
                , ByVal C_COD_CORRELA_PRODUC As Integer, ByVal C_COD_TIPO_PROD As String, ByVal C_COD_PRODUCTO As String _
                , ByVal I_CANT_PROD As Integer, ByVal F_MONTO_UNIT As Double, ByVal F_COD_PAGO_PROD As Double _
                , ByVal F_MONTO_CUBRE_PROD_FARMA As Double, ByVal F_MONTO_NOCUBRE_PROD_FARMA As Double, ByVal C_COD_DIAGNOSTICO As String _
                , ByVal C_NRO_RUC_FARMA As String, ByVal C_PROD_EXCLU_IGV As String, ByVal C_NRO_RECEP_EPS As String) As Integer

        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("insertaproductos")
            db.AddInParameter(cmd, "c_nro_ruc_presta_servi", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_sede_presta_servi", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_tip_docpago", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "c_nro_doc_pago", DbType.String, C_NRO_DOC_PAGO)
            db.AddInParameter(cmd, "c_nro_correla_presta", DbType.Int32, C_NRO_CORRELA_PRESTA)
            db.AddInParameter(cmd, "c_cod_correla_produc", DbType.Int32, C_COD_CORRELA_PRODUC)
            db.AddInParameter(cmd, "c_cod_tipo_prod", DbType.String, C_COD_TIPO_PROD)
            db.AddInParameter(cmd, "c_cod_producto", DbType.String, C_COD_PRODUCTO)
            db.AddInParameter(cmd, "i_cant_prod", DbType.Int32, I_CANT_PROD)
            db.AddInParameter(cmd, "f_monto_unit", DbType.Double, F_MONTO_UNIT)
            db.AddInParameter(cmd, "f_cod_pago_prod", DbType.Double, F_COD_PAGO_PROD)
            db.AddInParameter(cmd, "f_monto_cubre_prod_farma", DbType.Double, F_MONTO_CUBRE_PROD_FARMA)
            db.AddInParameter(cmd, "f_monto_nocubre_prod_farma", DbType.Double, F_MONTO_NOCUBRE_PROD_FARMA)
            ' Unlike the Trim checks elsewhere, only "" becomes NULL here, along with Nothing,
            ' which Visual Basic compares equal to "". A code made of spaces is sent as is.
            If C_COD_DIAGNOSTICO = "" Then
                db.AddInParameter(cmd, "c_cod_diagnostico", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "c_cod_diagnostico", DbType.String, C_COD_DIAGNOSTICO)
            End If
            db.AddInParameter(cmd, "c_nro_ruc_farma", DbType.String, C_NRO_RUC_FARMA)
            db.AddInParameter(cmd, "c_prod_exclu_igv", DbType.String, C_PROD_EXCLU_IGV)
            db.AddInParameter(cmd, "c_nro_recep_eps", DbType.String, C_NRO_RECEP_EPS)

            If bIniTrTEDEF Then
                InsertaDetalleProductos = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                InsertaDetalleProductos = db.ExecuteNonQuery(cmd)
            End If

        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaDetalleProductos - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one diagnosis for a detail line through procedure insertadiagnsoticos, whose
    ''' parameter names carry an ic_ prefix.
    ''' </summary>
    Public Function InsertaDetalleDiagnostico(ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, ByVal c_nro_tip_docpago As String _
            , ByVal c_nro_doc_pago As String, ByVal c_cod_corre_atencion As Integer, ByVal c_cod_enfermdad As String _
            , ByVal c_cod_tipo_diagnostico As String, ByVal c_nro_clasi_diagno As String, ByVal c_nro_recep_eps As String) As Integer

        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("insertadiagnsoticos")
            db.AddInParameter(cmd, "ic_nro_ruc_presta_servi", DbType.String, c_nro_ruc_presta_servi)
            db.AddInParameter(cmd, "ic_nro_sede_presta_servi", DbType.String, c_nro_sede_presta_servi)
            db.AddInParameter(cmd, "ic_nro_tip_docpago", DbType.String, c_nro_tip_docpago)
            db.AddInParameter(cmd, "ic_nro_doc_pago", DbType.String, c_nro_doc_pago)
            db.AddInParameter(cmd, "ic_cod_corre_atencion", DbType.Int32, c_cod_corre_atencion)
            db.AddInParameter(cmd, "ic_cod_enfermdad", DbType.String, c_cod_enfermdad)
            db.AddInParameter(cmd, "ic_cod_tipo_diagnostico", DbType.String, c_cod_tipo_diagnostico)
            db.AddInParameter(cmd, "ic_nro_clasi_diagno", DbType.String, c_nro_clasi_diagno)
            db.AddInParameter(cmd, "ic_nro_recep_eps", DbType.String, c_nro_recep_eps)

            If bIniTrTEDEF Then
                InsertaDetalleDiagnostico = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                InsertaDetalleDiagnostico = db.ExecuteNonQuery(cmd)
            End If

        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaDetalleDiagnostico - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one dental row that links a tooth code and a surface code to a service line. Here
    ''' the service correlative is passed as a string.
    ''' </summary>
    Public Function InsertaServiciosOdontologico(ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String _
            , ByVal c_nro_tip_docpago As String, ByVal c_nro_doc_pago As String, ByVal c_nro_correla_aten As Integer _
            , ByVal c_nro_correla_serproc_aten As String, ByVal c_cod_pieza_dent As String, ByVal c_cod_super_denta As String _
            , ByVal c_nro_recep_eps As String) As Integer

        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("InsertaServicioOdontologico")
            db.AddInParameter(cmd, "c_nro_ruc_presta_servi", DbType.String, c_nro_ruc_presta_servi)
            db.AddInParameter(cmd, "c_nro_sede_presta_servi", DbType.String, c_nro_sede_presta_servi)
            db.AddInParameter(cmd, "c_nro_tip_docpago", DbType.String, c_nro_tip_docpago)
            db.AddInParameter(cmd, "c_nro_doc_pago", DbType.String, c_nro_doc_pago)
            ' The detail correlative is declared Int16 for this procedure, so it must lie between
            ' -32768 and 32767.
            db.AddInParameter(cmd, "c_nro_correla_aten", DbType.Int16, c_nro_correla_aten)
            db.AddInParameter(cmd, "c_nro_correla_serproc_aten", DbType.String, c_nro_correla_serproc_aten)
            db.AddInParameter(cmd, "c_cod_pieza_dent", DbType.String, c_cod_pieza_dent)
            db.AddInParameter(cmd, "c_cod_super_denta", DbType.String, c_cod_super_denta)
            db.AddInParameter(cmd, "c_nro_recep_eps", DbType.String, c_nro_recep_eps)

            If bIniTrTEDEF Then
                InsertaServiciosOdontologico = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                InsertaServiciosOdontologico = db.ExecuteNonQuery(cmd)
            End If

        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaServiciosOdontologico - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Records one validation error against an invoice through procedure InsertaErrores. The row
    ''' carries the detail and attention correlatives, the file name, and the send and
    ''' document-status indicators.
    ''' </summary>
    Public Function InsertaErrores(ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String _
                , ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal nombre_archivo As String, ByVal v_c_nro_corre_presta As Integer _
                , ByVal v_c_nro_corre_ate As Integer, ByVal v_i_envia As Integer, ByVal v_i_estado_doc As Integer, ByVal v_obs_externa As String) As Integer
        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("InsertaErrores")
            db.AddInParameter(cmd, "v_C_NRO_RUC_PRESTA_SERVI", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "v_C_NRO_SEDE_PRESTA_SERVI", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "v_C_NRO_TIP_DOCPAGO", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "v_IDFACTURA", DbType.String, IDFACTURA)
            db.AddInParameter(cmd, "v_FECHAREGISTRO", DbType.String, FECHAREGISTRO)
            db.AddInParameter(cmd, "v_DESCRIPCION", DbType.String, DESCRIPCION)
            db.AddInParameter(cmd, "v_OBSERVACIONES", DbType.String, OBSERVACIONES)
            db.AddInParameter(cmd, "v_nombrefile", DbType.String, nombre_archivo)


            db.AddInParameter(cmd, "v_c_nro_corre_presta", DbType.Int32, v_c_nro_corre_presta)
            db.AddInParameter(cmd, "v_c_nro_corre_ate", DbType.Int32, v_c_nro_corre_ate)
            db.AddInParameter(cmd, "v_i_envia", DbType.Int32, v_i_envia)
            db.AddInParameter(cmd, "v_i_estado_doc", DbType.Int32, v_i_estado_doc)
            db.AddInParameter(cmd, "v_obs_externa", DbType.String, v_obs_externa)

            ' Always runs on its own connection and never in trTEDEF, so error rows stay stored
            ' even when the TEDEF transaction is later rolled back.
            InsertaErrores = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaErrores - Errores: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns a table with dt's columns that holds only the rows whose idFactura equals the given
    ''' id, sorted by that column. An empty dt, or no match, yields an empty table with the same
    ''' schema; dt itself is not changed.
    ''' </summary>
    Public Function SelectDataTable(ByVal dt As DataTable, ByVal idFactura As String) As DataTable
        Dim dtFiltro As DataTable

        dtFiltro = dt.Clone

        If dt.Rows.Count > 0 Then
            ' Doubling single quotes keeps the id a literal in the filter: an id of A'1 becomes
            ' idFactura='A''1'. dt must have an idFactura column, or Select throws.
            Dim arr() As DataRow = dt.Select("idFactura='" & Replace(idFactura, "'", "''") & "'", "idFactura")
            For Each dr As DataRow In arr
                ' ImportRow copies values and row state into the new table, since a DataRow cannot
                ' belong to two tables.
                dtFiltro.ImportRow(dr)
            Next
        End If

        Return dtFiltro
    End Function

    ''' <summary>
    ''' Returns a schema copy of dt holding the rows whose idFactura is the text 12. Unlike
    ''' SelectDataTable, it takes no id argument and does not sort.
    ''' </summary>
    Public Function AgrupaDataTable(ByVal dt As DataTable) As DataTable
        Dim dtFiltro As DataTable
        dtFiltro = dt.Clone

        Dim arr() As DataRow = dt.Select("idFactura='" & 12 & "'")
        For Each dr As DataRow In arr
            dtFiltro.ImportRow(dr)
        Next
        Return dtFiltro
    End Function

    ''' <summary>
    ''' Records a processed file name and date through procedure InsertaArchivos and returns
    ''' ExecuteNonQuery's result.
    ''' </summary>
    Public Function InsertaArchivosProcesados(ByVal xnombreFile As String, ByVal xfechaFile As String, ByVal xnum As Integer) As Integer
        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("InsertaArchivos")
            db.AddInParameter(cmd, "xnombreFile", DbType.String, xnombreFile)
            db.AddInParameter(cmd, "xfecha", DbType.String, xfechaFile)
            ' The last argument of AddOutParameter is a size, so xnum's value only sizes the
            ' output parameter; the returned value is not read here.
            db.AddOutParameter(cmd, "xnum", DbType.Int32, xnum)

            InsertaArchivosProcesados = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaArchivosProcesados - Errores: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Asks procedure VEXISTE_ARCHIVO about a file name and returns its xsalida output. The meaning
    ''' of the returned number is set by the procedure; xnum again only gives the output parameter's
    ''' size.
    ''' </summary>
    Public Function ValidaExisteArchivos(ByVal xnombreFile As String, ByVal xnum As Integer) As Integer
        Try
            Dim xsalida As Integer = 0
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("VEXISTE_ARCHIVO")
            db.AddInParameter(cmd, "xNombreFile", DbType.String, xnombreFile)
            db.AddOutParameter(cmd, "xsalida", DbType.Int32, xnum)

            db.ExecuteNonQuery(cmd)
            ' Output values can be read only after execution. The Object is converted to Integer
            ' at run time, so a NULL output (DBNull) raises InvalidCastException, which is logged
            ' and rethrown.
            xsalida = db.GetParameterValue(cmd, "xsalida")
            ValidaExisteArchivos = xsalida
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("ValidaExisteArchivos - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Asks VEXISTE_ERROR about the invoice key plus the prestation and attention ids and returns
    ''' its xsalida output. The xsalida argument first sets the output parameter's size and is then
    ''' overwritten with the result.
    ''' </summary>
    Public Function ValidaExisteError(ByVal xC_NRO_RUC_PRESTA_SERVI As String, ByVal xC_NRO_SEDE_PRESTA_SERVI As String, ByVal xC_NRO_TIP_DOCPAGO As String, ByVal xIDFACTURA As String, ByVal xIdPrestacion As Integer, ByVal xIdAtencion As Integer, ByVal xsalida As Integer) As Integer
        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("VEXISTE_ERROR")
            db.AddInParameter(cmd, "xC_NRO_RUC_PRESTA_SERVI", DbType.String, xC_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "xC_NRO_SEDE_PRESTA_SERVI", DbType.String, xC_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "xC_NRO_TIP_DOCPAGO", DbType.String, xC_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "xIDFACTURA", DbType.String, xIDFACTURA)
            db.AddInParameter(cmd, "xIdPrestacion", DbType.Int32, xIdPrestacion)
            db.AddInParameter(cmd, "xIdAtencion", DbType.Int32, xIdAtencion)
            db.AddOutParameter(cmd, "xsalida", DbType.Int32, xsalida)

            db.ExecuteNonQuery(cmd)
            xsalida = db.GetParameterValue(cmd, "xsalida")

            Return xsalida
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("ValidaExisteError - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try


    End Function

    ''' <summary>
    ''' Same pattern for the four-part invoice key through VEXISTE_FACTURA: xsalida sizes the output
    ''' and then holds the returned value.
    ''' </summary>
    Public Function ValidaExisteFactura(ByVal xc_nro_ruc_presta_servi As String, ByVal xc_nro_sede_presta_servi As String, ByVal xc_nro_tip_docpago As String _
            , ByVal xc_nro_doc_pago As String, ByVal xsalida As Integer) As Integer


        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("VEXISTE_FACTURA")
            db.AddInParameter(cmd, "xc_nro_ruc_presta_servi", DbType.String, xc_nro_ruc_presta_servi)
            db.AddInParameter(cmd, "xc_nro_sede_presta_servi", DbType.String, xc_nro_sede_presta_servi)
            db.AddInParameter(cmd, "xc_nro_tip_docpago", DbType.String, xc_nro_tip_docpago)
            db.AddInParameter(cmd, "xc_nro_doc_pago", DbType.String, xc_nro_doc_pago)
            db.AddOutParameter(cmd, "xsalida", DbType.Int32, xsalida)

            db.ExecuteNonQuery(cmd)
            xsalida = db.GetParameterValue(cmd, "xsalida")
            Return xsalida
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("ValidaExisteFactura - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns the current local time as six digits HHmmss on a 24-hour clock. At 9:05:30 each part
    ''' is padded to two digits, giving "090530".
    ''' </summary>
    Public Function Tiempo() As String
        Dim vhora As Integer
        Dim shora As String
        Dim vminutos As Integer
        Dim sminutos As String
        Dim vsegundos As Integer
        Dim ssegundos As String

        Try
            'Obtiene el tiempo la hora
            vhora = Now.Hour
            vminutos = Now.Minute
            'Obtiene los segundos
            vsegundos = Now.Second

            ' Trabaja con la hora
            If Len(CStr(vhora)) = 1 Then
                shora = "0" & vhora
            Else
                shora = CStr(vhora)
            End If

            ' Trabaja con los minutos
            If Len(CStr(vminutos)) = 1 Then
                sminutos = "0" & vminutos
            Else
                sminutos = CStr(vminutos)
            End If

            'Trabaja con los segundos
            If Len(CStr(vsegundos)) = 1 Then
                ssegundos = "0" & vsegundos
            Else
                ssegundos = CStr(vsegundos)
            End If

            Return shora & sminutos & ssegundos
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns fecha as eight characters yyyymmdd, with month and day padded to two digits; for
    ''' example, month 3 and day 7 give "03" and "07".
    ''' </summary>
    Public Function CstrFecha(ByVal fecha As Date) As String
        Dim vaño As Integer
        Dim saño As String
        Dim vmes As Integer
        Dim smes As String
        Dim vdia As Integer
        Dim sdia As String

        Try
            ' RESCATA LAS PARTES DE LA FECHA
            vaño = fecha.Year

            vmes = fecha.Month

            vdia = fecha.Day

            'TRABAJA CON EL AÑO
            If Len(CStr(vaño)) < 4 Then
                saño = "000" & vaño
            Else
                saño = CStr(vaño)
            End If

            'TRABAJA CON EL MES
            If Len(CStr(vmes)) = 1 Then
                smes = "0" & vmes
            Else
                smes = CStr(vmes)
            End If

            'TRABAJA CON EL DIA
            If Len(CStr(vdia)) = 1 Then
                sdia = "0" & vdia
            Else
                sdia = CStr(vdia)
            End If

            'ARMA LA FECHA EN FORMATO INTERNO
            Return saño & smes & sdia

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Left-pads iNum with zeros to iLimit characters. For example, (42, 5) gives "00042". A
    ''' minus sign counts toward the length, and a number already as long is returned as it is.
    ''' </summary>
    Public Function LlenaCeros(ByVal iNum As Integer, ByVal iLimit As Integer) As String
        Dim sCeros As String
        Dim i As Integer
        Dim iLarge As Integer

        Try
            iLarge = iNum.ToString.Length
            sCeros = ""

            ' iLimit minus the length zeros are prefixed. For (-7, 4) the text "-7" has length 2,
            ' so two zeros go in front of the sign, giving "00-7".
            If iLarge < iLimit Then
                For i = 1 To iLimit - iLarge
                    sCeros = sCeros & "0"
                Next
                sCeros = sCeros & iNum.ToString
            Else
                sCeros = iNum.ToString
            End If

            Return sCeros
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes one accounting interface row through procedure InsertaINTRFAZ_COA_TEDEF on db, inside
    ''' trTEDEF when that transaction is open. Company, branch, section, condition and load flag
    ''' arrive as text and are parsed to integers, so blank or non-numeric text raises
    ''' FormatException, which is logged and rethrown before anything is sent.
    ''' </summary>
    Public Function InsertaINTRFAZ_COA_TEDEF(ByVal COMPANIA As String, ByVal SUCURSAL As String, ByVal SECCION As String _
        , ByVal SERIE As String, ByVal NMRO_DCMNTO As String, ByVal TPO_DCMNTO As String _
        , ByVal MONEDA As String, ByVal FCHA_EMSION As String, ByVal FCHA_VNCMNTO As String _
        , ByVal FCHA_TRMTE As String, ByVal MONTO_OPGR As Double, ByVal IGV_OPGR As Double, _
    ByVal MONTO_OPNG As Double, ByVal IGV_OPNG As Double, ByVal TOTAL As Double, _
   ByVal RUC As String, ByVal CONDICION As String, ByVal MONTO_ADSIVG As Double, _
    ByVal USRIO_CRDOR As String, ByVal IR As Double, ByVal TPO_DCMNTO_RFRNCIA As String, _
    ByVal NMRO_SRIE_RFRNCIA As String, ByVal NMRO_DCMNTO_RFRNCIA As String, ByVal CUENTA_CONTABLE As String, _
    ByVal CIIU As String, ByVal FLAG_DTRCCION As String, ByVal MNTO_DTRCCION As Double, _
    ByVal FLAG_CRGA As String, ByVal TPO_ACTLZCION As String, ByVal MNSJE_ERROR As String, _
    ByVal ESTDO_APRBCION As String, ByVal FCHA_CRCION As String, _
    ByVal FCHA_TRMNO As String, ByVal OBSERVACIONES As String, ByVal FCHA_VLDEZ_IMPRSION As String, _
   ByVal TPO_RFRNCIA As String, ByVal FCHA_APRBCION As String, ByVal GLOSA As String, ByVal lote_tedef As String, ByVal cod_proveedor As Long) As Integer


        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("InsertaINTRFAZ_COA_TEDEF")
            db.AddInParameter(cmd, "COMPANIA", DbType.Int16, Integer.Parse(COMPANIA))
            db.AddInParameter(cmd, "SUCURSAL", DbType.Int16, Integer.Parse(SUCURSAL))
            db.AddInParameter(cmd, "SECCION", DbType.Int16, Integer.Parse(SECCION))
            db.AddInParameter(cmd, "SERIE", DbType.String, SERIE)
            db.AddInParameter(cmd, "NMRO_DCMNTO", DbType.String, NMRO_DCMNTO)
            db.AddInParameter(cmd, "TPO_DCMNTO", DbType.String, TPO_DCMNTO)
            db.AddInParameter(cmd, "MONEDA", DbType.String, MONEDA)
            ' Dates arrive as yyyy-mm-dd text and are turned into dd-MON-yyyy strings by
            ' fechaToORACLE. An empty date becomes that method's fixed fallback rather than NULL.
            db.AddInParameter(cmd, "FCHA_EMSION", DbType.Date, fechaToORACLE(FCHA_EMSION))
            db.AddInParameter(cmd, "FCHA_VNCMNTO", DbType.Date, fechaToORACLE(FCHA_VNCMNTO))
            db.AddInParameter(cmd, "FCHA_TRMTE", DbType.Date, fechaToORACLE(FCHA_TRMTE))
            db.AddInParameter(cmd, "MONTO_OPGR", DbType.Double, MONTO_OPGR)
            db.AddInParameter(cmd, "IGV_OPGR", DbType.Double, IGV_OPGR)
            db.AddInParameter(cmd, "MONTO_OPNG", DbType.Double, MONTO_OPNG)
            db.AddInParameter(cmd, "IGV_OPNG", DbType.Double, IGV_OPNG)
            db.AddInParameter(cmd, "TOTAL", DbType.Double, TOTAL)
            db.AddInParameter(cmd, "RUC", DbType.String, RUC)
            db.AddInParameter(cmd, "CONDICION", DbType.Int16, Integer.Parse(CONDICION))
            db.AddInParameter(cmd, "MONTO_ADSIVG", DbType.Double, MONTO_ADSIVG)
            db.AddInParameter(cmd, "USRIO_CRDOR", DbType.String, USRIO_CRDOR)
            db.AddInParameter(cmd, "IR", DbType.Double, IR)
            ' The reference type decides for all three reference fields: when it is blank, series
            ' and number are sent as NULL too, even if values were supplied for them.
            If Trim(TPO_DCMNTO_RFRNCIA) = "" Then
                db.AddInParameter(cmd, "TPO_DCMNTO_RFRNCIA", DbType.String, DBNull.Value)
                db.AddInParameter(cmd, "NMRO_SRIE_RFRNCIA", DbType.String, DBNull.Value)
                db.AddInParameter(cmd, "NMRO_DCMNTO_RFRNCIA", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "TPO_DCMNTO_RFRNCIA", DbType.String, TPO_DCMNTO_RFRNCIA)
                db.AddInParameter(cmd, "NMRO_SRIE_RFRNCIA", DbType.String, NMRO_SRIE_RFRNCIA)
                db.AddInParameter(cmd, "NMRO_DCMNTO_RFRNCIA", DbType.String, NMRO_DCMNTO_RFRNCIA)
            End If
            db.AddInParameter(cmd, "CUENTA_CONTABLE", DbType.String, CUENTA_CONTABLE)
            db.AddInParameter(cmd, "CIIU", DbType.Int32, DBNull.Value)
            db.AddInParameter(cmd, "FLAG_DTRCCION", DbType.String, FLAG_DTRCCION)
            db.AddInParameter(cmd, "MNTO_DTRCCION", DbType.Double, MNTO_DTRCCION)
            db.AddInParameter(cmd, "FLAG_CRGA", DbType.Int16, Integer.Parse(FLAG_CRGA))
            db.AddInParameter(cmd, "TPO_ACTLZCION", DbType.String, TPO_ACTLZCION)
            db.AddInParameter(cmd, "MNSJE_ERROR", DbType.String, MNSJE_ERROR)
            db.AddInParameter(cmd, "ESTDO_APRBCION", DbType.String, ESTDO_APRBCION)
            db.AddInParameter(cmd, "FCHA_CRCION", DbType.Date, fechaToORACLE(FCHA_CRCION))
            db.AddInParameter(cmd, "FCHA_TRMNO", DbType.Date, fechaToORACLE(FCHA_TRMNO))
            ' Observations, like the batch number below, become NULL when they are Nothing, empty
            ' or only spaces.
            If Trim(OBSERVACIONES) = "" Then
                db.AddInParameter(cmd, "OBSERVACIONES", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "OBSERVACIONES", DbType.String, OBSERVACIONES)
            End If
            db.AddInParameter(cmd, "FCHA_VLDEZ_IMPRSION", DbType.Date, fechaToORACLE(FCHA_VLDEZ_IMPRSION))
            db.AddInParameter(cmd, "TPO_RFRNCIA", DbType.String, TPO_RFRNCIA)
            ' The approval date is the only date here that becomes NULL when blank; every other
            ' date goes through fechaToORACLE and its fallback.
            If Trim(FCHA_APRBCION) = "" Then
                db.AddInParameter(cmd, "FCHA_APRBCION", DbType.Date, DBNull.Value)
            Else
                db.AddInParameter(cmd, "FCHA_APRBCION", DbType.Date, fechaToORACLE(FCHA_APRBCION))
            End If
            db.AddInParameter(cmd, "GLOSA", DbType.String, GLOSA)
            If Trim(lote_tedef) = "" Then
                db.AddInParameter(cmd, "plote_tedef", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "plote_tedef", DbType.String, lote_tedef)
            End If

            db.AddInParameter(cmd, "pProveedor", DbType.Int64, cod_proveedor)

            If bIniTrTEDEF Then
                InsertaINTRFAZ_COA_TEDEF = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                InsertaINTRFAZ_COA_TEDEF = db.ExecuteNonQuery(cmd)
            End If

        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("InsertaINTRFAZ_COA_TEDEF - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Sends the same accounting entry to procedure POS5I900 on db2 and returns "flag-message".
    ''' It runs inside trINSUNIX when that transaction is open. Unlike the interface
    ''' insert, it takes no FLAG_CRGA or creation and end dates, because the load flag comes
    ''' back as an output.
    ''' </summary>
    Public Function execSP_POS5I900(ByVal COMPANIA As String, ByVal SUCURSAL As String, ByVal SECCION As String _
        , ByVal SERIE As String, ByVal NMRO_DCMNTO As String, ByVal TPO_DCMNTO As String _
        , ByVal MONEDA As String, ByVal FCHA_EMSION As String, ByVal FCHA_VNCMNTO As String _
        , ByVal FCHA_TRMTE As String, ByVal MONTO_OPGR As Double, ByVal IGV_OPGR As Double, _
    ByVal MONTO_OPNG As Double, ByVal IGV_OPNG As Double, ByVal TOTAL As Double, _
   ByVal RUC As String, ByVal CONDICION As String, ByVal MONTO_ADSIVG As Double, _
    ByVal USRIO_CRDOR As String, ByVal IR As Double, ByVal TPO_DCMNTO_RFRNCIA As String, _
    ByVal NMRO_SRIE_RFRNCIA As String, ByVal NMRO_DCMNTO_RFRNCIA As String, ByVal CUENTA_CONTABLE As String, _
    ByVal CIIU As String, ByVal FLAG_DTRCCION As String, ByVal MNTO_DTRCCION As Double, _
    ByVal TPO_ACTLZCION As String, ByVal MNSJE_ERROR As String, ByVal FCHA_VLDEZ_IMPRSION As String, _
   ByVal TPO_RFRNCIA As String, ByVal OBSERVACIONES As String, ByVal ESTDO_APRBCION As String, _
    ByVal FCHA_APRBCION As String, ByVal GLOSA As String, ByVal lote_tedef As String, ByVal cod_proveedor As Long) As String
        Try
            ' These parameter names carry a p prefix, and the adjusted amount is named
            ' pMONTO_ADSIGV, following POS5I900's own signature rather than the interface
            ' procedure's.
            Dim cmd As OracleClient.OracleCommand = db2.GetStoredProcCommand("POS5I900")
            db2.AddInParameter(cmd, "pCOMPANIA", DbType.Int16, Integer.Parse(COMPANIA))
            db2.AddInParameter(cmd, "pSUCURSAL", DbType.Int16, Integer.Parse(SUCURSAL))
            db2.AddInParameter(cmd, "pSECCION", DbType.Int16, Integer.Parse(SECCION))
            db2.AddInParameter(cmd, "pSERIE", DbType.String, SERIE)
            db2.AddInParameter(cmd, "pNMRO_DCMNTO", DbType.String, NMRO_DCMNTO)
            db2.AddInParameter(cmd, "pTPO_DCMNTO", DbType.String, TPO_DCMNTO)
            db2.AddInParameter(cmd, "pMONEDA", DbType.String, MONEDA)
            db2.AddInParameter(cmd, "pFCHA_EMSION", DbType.Date, fechaToORACLE(FCHA_EMSION))
            db2.AddInParameter(cmd, "pFCHA_VNCMNTO", DbType.Date, fechaToORACLE(FCHA_VNCMNTO))
            db2.AddInParameter(cmd, "pFCHA_TRMTE", DbType.Date, fechaToORACLE(FCHA_TRMTE))
            db2.AddInParameter(cmd, "pMONTO_OPGR", DbType.Double, MONTO_OPGR)
            db2.AddInParameter(cmd, "pIGV_OPGR", DbType.Double, IGV_OPGR)
            db2.AddInParameter(cmd, "pMONTO_OPNG", DbType.Double, MONTO_OPNG)
            db2.AddInParameter(cmd, "pIGV_OPNG", DbType.Double, IGV_OPNG)
            db2.AddInParameter(cmd, "pTOTAL", DbType.Double, TOTAL)
            db2.AddInParameter(cmd, "pRUC", DbType.String, RUC)
            db2.AddInParameter(cmd, "pCONDICION", DbType.Int16, Integer.Parse(CONDICION))
            db2.AddInParameter(cmd, "pMONTO_ADSIGV", DbType.Double, MONTO_ADSIVG)
            db2.AddInParameter(cmd, "pUSRIO_CRDOR", DbType.String, USRIO_CRDOR)
            db2.AddInParameter(cmd, "pIR", DbType.Double, IR)
            If Trim(TPO_DCMNTO_RFRNCIA) = "" Then
                db2.AddInParameter(cmd, "pTPO_DCMNTO_RFRNCIA", DbType.String, DBNull.Value)
                db2.AddInParameter(cmd, "pNMRO_SRIE_RFRNCIA", DbType.String, DBNull.Value)
                db2.AddInParameter(cmd, "pNMRO_DCMNTO_RFRNCIA", DbType.String, DBNull.Value)
            Else
                db2.AddInParameter(cmd, "pTPO_DCMNTO_RFRNCIA", DbType.String, TPO_DCMNTO_RFRNCIA)
                db2.AddInParameter(cmd, "pNMRO_SRIE_RFRNCIA", DbType.String, NMRO_SRIE_RFRNCIA)
                db2.AddInParameter(cmd, "pNMRO_DCMNTO_RFRNCIA", DbType.String, NMRO_DCMNTO_RFRNCIA)
            End If
            db2.AddInParameter(cmd, "pCUENTA_CONTABLE", DbType.String, CUENTA_CONTABLE)
            db2.AddInParameter(cmd, "pCIIU", DbType.Int32, DBNull.Value)
            db2.AddInParameter(cmd, "pFLAG_DTRCCION", DbType.String, FLAG_DTRCCION)
            db2.AddInParameter(cmd, "pMNTO_DTRCCION", DbType.Double, MNTO_DTRCCION)
            db2.AddInParameter(cmd, "pTPO_ACTLZCION", DbType.String, TPO_ACTLZCION)
            ' The load flag and the message come back as output parameters; the trailing numbers
            ' are their sizes, 1 and 255.
            db2.AddOutParameter(cmd, "pFlag_crga", DbType.Int16, 1)
            db2.AddOutParameter(cmd, "pMNSJE_ERROR", DbType.String, 255)
            db2.AddInParameter(cmd, "pFCHA_VLDEZ_IMPRSION", DbType.Date, fechaToORACLE(FCHA_VLDEZ_IMPRSION))
            db2.AddInParameter(cmd, "pTPO_RFRNCIA", DbType.String, TPO_RFRNCIA)
            If Trim(OBSERVACIONES) = "" Then
                db2.AddInParameter(cmd, "pOBSERVACIONES", DbType.String, DBNull.Value)
            Else
                db2.AddInParameter(cmd, "pOBSERVACIONES", DbType.String, OBSERVACIONES)
            End If
            db2.AddInParameter(cmd, "pESTDO_APRBCION", DbType.String, ESTDO_APRBCION)
            If Trim(FCHA_APRBCION) = "" Then
                db.AddInParameter(cmd, "pFCHA_APRBCION", DbType.Date, DBNull.Value)
            Else
                db.AddInParameter(cmd, "pFCHA_APRBCION", DbType.Date, fechaToORACLE(FCHA_APRBCION))
            End If
            db2.AddInParameter(cmd, "pGLOSA", DbType.String, GLOSA)
            If Trim(lote_tedef) = "" Then
                db2.AddInParameter(cmd, "plote_tedef", DbType.String, DBNull.Value)
            Else
                db2.AddInParameter(cmd, "plote_tedef", DbType.String, lote_tedef)
            End If

            db2.AddInParameter(cmd, "pProveedor", DbType.Int64, cod_proveedor)

            ' Outputs are read only after ExecuteNonQuery returns, whether or not the call ran in
            ' trINSUNIX.
            If bIniTrINSUNIX Then
                db2.ExecuteNonQuery(cmd, trINSUNIX)
            Else
                db2.ExecuteNonQuery(cmd)
            End If
            ' The result is flag, dash, message: flag 0 with message OK gives "0-OK", and a NULL
            ' message gives "0-" because DBNull prints as empty. Mid keeps at most 257 characters,
            ' and RTrim then drops trailing blanks.
            Dim respuesta As String = db2.GetParameterValue(cmd, "pFlag_crga").ToString
            respuesta = Trim(respuesta) + "-" + db2.GetParameterValue(cmd, "pMNSJE_ERROR").ToString
            respuesta = RTrim(Mid(respuesta, 1, 257))
            Return respuesta

        Catch ex As Exception

            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("execSP_POS5I900 - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Turns text laid out as yyyy-mm-dd into dd-MON-yyyy with an English month abbreviation.
    ''' Characters 1 to 4 give the year, 6 to 7 the month and 9 to 10 the day. Only the month is
    ''' parsed, so a non-numeric month throws FormatException, while the other parts are copied as
    ''' they are.
    ''' </summary>
    Public Function fechaToORACLE(ByVal dato As String) As String
        Dim dia As String = ""
        Dim mes As String = ""
        Dim year As String = ""
        Dim fechaORA As String = ""
        If Len(dato) > 0 Then
            dia = Mid(dato, 9, 2)
            ' A month number outside 1 to 12 matches no case and leaves mes empty, so the result
            ' has two dashes in a row between day and year.
            Select Case Integer.Parse(Mid(dato, 6, 2))
                Case 1
                    mes = "JAN"
                Case 2
                    mes = "FEB"
                Case 3
                    mes = "MAR"
                Case 4
                    mes = "APR"
                Case 5
                    mes = "MAY"
                Case 6
                    mes = "JUN"
                Case 7
                    mes = "JUL"
                Case 8
                    mes = "AUG"
                Case 9
                    mes = "SEP"
                Case 10
                    mes = "OCT"
                Case 11
                    mes = "NOV"
                Case 12
                    mes = "DEC"
            End Select
            year = Mid(dato, 1, 4)
        Else
            ' Empty or Nothing input (Len of Nothing is 0) yields the fixed parts 01, 01 and 1990,
            ' with a numeric month rather than an abbreviation.
            dia = "01"
            mes = "01"
            year = "1990"
        End If
        fechaORA = dia & "-" & mes & "-" & year
        Return fechaORA
    End Function

    ''' <summary>
    ''' Looks up a claim by authorization number through sp_getDatosVTIME on db3 and returns
    ''' "0|0|branch[policy]certificate". When no branch comes back, the parts become underscores,
    ''' giving "0|0|_[_]_". Each call appends a timestamp and a result line to sp_getDatosVTIME.txt.
    ''' </summary>
    Public Function sp_getDatosVTIME(ByVal C_NRO_DOC_AUTORI_PRESTA As String) As String
        Dim l_branch As String = ""
        Dim l_certif As String = ""
        Dim l_policy As String = ""
        Dim resultado As String = ""

        ' The log is opened before the Try, so a failure to open it escapes without any log entry.
        Dim flog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\sp_getDatosVTIME.txt", True)
        flog.WriteLine(String.Concat(Microsoft.VisualBasic.Day(Now).ToString, "/", Month(Now).ToString, "/", Year(Now).ToString, " ", Hour(Now).ToString, ":", Minute(Now).ToString, ":", Second(Now).ToString))

        Try
            Dim cmd As OracleClient.OracleCommand = db3.GetStoredProcCommand("sp_getDatosVTIME")
            ' The authorization number must parse as Long. Text such as "" or "A12" throws
            ' FormatException inside the Try, which writes the error line and rethrows.
            db3.AddInParameter(cmd, "NCLAIM", DbType.Int64, Long.Parse(C_NRO_DOC_AUTORI_PRESTA))
            ' The trailing numbers are output sizes. Values are read back with ToString, so a NULL
            ' output becomes empty text.
            db3.AddOutParameter(cmd, "l_branch", DbType.Int32, 3)
            db3.AddOutParameter(cmd, "l_certif", DbType.Int32, 10)
            db3.AddOutParameter(cmd, "l_policy", DbType.Int32, 10)

            db3.ExecuteNonQuery(cmd)

            l_branch = Trim(db3.GetParameterValue(cmd, "l_branch").ToString)
            l_certif = Trim(db3.GetParameterValue(cmd, "l_certif").ToString)
            l_policy = Trim(db3.GetParameterValue(cmd, "l_policy").ToString)
            If Len(Trim(l_branch)) = 0 Then
                resultado = "0|0|_[_]_"
            Else
                ' For example, branch 66, policy 1234 and certificate 7 give "0|0|66[1234]7".
                resultado = "0|0|" & l_branch & "[" & l_policy & "]" & l_certif
                resultado = Trim(resultado)
            End If
            flog.WriteLine(" SE EJECUTO SP OK. Se uso N° de Autorizacion:|" & C_NRO_DOC_AUTORI_PRESTA & "| - RESULTADO:|" & resultado & "|")
            flog.Close()
            flog = Nothing
            Return resultado
        Catch ex As Exception
            ' resultado is rebuilt here, but the exception is still rethrown, so callers receive
            ' the exception and not this string.
            resultado = "1|-1|ERROR AL EJECUTAR SP reaclaimclient"
            flog.WriteLine(" ERROR AL EJECUTAR SP reaclaimclient. Se Uso N° de Autorizacion:|" & C_NRO_DOC_AUTORI_PRESTA & "| - Error: " & ex.Message)
            flog.Close()
            flog = Nothing
            Throw ex
        End Try



    End Function

    ''' <summary>
    ''' Looks up a claim through procedure sp_tedef_stro over an OleDb connection whose string comes
    ''' from the ConexionInformix app setting. It returns "0|0|branch[policy]certificate" when the
    ''' status column is "0", using "_" for blank parts, or "1|status|_[_]_" otherwise. A
    ''' timestamped log goes to sp_tedef_stro.txt.
    ''' </summary>
    Public Function sp_tedef_stro(ByVal C_NRO_DOC_AUTORI_PRESTA As String) As String

        Dim cn As New Data.OleDb.OleDbConnection
        Dim statusE As String = ""
        Dim resultado As String

        Dim flog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\sp_tedef_stro.txt", True)
        flog.WriteLine(String.Concat(Microsoft.VisualBasic.Day(Now).ToString, "/", Month(Now).ToString, "/", Year(Now).ToString, " ", Hour(Now).ToString, ":", Minute(Now).ToString, ":", Second(Now).ToString))

        Dim Configuracion As Configuration = Nothing
        Try
            Configuracion = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
            ' A missing ConexionInformix setting makes Settings return Nothing, and this line
            ' throws. The first Catch then logs, closes the log and rethrows, so the second Try
            ' never runs.
            cn.ConnectionString = Configuracion.AppSettings.Settings("ConexionInformix").Value.Trim()
            cn.Open()
            flog.WriteLine(" Conexion OK")
        Catch ex As Exception
            cn = Nothing
            flog.WriteLine(" Problemas de Conexion " & ex.Message)
            flog.Close()
            flog = Nothing
            Throw ex
        Finally
            If Not Configuracion Is Nothing Then Configuracion = Nothing
        End Try
        Try
            Dim dtres As New Data.DataTable("Resultados")
            dtres.Columns.Add("l_branch")
            dtres.Columns.Add("l_certif")
            dtres.Columns.Add("l_policy")
            dtres.Columns.Add("l_flag")
            ' OleDb binds the ? placeholder by position, so the name NCLAIM given below is not
            ' matched to anything; only the order in which parameters are added counts.
            Dim sql As String = "execute procedure sp_tedef_stro (?)"
            Dim da As New Data.OleDb.OleDbDataAdapter(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("NCLAIM", C_NRO_DOC_AUTORI_PRESTA)
            ' This line is written before the procedure runs; the command executes only when Fill
            ' is called below.
            flog.WriteLine("Se ejecuto SP OK")

            Dim ds As New Data.DataSet
            Dim drt As Data.DataRow
            Try
                da.Fill(ds, "Resultados")
                ' When the procedure returns no rows, resultado is never assigned and the function
                ' returns Nothing.
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Every returned row overwrites resultado, so when the procedure returns
                    ' several rows only the last one is returned. The rows copied into dtres
                    ' are not what the function returns.
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        drt = dtres.NewRow
                        ' Columns are copied by position, so the procedure's first four result
                        ' columns must arrive in the order l_branch, l_certif, l_policy, l_flag.
                        drt(0) = ds.Tables(0).Rows(i)(0)
                        drt(1) = ds.Tables(0).Rows(i)(1)
                        drt(2) = ds.Tables(0).Rows(i)(2)
                        drt(3) = ds.Tables(0).Rows(i)(3)
                        statusE = Trim(drt(3).ToString)
                        If statusE = "0" Then
                            ' The string is built as branch, then [policy], then certificate.
                            ' Status "0" with branch 66, blank policy and certificate 7 gives
                            ' "0|0|66[_]7".
                            resultado = "0|" & statusE & "|" & IIf(Trim(drt(0).ToString) = "", "_", drt(0).ToString)
                            resultado = Trim(resultado) & "[" & IIf(Trim(drt(2).ToString) = "", "_", drt(2).ToString)
                            resultado = Trim(resultado) & "]" & IIf(Trim(drt(1).ToString) = "", "_", drt(1).ToString)
                            resultado = Trim(resultado)
                        Else
                            ' Any other status, including an empty one, gives "1|", the status and
                            ' the underscore parts; status 2 gives "1|2|_[_]_".
                            resultado = "1|" & statusE & "|_[_]_"
                        End If
                        dtres.Rows.Add(drt)
                    Next
                End If
                dtres = Nothing
                drt = Nothing
                ds = Nothing
                da = Nothing
                cn.Close()
                cn = Nothing
                flog.WriteLine(" TERMINO PROCESO OK. Se uso N° de Autorizacion:|" & Trim(C_NRO_DOC_AUTORI_PRESTA) & "|")
                flog.Close()
                flog = Nothing
                Return resultado
            Catch ex As Exception
                resultado = "1|-1|ERROR AL EJECUTAR SP sp_tedef_stro"
                flog.WriteLine(" ERROR AL CARGAR DATOS DE SP. Se Uso N° de Autorizacion:|" & Trim(C_NRO_DOC_AUTORI_PRESTA) & "| - " & ex.Message)
                flog.Close()
                flog = Nothing

                dtres = Nothing
                drt = Nothing
                ds = Nothing
                da = Nothing
                cn.Close()
                cn = Nothing
                Throw ex
            Finally
                ' After a normal return or the inner Catch, flog is already Nothing. This closes
                ' the log only on a path where neither of them closed it.
                If Not flog Is Nothing Then
                    flog.Close()
                    flog = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Reached when the inner Catch rethrows or when building the command fails. flog and
            ' cn may already be Nothing by then, so the checks avoid touching them again.
            resultado = "1|-1|ERROR AL EJECUTAR SP sp_tedef_stro"
            If Not flog Is Nothing Then
                flog.WriteLine(" sp_tedef_stro (Al ejecutar SP) - Error: " & ex.Message)
                flog.Close()
                flog = Nothing
            End If
            If Not cn Is Nothing Then
                cn.Close()
                cn = Nothing
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Maps a branch number to a section through sp_Ramo_Seccion and returns "0|" plus the section:
    ''' section 5 gives "0|5", and a NULL output gives "0|". Errors are logged and rethrown, so no
    ''' other status prefix is produced here.
    ''' </summary>
    Public Function sp_Ramo_Seccion(ByVal RAMO As String) As String
        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("sp_Ramo_Seccion")
            ' RAMO must parse as an Integer; blank or non-numeric text throws FormatException
            ' before the procedure runs.
            db.AddInParameter(cmd, "pRAMO", DbType.Int32, Integer.Parse(RAMO))
            db.AddOutParameter(cmd, "pSECCION", DbType.Int32, 10)
            db.ExecuteNonQuery(cmd)
            Dim resultado As String = "0|" + db.GetParameterValue(cmd, "pSECCION").ToString.Trim
            resultado = Trim(resultado)
            Return resultado
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("sp_Ramo_Seccion - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns "0|" plus the section that procedure getSeccion gives for the four-part invoice key.
    ''' NULL outputs and errors behave as in sp_Ramo_Seccion.
    ''' </summary>
    Public Function getSeccion(ByVal iC_NRO_RUC_PRESTA_SERVI As String, ByVal iC_NRO_SEDE_PRESTA_SERVI As String, ByVal iC_NRO_TIP_DOCPAGO As String, ByVal iC_NRO_DOC_PAGO As String) As String
        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("getSeccion")
            db.AddInParameter(cmd, "iC_NRO_RUC_PRESTA_SERVI", DbType.String, iC_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "iC_NRO_SEDE_PRESTA_SERVI", DbType.String, iC_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "iC_NRO_TIP_DOCPAGO", DbType.String, iC_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "iC_NRO_DOC_PAGO", DbType.String, iC_NRO_DOC_PAGO)
            db.AddOutParameter(cmd, "pSECCION", DbType.Int32, 10)
            db.ExecuteNonQuery(cmd)
            Dim resultado As String = db.GetParameterValue(cmd, "pSECCION").ToString
            resultado = "0|" + Trim(resultado)
            Return resultado
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("getSeccion - Error: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Records a file name, date and state through sp_registra_archivo_procesado and returns
    ''' ExecuteNonQuery's result. The n_result output is declared with size 0 and is not read back.
    ''' </summary>
    Public Function registra_archivo_procesado_int(ByVal p_vc_nombreFile As String, ByVal p_vc_fecha As String, ByVal p_vc_estado As String) As Integer
        Try
            Dim cmd As OracleClient.OracleCommand = db.GetStoredProcCommand("sp_registra_archivo_procesado")
            db.AddInParameter(cmd, "p_vc_nombreFile", DbType.String, p_vc_nombreFile)
            db.AddInParameter(cmd, "p_vc_fecha", DbType.String, p_vc_fecha)
            db.AddInParameter(cmd, "p_vc_estado", DbType.String, p_vc_estado)
            db.AddOutParameter(cmd, "n_result", DbType.Int32, 0)

            registra_archivo_procesado_int = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Dim falog As New IO.StreamWriter(My.Application.Info.DirectoryPath & "\InsertarDatos.txt", True)
            falog.WriteLine("registra_archivo_procesado_int - Errores: " & ex.Message)
            falog.Close()
            falog = Nothing
            Throw ex
        End Try
    End Function

End Class
