' Stand-in for SQL Server (part of stubs/): answers the part of TDS 7.4 that Mono's SqlClient uses
' (prelogin, login, SQL batches, errors) on 127.0.0.1 and hands each batch to SQLite, one file per
' Initial Catalog. See shared/TDS-NOTES.md for the byte layouts.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Accepts connections on a background thread and serves each client on its own thread. Atender
''' reads whole TDS messages through LeerMensaje and LeerExacto, answers prelogin and login, and
''' passes each batch to Ejecutar. Ejecutar runs the batch on the catalog's shared SQLite connection
''' from Conexion and encodes result sets through EscribirResultado, TipoDe and EscribirValor.
''' Enviar splits every reply into packets.
''' </summary>
Class ServidorTds
    Private ReadOnly Puerto As Integer
    Private ReadOnly CarpetaDatos As String
    Private ReadOnly Guiones As Dictionary(Of String, String())
    Private ReadOnly Conexiones As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(puerto As Integer, carpetaDatos As String, guiones As Dictionary(Of String, String()))
        Me.Puerto = puerto
        Me.CarpetaDatos = carpetaDatos
        Me.Guiones = guiones
        Directory.CreateDirectory(carpetaDatos)
    End Sub

    Public Sub Iniciar()
        Dim escucha As New TcpListener(IPAddress.Loopback, Puerto)
        escucha.Start()
        Dim hilo As New Thread(Sub()
                                   Do
                                       Dim cliente As TcpClient = escucha.AcceptTcpClient()
                                       Dim hiloCliente As New Thread(Sub() Atender(cliente))
                                       hiloCliente.IsBackground = True
                                       hiloCliente.Start()
                                   Loop
                               End Sub)
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    Private Sub Atender(cliente As TcpClient)
        Dim catalogo As String = "master"
        Try
            Using cliente
                Dim flujo As NetworkStream = cliente.GetStream()
                Do
                    Dim tipo As Byte
                    Dim mensaje As Byte() = LeerMensaje(flujo, tipo)
                    If mensaje Is Nothing Then Exit Do
                    Select Case tipo
                        Case &H12
                            Enviar(flujo, RespuestaPrelogin())
                        ' Any login is accepted without checking user name or password, unlike SQL
                        ' Server, which rejects bad credentials.
                        Case &H10
                            catalogo = LeerCatalogo(mensaje)
                            Enviar(flujo, RespuestaLogin(catalogo))
                        Case &H1
                            Dim largoCabeceras As Integer = BitConverter.ToInt32(mensaje, 0)
                            Dim sql As String = Encoding.Unicode.GetString(mensaje, largoCabeceras, mensaje.Length - largoCabeceras)
                            Enviar(flujo, Ejecutar(catalogo, sql))
                        Case &H6
                            Enviar(flujo, Hecho(&H20, 0))
                        ' Anything else gets an error reply, including the RPC requests SqlClient
                        ' sends for commands with parameters, whereas SQL Server runs them.
                        Case Else
                            Dim r As New MemoryStream
                            EscribirError(r, "Solicitud TDS no soportada: " & tipo)
                            Enviar(flujo, r.ToArray())
                    End Select
                Loop
            End Using
        Catch ex As Exception
            ' A client that goes away ends only its own thread.
        End Try
    End Sub

    Private Function LeerMensaje(flujo As Stream, ByRef tipo As Byte) As Byte()
        Dim datos As New MemoryStream
        Do
            Dim cabecera(7) As Byte
            If Not LeerExacto(flujo, cabecera, 8) Then Return Nothing
            tipo = cabecera(0)
            Dim largo As Integer = cabecera(2) * 256 + cabecera(3)
            Dim cuerpo(largo - 9) As Byte
            If Not LeerExacto(flujo, cuerpo, largo - 8) Then Return Nothing
            datos.Write(cuerpo, 0, largo - 8)
            If (cabecera(1) And 1) = 1 Then Return datos.ToArray()
        Loop
    End Function

    Private Function LeerExacto(flujo As Stream, buffer As Byte(), cuenta As Integer) As Boolean
        Dim leidos As Integer = 0
        While leidos < cuenta
            Dim n As Integer = flujo.Read(buffer, leidos, cuenta - leidos)
            If n <= 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply message (type 4) in packets of at most 4096 bytes.</summary>
    Private Sub Enviar(flujo As Stream, datos As Byte())
        Dim posicion As Integer = 0
        Dim numero As Byte = 1
        Do
            Dim trozo As Integer = Math.Min(4096 - 8, datos.Length - posicion)
            Dim ultimo As Boolean = posicion + trozo >= datos.Length
            Dim paquete(trozo + 7) As Byte
            paquete(0) = 4
            paquete(1) = If(ultimo, CByte(1), CByte(0))
            paquete(2) = CByte((trozo + 8) >> 8)
            paquete(3) = CByte((trozo + 8) And 255)
            paquete(6) = numero
            Array.Copy(datos, posicion, paquete, 8, trozo)
            flujo.Write(paquete, 0, paquete.Length)
            posicion += trozo
            numero = CByte((numero + 1) Mod 256)
            If ultimo Then Exit Do
        Loop
        flujo.Flush()
    End Sub

    Private Function RespuestaPrelogin() As Byte()
        Dim r As New MemoryStream
        Dim opciones As Byte()() = {New Byte() {16, 0, 16, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim desplazamiento As Integer = opciones.Length * 5 + 1
        For i As Integer = 0 To opciones.Length - 1
            r.WriteByte(CByte(i))
            r.WriteByte(CByte(desplazamiento >> 8)) : r.WriteByte(CByte(desplazamiento And 255))
            r.WriteByte(0) : r.WriteByte(CByte(opciones(i).Length))
            desplazamiento += opciones(i).Length
        Next
        r.WriteByte(&HFF)
        For Each o As Byte() In opciones
            r.Write(o, 0, o.Length)
        Next
        Return r.ToArray()
    End Function

    Private Function LeerCatalogo(login As Byte()) As String
        Dim desde As Integer = BitConverter.ToUInt16(login, 68)
        Dim largo As Integer = BitConverter.ToUInt16(login, 70)
        ' An empty database name gives master here, while SQL Server opens the login's default
        ' database.
        If largo = 0 Then Return "master"
        Return Encoding.Unicode.GetString(login, desde, largo * 2)
    End Function

    Private Function RespuestaLogin(catalogo As String) As Byte()
        Dim r As New MemoryStream
        Dim cambio As New MemoryStream
        cambio.WriteByte(1)
        EscribirBVarchar(cambio, catalogo)
        EscribirBVarchar(cambio, "master")
        r.WriteByte(&HE3)
        EscribirU16(r, CInt(cambio.Length))
        cambio.WriteTo(r)
        Dim nombre As Byte() = Encoding.Unicode.GetBytes("StandIn")
        r.WriteByte(&HAD)
        EscribirU16(r, 1 + 4 + 1 + nombre.Length + 4)
        r.WriteByte(1)
        r.Write(New Byte() {&H74, 0, 0, 4}, 0, 4)
        r.WriteByte(CByte(nombre.Length \ 2))
        r.Write(nombre, 0, nombre.Length)
        r.Write(New Byte() {16, 0, 16, 0}, 0, 4)
        Dim hecho As Byte() = Me.Hecho(0, 0)
        r.Write(hecho, 0, hecho.Length)
        Return r.ToArray()
    End Function

    Private Function Hecho(estado As Integer, filas As Long) As Byte()
        Dim r As New MemoryStream
        r.WriteByte(&HFD)
        EscribirU16(r, estado)
        EscribirU16(r, &HC1)
        r.Write(BitConverter.GetBytes(filas), 0, 8)
        Return r.ToArray()
    End Function

    Private Sub EscribirError(r As MemoryStream, mensaje As String)
        Dim texto As Byte() = Encoding.Unicode.GetBytes(mensaje)
        Dim servidor As Byte() = Encoding.Unicode.GetBytes("StandIn")
        r.WriteByte(&HAA)
        EscribirU16(r, 4 + 1 + 1 + 2 + texto.Length + 1 + servidor.Length + 1 + 4)
        ' Every error carries the same number, 50000, whatever failed, unlike SQL Server, which
        ' gives each kind of error its own number.
        r.Write(BitConverter.GetBytes(50000), 0, 4)
        r.WriteByte(1)
        r.WriteByte(16)
        EscribirU16(r, texto.Length \ 2)
        r.Write(texto, 0, texto.Length)
        r.WriteByte(CByte(servidor.Length \ 2))
        r.Write(servidor, 0, servidor.Length)
        r.WriteByte(0)
        r.Write(BitConverter.GetBytes(1), 0, 4)
        Dim hecho As Byte() = Me.Hecho(2, 0)
        r.Write(hecho, 0, hecho.Length)
    End Sub

    Private Function Conexion(catalogo As String) As SqliteConnection
        SyncLock Conexiones
            Dim c As SqliteConnection = Nothing
            If Conexiones.TryGetValue(catalogo, c) Then Return c
            ' A catalog that does not exist yet is created as a new SQLite file on its first
            ' batch, unlike SQL Server, which refuses a login to a database that does not exist.
            Dim archivo As String = Path.Combine(CarpetaDatos, catalogo & ".db")
            Dim nuevo As Boolean = Not File.Exists(archivo)
            c = New SqliteConnection("Data Source=" & archivo)
            c.Open()
            If nuevo Then
                For Each guion As String In GuionesDe(catalogo)
                    Dim lineas As IEnumerable(Of String) = File.ReadAllLines(guion).Where(Function(l) Not l.TrimStart().StartsWith("--"))
                    Using cmd As New SqliteCommand(Traducir(String.Join(vbLf, lineas)), c)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End If
            Conexiones(catalogo) = c
            Return c
        End SyncLock
    End Function

    ''' <summary>The scripts named for the catalog: by its exact name, or by a prefix ending in *.</summary>
    Private Function GuionesDe(catalogo As String) As String()
        For Each par In Guiones
            If String.Equals(par.Key, catalogo, StringComparison.OrdinalIgnoreCase) OrElse
               (par.Key.EndsWith("*") AndAlso catalogo.StartsWith(par.Key.TrimEnd("*"c), StringComparison.OrdinalIgnoreCase)) Then
                Return par.Value
            End If
        Next
        Return New String() {}
    End Function

    Private Function Ejecutar(catalogo As String, sql As String) As Byte()
        Dim r As New MemoryStream
        Try
            Dim c As SqliteConnection = Conexion(catalogo)
            ' All clients of a catalog share one SQLite connection, and their batches run one at a
            ' time under this lock, where SQL Server runs sessions side by side.
            SyncLock c
                Using cmd As New SqliteCommand(Traducir(sql), c)
                    Using lector As SqliteDataReader = cmd.ExecuteReader()
                        Dim conjuntos As Integer = 0
                        Do
                            If lector.FieldCount > 0 Then
                                EscribirResultado(r, lector)
                                conjuntos += 1
                            End If
                        Loop While lector.NextResult()
                        Dim filas As Integer = lector.RecordsAffected
                        Dim hecho As Byte() = If(conjuntos = 0, Me.Hecho(&H10, Math.Max(filas, 0)), Me.Hecho(0, 0))
                        r.Write(hecho, 0, hecho.Length)
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            r = New MemoryStream
            EscribirError(r, ex.Message)
        End Try
        Return r.ToArray()
    End Function

    Private Enum Tipo
        Entero
        Grande
        Real
        Bit
        Fecha
        Texto
    End Enum

    Private Sub EscribirResultado(r As MemoryStream, lector As SqliteDataReader)
        Dim n As Integer = lector.FieldCount
        Dim filas As New List(Of Object())
        While lector.Read()
            Dim fila(n - 1) As Object
            For i As Integer = 0 To n - 1
                fila(i) = If(lector.IsDBNull(i), Nothing, lector.GetValue(i))
            Next
            filas.Add(fila)
        End While
        Dim tipos(n - 1) As Tipo
        For i As Integer = 0 To n - 1
            tipos(i) = TipoDe(lector.GetDataTypeName(i), filas, i)
        Next
        r.WriteByte(&H81)
        EscribirU16(r, n)
        For i As Integer = 0 To n - 1
            r.Write(New Byte() {0, 0, 0, 0, 9, 0}, 0, 6)
            Select Case tipos(i)
                Case Tipo.Entero : r.Write(New Byte() {&H26, 4}, 0, 2)
                Case Tipo.Grande : r.Write(New Byte() {&H26, 8}, 0, 2)
                Case Tipo.Real : r.Write(New Byte() {&H6D, 8}, 0, 2)
                Case Tipo.Bit : r.Write(New Byte() {&H68, 1}, 0, 2)
                Case Tipo.Fecha : r.Write(New Byte() {&H6F, 8}, 0, 2)
                Case Else : r.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}, 0, 8)
            End Select
            EscribirBVarchar(r, lector.GetName(i))
        Next
        For Each fila As Object() In filas
            r.WriteByte(&HD1)
            For i As Integer = 0 To n - 1
                EscribirValor(r, tipos(i), fila(i))
            Next
        Next
        Dim hecho As Byte() = Me.Hecho(&H11, filas.Count)
        r.Write(hecho, 0, hecho.Length)
    End Sub

    ''' <summary>The column's declared type decides; an expression takes the type of its values.</summary>
    Private Function TipoDe(declarado As String, filas As List(Of Object()), i As Integer) As Tipo
        Dim d As String = If(declarado, "").ToUpperInvariant()
        If d.StartsWith("BIGINT") Then Return Tipo.Grande
        If d.Contains("INT") Then Return Tipo.Entero
        If d.StartsWith("BIT") OrElse d.StartsWith("BOOL") Then Return Tipo.Bit
        If d.StartsWith("FLOAT") OrElse d.StartsWith("REAL") OrElse d.StartsWith("DECIMAL") OrElse d.StartsWith("NUMERIC") OrElse d.StartsWith("MONEY") OrElse d.StartsWith("DOUBLE") Then Return Tipo.Real
        If d.StartsWith("DATE") OrElse d.StartsWith("SMALLDATETIME") Then Return Tipo.Fecha
        If d <> "" Then Return Tipo.Texto
        ' With no declared type, a column with no rows or only nulls goes out as text, where SQL
        ' Server would report the expression's own type.
        Dim resultado As Tipo = Tipo.Texto
        Dim visto As Boolean = False
        For Each fila As Object() In filas
            Dim v As Object = fila(i)
            If v Is Nothing Then Continue For
            Dim t As Tipo
            If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                t = If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, Tipo.Entero, Tipo.Grande)
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Decimal Then
                t = Tipo.Real
            Else
                Return Tipo.Texto
            End If
            If Not visto Then
                resultado = t
            ElseIf t <> resultado Then
                resultado = If(t = Tipo.Real OrElse resultado = Tipo.Real, Tipo.Real, Tipo.Grande)
            End If
            visto = True
        Next
        Return resultado
    End Function

    Private Sub EscribirValor(r As MemoryStream, t As Tipo, v As Object)
        If v Is Nothing Then
            If t = Tipo.Texto Then EscribirU16(r, &HFFFF) Else r.WriteByte(0)
            Return
        End If
        Select Case t
            Case Tipo.Entero
                r.WriteByte(4) : r.Write(BitConverter.GetBytes(Convert.ToInt32(v)), 0, 4)
            Case Tipo.Grande
                r.WriteByte(8) : r.Write(BitConverter.GetBytes(Convert.ToInt64(v)), 0, 8)
            Case Tipo.Real
                r.WriteByte(8) : r.Write(BitConverter.GetBytes(Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)), 0, 8)
            Case Tipo.Bit
                Dim b As Boolean = If(TypeOf v Is Boolean, CBool(v), Convert.ToInt64(v) <> 0)
                r.WriteByte(1) : r.WriteByte(If(b, CByte(1), CByte(0)))
            Case Tipo.Fecha
                Dim f As Date = If(TypeOf v Is Date, CDate(v), Date.Parse(v.ToString(), Globalization.CultureInfo.InvariantCulture))
                Dim dias As Integer = CInt((f.Date - New Date(1900, 1, 1)).TotalDays)
                Dim tics As UInteger = CUInt(Math.Round(f.TimeOfDay.TotalMilliseconds * 0.3))
                r.WriteByte(8) : r.Write(BitConverter.GetBytes(dias), 0, 4) : r.Write(BitConverter.GetBytes(tics), 0, 4)
            Case Else
                Dim texto As String = If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                ' Longer text is cut to 4000 characters without notice, while SQL Server returns
                ' such values whole.
                If texto.Length > 4000 Then texto = texto.Substring(0, 4000)
                Dim bytes As Byte() = Encoding.Unicode.GetBytes(texto)
                EscribirU16(r, bytes.Length) : r.Write(bytes, 0, bytes.Length)
        End Select
    End Sub

    Private Sub EscribirU16(r As Stream, v As Integer)
        r.WriteByte(CByte(v And 255))
        r.WriteByte(CByte((v >> 8) And 255))
    End Sub

    Private Sub EscribirBVarchar(r As Stream, texto As String)
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(texto)
        r.WriteByte(CByte(texto.Length))
        r.Write(bytes, 0, bytes.Length)
    End Sub
End Class
