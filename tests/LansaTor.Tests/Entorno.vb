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
