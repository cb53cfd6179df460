''' <summary>
''' Where the tests meet the stand-ins that tests/run.sh starts: each test makes its own catalogs
''' (the stand-in loads the table scripts into a new one) and finds what the web stand-in kept.
''' </summary>
Module Entorno
    Public Const UrlWebLocal As String = "http://127.0.0.1:18080/"

    Public Function NuevoCatalogo(prefijo As String) As String
        Return "Data Source=127.0.0.1,14330;Initial Catalog=" & prefijo & "_" & Guid.NewGuid().ToString("N") & ";User ID =sa;Password=clave"
    End Function

    ''' <summary>The records that the web stand-in kept for an endpoint and a serial.</summary>
    Public Function Recibidos(endpoint As String, serial As String) As List(Of Newtonsoft.Json.Linq.JObject)
        Dim archivo As String = Path.Combine(Environment.GetEnvironmentVariable("STANDIN_WEB_DATA"), endpoint & ".json")
        Dim lista As New List(Of Newtonsoft.Json.Linq.JObject)
        If Not File.Exists(archivo) Then Return lista
        For Each linea As String In File.ReadAllLines(archivo)
            For Each registro As Newtonsoft.Json.Linq.JObject In Newtonsoft.Json.Linq.JArray.Parse(linea)
                If CStr(registro("Serial")) = serial Then lista.Add(registro)
            Next
        Next
        Return lista
    End Function

    Public Function Log(cadena As String) As List(Of String)
        Return BaseDatos.HacerQuery("SELECT Descripcion FROM RalbeNia_Log ORDER BY Id", cadena).Rows.Cast(Of DataRow).Select(Function(f) CStr(f("Descripcion"))).ToList()
    End Function
End Module

''' <summary>
''' Builds the databases of a test through the program's own BaseDatos, and answers the modal
''' message boxes that the forms open.
''' </summary>
Module Preparar
    ''' <summary>A row with every column filled (by its type) but those given as name, value pairs.</summary>
    Public Sub Insertar(cadena As String, tabla As String, ParamArray valores As Object())
        Dim columnas As DataColumnCollection = BaseDatos.HacerQuery("SELECT * FROM " & tabla & " WHERE 1=0", cadena).Columns
        Dim nombres As New List(Of String)
        Dim datos As New List(Of String)
        For Each columna As DataColumn In columnas
            If columna.ColumnName = "Id" Then Continue For
            Dim i As Integer = Array.FindIndex(valores, Function(v) TypeOf v Is String AndAlso String.Equals(CStr(v), columna.ColumnName, StringComparison.OrdinalIgnoreCase))
            Dim valor As Object
            If i >= 0 AndAlso i Mod 2 = 0 Then
                valor = valores(i + 1)
            ElseIf columna.DataType Is GetType(String) Then
                valor = columna.ColumnName
            ElseIf columna.DataType Is GetType(Date) Then
                valor = "2026-12-01 09:00:00"
            Else
                valor = 1
            End If
            nombres.Add(columna.ColumnName)
            datos.Add(If(valor Is Nothing, "NULL", If(TypeOf valor Is String, "'" & CStr(valor).Replace("'", "''") & "'", Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture))))
        Next
        Assert.False(BaseDatos.NonQuery("INSERT INTO " & tabla & " (" & String.Join(",", nombres) & ") VALUES (" & String.Join(",", datos) & ")", cadena))
    End Sub

    ''' <summary>
    ''' A main catalog as the program expects it, its configuracion.ini in a new working folder that
    ''' becomes the current one, and CadenaConex set.
    ''' </summary>
    Public Function Principal(Optional url As String = UrlWebLocal) As String
        Dim cadena As String = NuevoCatalogo("tPrincipal")
        Insertar(cadena, "SACONF", "Descrip", "EMPRESA PRINCIPAL", "NroSerial", "PRI-1")
        Insertar(cadena, "RalbeNia_Conex", "url", UrlWebLocal, "Activo", 1)
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "lt" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        Environment.CurrentDirectory = carpeta
        Dim partes As New SqlClient.SqlConnectionStringBuilder(cadena)
        CrearArchivoConfiguracionBD(partes.DataSource, partes.InitialCatalog, "sa", "clave", url)
        LeerArchivoConfiguracionBD()
        Return cadena
    End Function

    ''' <summary>A branch catalog whose SACONF carries the serial, listed in RalbeNia_Suc.</summary>
    Public Function Sucursal(principal As String, nombre As String, serial As String, Optional activo As Integer = 1) As String
        Dim cadena As String = NuevoCatalogo("tSucursal")
        Insertar(cadena, "SACONF", "Descrip", nombre, "NroSerial", serial)
        BaseDatos.NonQuery("ALTER TABLE [dbo].[SACONF] ADD NroSerialDs varchar(25) null ", cadena)
        BaseDatos.NonQuery("UPDATE SACONF SET NroSerialDs = NroSerial ", cadena)
        Dim catalogo As String = New SqlClient.SqlConnectionStringBuilder(cadena).InitialCatalog
        Insertar(principal, "RalbeNia_Suc", "Sucursal", nombre, "Servidor", "127.0.0.1,14330", "BaseDatos", catalogo, "Usuario", "sa", "Clave", "clave", "Activo", activo)
        Return cadena
    End Function

    ''' <summary>
    ''' Closes each message box that opens while the action runs, and returns their texts.
    ''' </summary>
    Public Function ResponderMensajes(accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Dim reloj As New Timer With {.Interval = 100}
        AddHandler reloj.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.GetType().Name = "MessageBoxForm" Then
                                           Dim campo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                           textos.Add(If(campo Is Nothing, f.Text, CStr(campo.GetValue(f))))
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        reloj.Start()
        Try
            accion()
        Finally
            reloj.Stop()
            reloj.Dispose()
        End Try
        Return textos
    End Function
End Module
