' Calls Oracle stored procedures that check document data and returns each procedure's output
' parameter to the caller. The constructor reads the "Oracle" connection string from the running
' executable's configuration and keeps an Enterprise Library OracleDatabase in db, which every
' method uses. Each method builds a stored-procedure command, binds its inputs by name, adds one
' output parameter, executes it and returns that output converted to the method's return type.
' Database errors are rethrown, while a failed connection setup is only reported in a message box.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data.Oracle
Imports System.Data.OracleClient
Public Class ValidaDRALARIA
    ''' <summary>
    ''' Stays Nothing if the constructor fails, and any method called then throws before reaching
    ''' the database.
    ''' </summary>
    Public db As Database = Nothing

    Public Sub New()
        'Conexion a la Base de datos.
        Dim Configuracion As System.Configuration.Configuration = Nothing

        Try
            ' Opens the .config file that belongs to the running executable's path.
            Configuracion = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Windows.Forms.Application.ExecutablePath)

            ' A missing "Oracle" entry makes the indexer return Nothing, so reading
            ' ConnectionString throws and lands in the Catch below.
            db = New OracleDatabase(Configuracion.ConnectionStrings.ConnectionStrings("Oracle").ConnectionString)

        Catch ex As Exception
            ' The error is shown but not rethrown, so construction completes with db left Nothing.
            MsgBox("Surgieron errores al intentar conectarse a la Base de Datos <ValidaDRALARIA.Oracle>." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Validador TEDEF")
        Finally
            If Configuracion IsNot Nothing Then
                Configuracion = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs procedure Prueba with no input parameters and returns its output xruc, read as text of
    ''' up to 11 characters.
    ''' </summary>
    Public Function VariableSalidaString(ByVal x As String) As String

        Try

            Dim Comm As OracleCommand = db.GetStoredProcCommand("Prueba")
            db.AddOutParameter(Comm, "xruc", DbType.String, 11)
            db.ExecuteNonQuery(Comm)
            Return db.GetParameterValue(Comm, "xruc")

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the integer code that BTSPRCVALCOR001 writes to xpmensaje for the given compania and
    ''' correntista values.
    ''' </summary>
    Public Function ValidaCorrentista(ByVal xpcompania As Integer, ByVal xpcorrentista As String, ByVal xpmensaje As Integer) As Integer
        Try


            Dim Comm As OracleCommand = db.GetStoredProcCommand("BTSPRCVALCOR001")
            db.AddInParameter(Comm, "xpcompania", DbType.Int32, xpcompania)
            db.AddInParameter(Comm, "xpcorrentista", DbType.String, xpcorrentista)
            ' For an output parameter the fourth argument is a size, so the caller's xpmensaje
            ' value only sets that size and is not sent to the procedure.
            db.AddOutParameter(Comm, "xpmensaje", DbType.Int32, xpmensaje)
            db.ExecuteNonQuery(Comm)
            Return db.GetParameterValue(Comm, "xpmensaje")

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Consulta de Fechas 
    Public Function ValidaFechas(ByVal xpcompania As Integer, ByVal xptpo_dcmnto As String, ByVal xpcorrentista As String, ByVal xpfcha_emision As Date, ByVal pfcha_rcpcion As Date, ByVal xpfcha_trmte As Date, ByVal xpfcha_vncmnto As Date, ByVal xpfcha_atrzcion As Date, ByVal xpmenaje As String) As Integer
        Try
            Dim Comm As OracleCommand = db.GetStoredProcCommand("BTSPRCVALFEC001")

            db.AddInParameter(Comm, "xpcompania", DbType.UInt32, xpcompania)
            db.AddInParameter(Comm, "xptpo_dcmnto", DbType.String, xptpo_dcmnto)
            db.AddInParameter(Comm, "xpcorrentista", DbType.String, xpcorrentista)
            ' The date parameters use v-prefixed names, which must match the procedure's declared
            ' parameter names because binding is by name.
            db.AddInParameter(Comm, "vpfcha_emision", DbType.Date, xpfcha_emision)
            db.AddInParameter(Comm, "vpfcha_rcpcion", DbType.Date, pfcha_rcpcion)
            db.AddInParameter(Comm, "vpfcha_trmte", DbType.Date, xpfcha_trmte)
            db.AddInParameter(Comm, "vpfcha_vncmnto", DbType.Date, xpfcha_vncmnto)
            db.AddInParameter(Comm, "vpfcha_atrzcion", DbType.Date, xpfcha_atrzcion)
            db.AddOutParameter(Comm, "xpmenaje", DbType.String, 20)
            db.ExecuteNonQuery(Comm)
            Return db.GetParameterValue(Comm, "xpmenaje")
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Monto Documento
    Public Function ValidaDocumento(ByVal xpvlor_cmpra As Double, ByVal xpigv As Double, ByVal xpttal_dcmnto As Double, ByVal xpmensaje As String) As Integer

        Try


            Dim Comm As OracleCommand = db.GetStoredProcCommand("BTSPRCVALMON001")
            db.AddInParameter(Comm, "xpvlor_cmpra", DbType.Double, xpvlor_cmpra)
            db.AddInParameter(Comm, "xpigv", DbType.Double, xpigv)
            db.AddInParameter(Comm, "xpttal_dcmnto", DbType.Double, xpttal_dcmnto)
            db.AddOutParameter(Comm, "xpmensaje", DbType.String, 20)
            db.ExecuteNonQuery(Comm)
            Return db.GetParameterValue(Comm, "xpmensaje")

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Documento Duplicado
    Public Function ValidaDocumentoDuplicado(ByVal xpcompania As Integer, ByVal xpcdgo_crrntsta As String, ByVal xptpo_dcmnto As String, ByVal xpnmro_srie As Integer, ByVal xpnumero As Integer, ByVal xpmensaje As Integer) As Integer

        Try
            Dim Comm As OracleCommand = db.GetStoredProcCommand("BTSPRCDOCDUP001")
            db.AddInParameter(Comm, "xpcompania", DbType.Int32, xpcompania)
            db.AddInParameter(Comm, "xpcdgo_crrntsta", DbType.String, xpcdgo_crrntsta)
            db.AddInParameter(Comm, "xptpo_dcmnto", DbType.String, xptpo_dcmnto)
            db.AddInParameter(Comm, "xpnmro_srie", DbType.Int32, xpnmro_srie)
            db.AddInParameter(Comm, "xpnumero", DbType.Int32, xpnumero)
            db.AddOutParameter(Comm, "xpmensaje", DbType.Int32, xpmensaje)
            db.ExecuteNonQuery(Comm)
            Return db.GetParameterValue(Comm, "xpmensaje")
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Modalidad Pago
    Public Function ValidaModPago(ByVal xpcompania As Integer, ByVal xpcondicion As Integer, ByVal xpmdldad_pgo As String, ByVal xpmensaje As String) As Integer
        Try
            Dim Comm As OracleCommand = db.GetStoredProcCommand("BTSPRCCAMOBL001")
            db.AddInParameter(Comm, "xpcompania", DbType.Int32, xpcompania)
            db.AddInParameter(Comm, "xpcondicion", DbType.Int32, xpcondicion)
            db.AddInParameter(Comm, "xpmdldad_pgo", DbType.String, xpmdldad_pgo)
            db.AddOutParameter(Comm, "xpmensaje", DbType.String, 20)
            db.ExecuteNonQuery(Comm)
            Return db.GetParameterValue(Comm, "xpmensaje")
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Factura Referenciada
    Public Function ValidaFacturaReferenciada(ByVal xpcompania As Integer, ByVal xpcdgo_crrntsta As String, ByVal xptpo_dcmnto As String, ByVal xpnmro_srie As Integer, ByVal xpnumero As Integer, ByVal xpmensaje As Integer) As Integer
        Try
            Dim Comm As OracleCommand = db.GetStoredProcCommand("BTSPRCCAVALNC001")
            db.AddInParameter(Comm, "xpcompania", DbType.Int32, xpcompania)
            db.AddInParameter(Comm, "xpcdgo_crrntsta", DbType.String, xpcdgo_crrntsta)
            db.AddInParameter(Comm, "xptpo_dcmnto", DbType.String, xptpo_dcmnto)
            db.AddInParameter(Comm, "xpnmro_srie", DbType.Int32, xpnmro_srie)
            db.AddInParameter(Comm, "xpnumero", DbType.Int32, xpnumero)
            db.AddOutParameter(Comm, "xpmensaje", DbType.Int32, 1)
            db.ExecuteNonQuery(Comm)
            Return db.GetParameterValue(Comm, "xpmensaje")
        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Class
