Imports System.IO.Compression

''' <summary>
''' Test lotes: the tramas of data/lote_ok, renamed to a lote number of the test, with the
''' invoice number and any line changed as the test says, zipped into the active route's
''' Por_Procesar under the name the program expects.
''' </summary>
Public Module Lotes
    Public Const RUC As String = "20100000001"
    Public Const FACTURA_DE_DATOS As String = "001-0000123"

    Public Function Ruta() As String
        Return New Validador_TEDEF.Liquidaciones().ListaDatos("select descripcion from ruta_archivos where iestado = 1").Rows(0)(0).ToString
    End Function

    ''' <summary>
    ''' Empties the route's folders, so the main window lists only the test's own lotes.
    ''' </summary>
    Public Sub Limpiar()
        For Each carpeta As String In {"Por_Procesar", "Comprimidos", "Descomprimidos", "Errores"}
            Dim d As String = Path.Combine(Ruta(), carpeta)
            If Directory.Exists(d) Then Directory.Delete(d, True)
            Directory.CreateDirectory(d)
        Next
    End Sub

    ''' <summary>
    ''' Puts the lote into Por_Procesar and returns the zip's name. factura replaces the invoice
    ''' number in every line; cambiar(trama, líneas) may change the lines of a trama ("dfac",
    ''' "date", ...); a trama left out of tramas is not in the zip; nombre renames a trama's file;
    ''' datos names the folder of data/ the tramas come from.
    ''' </summary>
    Public Function Crear(ByVal lote As String, ByVal factura As String, Optional ByVal cambiar As Action(Of String, List(Of String)) = Nothing,
                          Optional ByVal tramas As String() = Nothing, Optional ByVal nombre As Func(Of String, String) = Nothing,
                          Optional ByVal datos As String = "lote_ok") As String
        Dim fecha As String = "20261201"
        Dim zip As String = "ABC_" & RUC & "_00001_" & lote & "_" & fecha & ".zip"
        Dim temporal As String = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(zip))
        If Directory.Exists(temporal) Then Directory.Delete(temporal, True)
        Directory.CreateDirectory(temporal)
        For Each trama As String In If(tramas, {"dfac", "date", "dfar", "ddia", "dser"})
            Dim lineas As New List(Of String)(File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", datos, trama & "_" & RUC & "_00001_0000045_" & fecha & ".txt")))
            For i As Integer = 0 To lineas.Count - 1
                lineas(i) = lineas(i).Replace(FACTURA_DE_DATOS, factura)
                If trama = "dfac" Then lineas(i) = lineas(i).Substring(0, 16) & lote & lineas(i).Substring(23)
            Next
            If cambiar IsNot Nothing Then cambiar(trama, lineas)
            Dim archivo As String = trama & "_" & RUC & "_00001_" & lote & "_" & fecha & ".txt"
            If nombre IsNot Nothing Then archivo = nombre(archivo)
            File.WriteAllText(Path.Combine(temporal, archivo), String.Join(vbCrLf, lineas) & vbCrLf)
        Next
        Dim destino As String = Path.Combine(Ruta(), "Por_Procesar", zip)
        If File.Exists(destino) Then File.Delete(destino)
        ZipFile.CreateFromDirectory(temporal, destino)
        Directory.Delete(temporal, True)
        Return zip
    End Function

    ''' <summary>
    ''' The first line of a trama of data/lote_ok ("dfac", "date", ...).
    ''' </summary>
    Public Function Linea(ByVal trama As String) As String
        Return File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "lote_ok", trama & "_" & RUC & "_00001_0000045_20261201.txt"))(0)
    End Function

    ''' <summary>
    ''' A temporary trama file holding the lines, as a validator reads it.
    ''' </summary>
    Public Function Archivo(ByVal ParamArray lineas() As String) As String
        Dim ruta As String = Path.GetTempFileName()
        File.WriteAllLines(ruta, lineas)
        Return ruta
    End Function

    ''' <summary>
    ''' Replaces the text at a 1-based position of a fixed-width line.
    ''' </summary>
    Public Function Poner(ByVal linea As String, ByVal posicion As Integer, ByVal valor As String) As String
        Return linea.Substring(0, posicion - 1) & valor & linea.Substring(posicion - 1 + valor.Length)
    End Function

    ''' <summary>
    ''' The rows a query on the TEDEF database gives, its values passed as parameters :p0, :p1...
    ''' </summary>
    Public Function Filas(ByVal base As String, ByVal sql As String, ByVal ParamArray valores() As Object) As DataTable
        Dim c = Configuration.ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
        Using cn As New Npgsql.NpgsqlConnection(c.ConnectionStrings.ConnectionStrings(base).ConnectionString)
            Dim cmd As New Npgsql.NpgsqlCommand(sql, cn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("p" & i, valores(i))
            Next
            Dim dt As New DataTable
            Call New Npgsql.NpgsqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' The mails the SMTP stand-in kept, oldest first.
    ''' </summary>
    Public Function Correos() As String()
        Dim carpeta As String = Environment.GetEnvironmentVariable("TEDEF_CORREOS")
        If Not Directory.Exists(carpeta) Then Return New String() {}
        Return Directory.GetFiles(carpeta, "*.eml").OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function
End Module
