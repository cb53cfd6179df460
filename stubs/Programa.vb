' Starts the stand-ins of stubs/ (see README): the SQL Server stand-in and the web/licence stand-in.
'   mono StandIns.exe [--sql-port 1433] [--sql-data DIR] [--catalog NAME=script.sql;other.sql]...
'                     [--web-port 8080] [--web-data DIR]
' A --catalog NAME ending in * names every catalog that starts with it. The scripts run when the
' catalog's SQLite file is first made. It runs until it is stopped.
Module Programa
    Sub Main(args As String())
        Dim puertoSql As Integer = 1433
        Dim puertoWeb As Integer = 8080
        Dim datosSql As String = "datos-sql"
        Dim datosWeb As String = "datos-web"
        Dim guiones As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--sql-port" : puertoSql = CInt(args(i + 1))
                Case "--web-port" : puertoWeb = CInt(args(i + 1))
                Case "--sql-data" : datosSql = args(i + 1)
                Case "--web-data" : datosWeb = args(i + 1)
                Case "--catalog"
                    Dim partes As String() = args(i + 1).Split("="c)
                    guiones(partes(0)) = partes(1).Split(";"c).Select(Function(g) Path.GetFullPath(g)).ToArray()
                Case Else
                    Console.Error.WriteLine("Opción desconocida: " & args(i))
                    Environment.Exit(2)
            End Select
        Next
        Call New ServidorTds(puertoSql, datosSql, guiones).Iniciar()
        Call New ServidorWeb(puertoWeb, datosWeb).Iniciar()
        Console.WriteLine("SQL en 127.0.0.1:" & puertoSql & ", web en http://127.0.0.1:" & puertoWeb & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
