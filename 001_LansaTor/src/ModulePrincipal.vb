Imports System.Data.SqlClient, System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module ModulePrincipal


    ''' <summary>
    ''' These hold the licence server's activation and expiry dates and the database server's
    ''' current day. ValidarLicenciaWEB and VerificarSerial set them and also store encrypted copies
    ''' in the user's settings.
    ''' </summary>
    Public FechaActivacionWEB, FechaVencimientoWEB, FechaDiaWEB As Date
    Public strSqlSelect As SqlCommand
    ''' <summary>
    ''' This is a native entry point, and the library is loaded from this fixed path on the first
    ''' call rather than at startup.
    ''' </summary>
    Declare Function ImprimirRPT Lib "C:\DsPrecios\PrnReports.dll" (ByVal CadConex As String, ByVal X As String, ByVal NombreReporte As String, ByVal Destino As String, ByVal Valor As String, ByVal CamposSolicitados As String, ByVal ValorConsultado As String, ByVal OperadorConsulta As String, ByVal TipoConsulta As String) As IntPtr



    ''' <summary>
    ''' These are the parts of the current database connection. LeerArchivoConfiguracionBD fills
    ''' them from configuracion.ini, and ConfiguracionEmpresasBD later overwrites them with a
    ''' branch's values.
    ''' </summary>
    Public BDServer As String = ""
    Public BDName As String = ""
    Public BDUser As String = ""
    Public BDpass As String = ""
    Public BDPort As String = ""
    Public BDDepo As String = ""
    Public BDCodDepo As String = ""


    ''' <summary>
    ''' These are typed Object but hold concatenated strings. CadenaConex targets the main database,
    ''' and CadenaConexSucursal targets the branch chosen in ConfiguracionEmpresasBD.
    ''' </summary>
    Public CadenaConex As Object = ""
    Public CadenaConexSucursal As Object = ""
    Public CadenaConexProbar As Object = ""
    ''' <summary>
    ''' The BuscarDatosSaint methods fill these from SACONF. LicSaint holds NroSerialDs, not
    ''' NroSerial, and it is the serial sent to the licence service.
    ''' </summary>
    Public NombreSaint As String = ""
    Public NombreSaintSucursal As String = ""
    Public LicSaint As String = ""
    Public VersionSaint As Integer = 0
    Public CodUsua As String = ""
    Public UsuarioSaint As String = ""
    Public Factor As Double = 0
    Public Factorm As Double = 0
    Public FactorSympli As Double = 0
    Public existesimply As Boolean = False

    Public varDatosMaquina As String = ""
    Public CodUsuarioWEB As Integer = 0

    ''' <summary>
    ''' This is the base address of the licence service, and BuscarUrlConex falls back to it when no
    ''' active row is found.
    ''' </summary>
    Public UrlWeb As String = "http://licencias.example/"

    Public Cnn As New SqlConnection
    ''' <summary>
    ''' LeerArchivoConfiguracionPrinter fills these, and printerTamaño defaults to 40 when no width
    ''' is given.
    ''' </summary>
    Public printerSerial As String = ""
    Public printerUsb As String = ""
    Public printerTamaño As Integer = 0
    Public printerImpresora As String = ""

    'varibles de permisologia
    Public Mnu_Actualizar As Boolean = False
    Public Mnu_Reportes As Boolean = False
    Public Mnu_Usuarios As Boolean = False
    Public Mnu_Activar As Boolean = False


    Public FechaActivacionWEB2 As String = ""
    Public FechaVencimientoWEB2 As String = ""
    Public FechaDiaWEB2 As String = ""


    Public varDiasActivos As Integer = 0

    Public BDIva As String = ""
    Public BDActivo As String = ""

    Public ActCompraChk As String = ""
    Public ActCxCChk As String = ""
    Public ActNeIvaChk As String = ""
    Public ActPresuChk As String = ""

    Public Impuesto As Double = 0
    Public tempDifTabla As String = ""
    Public CanalInstalador As String = ""


    Public TasaAct As Double = 0
    Public varUrl As String = ""
    Public varDiasActivosSuc As Integer = 0
    Public LicSucursal As String = ""


    Public DiasDisponiblesSuc As Integer = 0
    Public NombreSucursal As String = ""
    ''' <summary>
    ''' ObtenerMac keeps its result here and only overwrites it when an adapter is found. A later
    ''' call that finds none returns the earlier MAC, not an empty string.
    ''' </summary>
    Private strMAC As String = ""

    Private path As String = (Environment.CurrentDirectory) + "\"

    Public Sub BuscarDatosSaint()
        ' This runs on every call. Once the column exists, SQL Server rejects the duplicate ADD,
        ' so the later steps run only if BaseDatos.NonQuery absorbs that error.
        BaseDatos.NonQuery("ALTER TABLE [dbo].[SACONF] ADD NroSerialDs varchar(25) null ", CadenaConex)
        Dim dtSerial As New DataTable
        Dim strSql As String = "SELECT IsNull(NroSerialDs,'') as NroSerialDs FROM SACONF "
        dtSerial = BaseDatos.HacerQuery(strSql, CadenaConex)
        If dtSerial.Rows.Count > 0 Then
            ' IsNull in the query turns NULL into an empty string, so this comparison never meets
            ' DBNull. The UPDATE has no WHERE, so every row copies its NroSerial, but only when
            ' the first row's value is empty; an existing value is kept.
            If dtSerial.Rows(0)("NroSerialDs") = "" Then
                BaseDatos.NonQuery("UPDATE SACONF SET NroSerialDs = NroSerial ", CadenaConex)
            End If
        End If
        Dim dtConf As New DataTable
        Dim strSqlConf As String = "SELECT Descrip,NroSerial,NroSerialDs,Factor,FactorM,IdVersion FROM SACONF"
        ' Only the first SACONF row is used, and with no rows the globals keep their previous
        ' values. Rows(0)("Factorm") finds the FactorM column because DataTable column lookup
        ' ignores case when names are unique.
        dtConf = BaseDatos.HacerQuery(strSqlConf, CadenaConex).Copy()
        If dtConf.Rows.Count > 0 Then
            NombreSaint = dtConf.Rows(0)("Descrip")
            LicSaint = dtConf.Rows(0)("NroSerialDs")
            Factor = dtConf.Rows(0)("Factor")
            Factorm = dtConf.Rows(0)("Factorm")
            VersionSaint = dtConf.Rows(0)("IdVersion")
        End If
    End Sub

    ''' <summary>
    ''' Reads only the name and serial of a branch database into the separate Sucursal globals,
    ''' leaving the main company's values untouched.
    ''' </summary>
    Public Sub BuscarDatosSaintSucursal(CadenaConexSuc As String)
        Dim dtConf As New DataTable
        Dim strSql As String = "SELECT Descrip,Nroserial,NroSerialDs,Factor,FactorM,IdVersion FROM SACONF"
        dtConf = BaseDatos.HacerQuery(strSql, CadenaConexSuc).Copy()
        If dtConf.Rows.Count > 0 Then
            NombreSaintSucursal = dtConf.Rows(0)("Descrip")
            LicSucursal = dtConf.Rows(0)("NroSerialDs")
        End If
    End Sub

    ''' <summary>
    ''' Unlike BuscarDatosSaintSucursal, this also loads the branch's SACONF into the main globals.
    ''' Afterwards NombreSaint, Factor and VersionSaint describe the branch, and LicSaint equals
    ''' LicSucursal.
    ''' </summary>
    Public Sub BuscarDatosSaintSuc(CadenaConexSuc As String)
        Dim dtConf As New DataTable
        Dim strSql As String = "SELECT Descrip,NroSerial,NroSerialDs,Factor,FactorM,IdVersion FROM SACONF"
        dtConf = BaseDatos.HacerQuery(strSql, CadenaConexSuc).Copy()
        If dtConf.Rows.Count > 0 Then
            NombreSaint = dtConf.Rows(0)("Descrip")
            LicSaint = dtConf.Rows(0)("NroserialDs")
            LicSucursal = dtConf.Rows(0)("NroserialDs")
            Factor = dtConf.Rows(0)("Factor")
            Factorm = dtConf.Rows(0)("Factorm")
            VersionSaint = dtConf.Rows(0)("IdVersion")
        End If
    End Sub

    ''' <summary>
    ''' Uses the database server's clock so date checks follow the server. It falls back to the
    ''' local date and time, built through a string in the current culture, only when the query
    ''' returns no row.
    ''' </summary>
    Public Function BuscarFechaLocal() As Date
        Dim dtFecha As New DataTable
        Dim strSql As String = "SELECT GETDATE() as Fecha"
        dtFecha = BaseDatos.HacerQuery(strSql, CadenaConex).Copy()
        If dtFecha.Rows.Count > 0 Then
            Return dtFecha.Rows(0)("Fecha")
        Else
            Return CDate(Today & " " & TimeOfDay)
        End If
    End Function

    ''' <summary>
    ''' Rearranges a date string into year-month-day order. If the first four characters are
    ''' numeric, the input is read as year first: characters 1-4, 6-7 and the last two are kept.
    ''' Otherwise it is read as day first: the last four, characters 4-5 and the first two are kept.
    ''' Any single separator character works in either case.
    ''' </summary>
    Public Function FechaMysql(mskFecha As String) As String
        Dim strAnio As String = ""
        strAnio = Left(mskFecha, 4)
        If IsNumeric(strAnio) Then
            FechaMysql = Left(mskFecha, 4) & "-" & Mid(mskFecha, 6, 2) & "-" & Right(mskFecha, 2)
        Else
            FechaMysql = Right(mskFecha, 4) & "-" & Mid(mskFecha, 4, 2) & "-" & Left(mskFecha, 2)
        End If
        Return FechaMysql
    End Function

    ''' <summary>
    ''' Runs a late-bound WMI query for IP-enabled adapters and takes the MAC of the first one
    ''' enumerated. Which adapter comes first is whatever order WMI returns.
    ''' </summary>
    Public Function ObtenerMac() As String
        Dim colItems, objWMIService As Object
        Dim strComputer As String = "."
        objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputer & "\root\cimv2")
        colItems = objWMIService.ExecQuery("Select * from Win32_NetworkAdapterConfiguration where IPEnabled=TRUE")
        For Each objItem As Object In colItems
            strMAC = objItem.MACAddress
            Exit For
        Next
        Return strMAC
    End Function

    ''' <summary>
    ''' Overwrites configuracion.ini with five lines in this order: server, database, user,
    ''' encrypted password and URL. LeerArchivoConfiguracionBD reads them back in the same order, so
    ''' both methods must change together. Only the password is encrypted.
    ''' </summary>
    Public Sub CrearArchivoConfiguracionBD(varBDServer As String, varBDName As String, varBDUser As String, varBDpass As String, varUrl As String)
        Dim Cripto As New Simple3Des("CHANGE_ME_KEY")
        Dim RutaArchivo As String = Environment.CurrentDirectory & "\configuracion.ini"
        Dim Escritor As New StreamWriter(RutaArchivo)
        Escritor.WriteLine(varBDServer)
        Escritor.WriteLine(varBDName)
        Escritor.WriteLine(varBDUser)
        Escritor.WriteLine(Cripto.EncryptData(varBDpass))
        Escritor.WriteLine(varUrl)
        Escritor.Flush()
        Escritor.Close()
    End Sub

    Public Sub LeerArchivoConfiguracionBD()
        ' The key must match the one CrearArchivoConfiguracionBD used, or DecryptData fails and
        ' the file is treated as damaged.
        Dim Cripto As New Simple3Des("CHANGE_ME_KEY")
        Dim RutaArchivo As String = Environment.CurrentDirectory & "\configuracion.ini"
        ' With no file, only the connection form is shown. The BD globals and CadenaConex are left
        ' as they were.
        If Not File.Exists(RutaArchivo) Then
            If Not File.Exists(RutaArchivo) Then
                Dim frmConex As New frmBdConex
                frmConex.ShowDialog()
            End If
        Else
            Dim Lector As New StreamReader(RutaArchivo)
            ' Any read or decrypt failure closes the reader, sends the file to the Recycle Bin and
            ' reopens the connection form. Execution then continues and builds CadenaConex from
            ' whatever fields were read before the error.
            Try
                BDServer = Lector.ReadLine()
                BDName = Lector.ReadLine()
                BDUser = Lector.ReadLine()
                BDpass = Cripto.DecryptData(Lector.ReadLine())
                varUrl = Lector.ReadLine()
            Catch ex As Exception
                Lector.Close()
                My.Computer.FileSystem.DeleteFile(RutaArchivo, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                Dim frmConex As New frmBdConex
                frmConex.ShowDialog()
            End Try
            CadenaConex = "Data Source=" & BDServer & ";Initial Catalog=" & BDName & ";User ID =" & BDUser & ";Password=" & BDpass & ""
            Lector.Close()
        End If
    End Sub

    ''' <summary>
    ''' configprinter.ini holds four lines: serial port, printer name, USB flag and width. A missing
    ''' fourth line makes ReadLine return Nothing, which equals "" in VB, so the width becomes 40. A
    ''' non-numeric width makes CInt throw.
    ''' </summary>
    Public Sub LeerArchivoConfiguracionPrinter()
        Dim RutaArchivo As String = Environment.CurrentDirectory & "\configprinter.ini"
        If File.Exists(RutaArchivo) Then
            Dim Lector As New StreamReader(RutaArchivo)
            Dim varTamaño As String = ""
            printerSerial = Lector.ReadLine()
            printerImpresora = Lector.ReadLine()
            printerUsb = Lector.ReadLine()
            varTamaño = Lector.ReadLine()
            If varTamaño = "" Then
                printerTamaño = 40
            Else
                printerTamaño = CInt(varTamaño)
            End If
            Lector.Close()
        Else
            printerSerial = "Seleccione..."
            printerImpresora = "Seleccione una Impresora..."
            ' Stores the text "False", since printerUsb is a string.
            printerUsb = CStr(False)
            printerTamaño = 40
        End If
    End Sub

    ''' <summary>
    ''' Sends the company name, serial and URL to the licence service and reads back the result. If
    ''' Error is "True", it returns False and leaves the dates unchanged. Otherwise it parses the
    ''' dates, saves them and the serial, and returns True. Any exception, whether from the network,
    ''' the JSON or a date, also returns False.
    ''' </summary>
    Public Function ValidarLicenciaWEB() As Object
        Dim Cripto As New Simple3Des("CHANGE_ME_KEY")
        Try
            Dim strUrl As String = UrlWeb & "GuardarLicencia?id_usuario=" & CodUsuarioWEB & "&codsistema=6&cliente=" & NombreSaint & "&serial=" & LicSaint & "&url=" & varUrl
            Dim strRespuesta As String = ""
            Dim arrDatos() As String = {""}
            Dim Cliente As New WebClient
            Cliente.Encoding = System.Text.Encoding.UTF8
            ' This property is process-wide, so it affects every later request in the application,
            ' not only this one.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim Solicitud As WebRequest = WebRequest.Create(strUrl)
            Solicitud.Proxy = WebRequest.GetSystemWebProxy()
            Solicitud.Method = "GET"
            Dim Flujo As Stream = Solicitud.GetResponse().GetResponseStream()
            Dim Lector As New StreamReader(Flujo)
            Dim strJson As String = ""
            Dim strLinea As String = ""
            Dim intPosicion As Integer = 0
            ' Only the first line is read, so the whole JSON must arrive on one line.
            strJson = Lector.ReadLine()
            Dim objJson As Object = JsonConvert.DeserializeObject(Of Object)(strJson)
            Dim Token As JToken
            Dim strError As String = ""
            Dim strErrorMensaje As String = ""
            Dim strFechaAct As String = ""
            Dim strFechaVenc As String = ""
            Dim Contador As Integer = 0
            ' An array of objects is expected, and each element overwrites the previous values, so
            ' only the last element counts. With an empty array the dates stay empty, CDate then
            ' throws, and the result is False.
            For Each Item As Object In objJson
                Contador += 1
                Token = JObject.Parse(Item.ToString())
                strError = CStr(Token.SelectToken("Error"))
                strErrorMensaje = CStr(Token.SelectToken("ErrorMensaje"))
                strFechaAct = CStr(Token.SelectToken("fecha_act"))
                strFechaVenc = CStr(Token.SelectToken("fecha_venc"))
            Next
            ' A JSON true or the string "True" both convert to "True" here. A missing field gives
            ' "" and processing continues.
            If strError = "True" Then
                Return False
            End If
            ' Formatting and reparsing drops the time, so FechaDiaWEB is midnight of the server's
            ' current day.
            FechaDiaWEB = CDate(Format(BuscarFechaLocal(), "yyyy-MM-dd"))
            FechaActivacionWEB = CDate(FechaMysql(strFechaAct))
            FechaVencimientoWEB = CDate(FechaMysql(strFechaVenc))
            ' Each date is converted with the current culture, encrypted twice and stored through
            ' SaveSetting in the current user's VB program settings. Readers must decrypt twice
            ' and parse with the same culture.
            SaveSetting("Garrarix_RalbeNia", "Counts", "FechaDiaWEB", Cripto.EncryptData(Cripto.EncryptData(CStr(FechaDiaWEB))))
            SaveSetting("Garrarix_RalbeNia", "Counts", "FechaActivacionWEB", Cripto.EncryptData(Cripto.EncryptData(CStr(FechaActivacionWEB))))
            SaveSetting("Garrarix_RalbeNia", "Counts", "FechaVencimientoWEB", Cripto.EncryptData(Cripto.EncryptData(CStr(FechaVencimientoWEB))))
            SaveSetting("Garrarix_RalbeNia", "Counts", "Serial", LicSaint)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the service for the published version of system 6 and returns the version field of the
    ''' last array element. An empty array or any failure gives "".
    ''' </summary>
    Public Function BuscarVersion() As Object
        Try
            Dim strUrl As String = UrlWeb & "BuscarVersion?codsistema=6"
            Dim strRespuesta As String = ""
            Dim arrDatos() As String = {""}
            Dim Cliente As New WebClient
            Cliente.Encoding = System.Text.Encoding.UTF8
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim Solicitud As WebRequest = WebRequest.Create(strUrl)
            Solicitud.Proxy = WebRequest.GetSystemWebProxy()
            Solicitud.Method = "GET"
            Dim Flujo As Stream = Solicitud.GetResponse().GetResponseStream()
            Dim Lector As New StreamReader(Flujo)
            Dim strJson As String = ""
            Dim strLinea As String = ""
            Dim intPosicion As Integer = 0
            strJson = Lector.ReadLine()
            Dim objJson As Object = JsonConvert.DeserializeObject(Of Object)(strJson)
            Dim Token As JToken
            Dim strError As String = ""
            Dim strErrorMensaje As String = ""
            Dim strVersion As String = ""
            Dim strFecha As String = ""
            Dim Contador As Integer = 0
            For Each Item As Object In objJson
                Contador += 1
                Token = JObject.Parse(Item.ToString())
                strVersion = CStr(Token.SelectToken("version"))
            Next
            Return strVersion
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sends the same request as ValidarLicenciaWEB but ignores Error, also records empresa in
    ''' CanalInstalador, and swallows every exception. If fecha_venc cannot be parsed,
    ''' CanalInstalador, FechaDiaWEB and FechaActivacionWEB have already changed, but nothing is
    ''' saved.
    ''' </summary>
    Public Sub VerificarSerial()
        Dim Cripto As New Simple3Des("CHANGE_ME_KEY")
        Try
            Dim strUrl As String = UrlWeb & "GuardarLicencia?id_usuario=" & CodUsuarioWEB & "&codsistema=6&cliente=" & NombreSaint & "&serial=" & LicSaint & "&url=" & varUrl
            Dim strRespuesta As String = ""
            Dim arrDatos() As String = {""}
            Dim Cliente As New WebClient
            Cliente.Encoding = System.Text.Encoding.UTF8
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim Solicitud As WebRequest = WebRequest.Create(strUrl)
            Solicitud.Proxy = WebRequest.GetSystemWebProxy()
            Solicitud.Method = "GET"
            Dim Flujo As Stream = Solicitud.GetResponse().GetResponseStream()
            Dim Lector As New StreamReader(Flujo)
            Dim strJson As String = ""
            Dim strLinea As String = ""
            Dim intPosicion As Integer = 0
            strJson = Lector.ReadLine()
            Dim objJson As Object = JsonConvert.DeserializeObject(Of Object)(strJson)
            Dim Token As JToken
            Dim strFechaAct As String = ""
            Dim strFechaVenc As String = ""
            Dim Contador As Integer = 0
            For Each Item As Object In objJson
                Contador += 1
                Token = JObject.Parse(Item.ToString())
                strFechaAct = CStr(Token.SelectToken("fecha_act"))
                strFechaVenc = CStr(Token.SelectToken("fecha_venc"))
                CanalInstalador = CStr(Token.SelectToken("empresa"))
            Next
            FechaDiaWEB = CDate(Format(BuscarFechaLocal(), "yyyy-MM-dd"))
            FechaActivacionWEB = CDate(FechaMysql(strFechaAct))
            FechaVencimientoWEB = CDate(FechaMysql(strFechaVenc))
            SaveSetting("Garrarix_RalbeNia", "Counts", "FechaDiaWEB", Cripto.EncryptData(Cripto.EncryptData(CStr(FechaDiaWEB))))
            SaveSetting("Garrarix_RalbeNia", "Counts", "FechaActivacionWEB", Cripto.EncryptData(Cripto.EncryptData(CStr(FechaActivacionWEB))))
            SaveSetting("Garrarix_RalbeNia", "Counts", "FechaVencimientoWEB", Cripto.EncryptData(Cripto.EncryptData(CStr(FechaVencimientoWEB))))
            SaveSetting("Garrarix_RalbeNia", "Counts", "Serial", LicSaint)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds the branch row by seq, replaces the BD globals with its server, database, user and
    ''' password, and builds CadenaConexSucursal. CadenaConex is not rebuilt, so it still targets
    ''' the original database. If no row matches, nothing changes.
    ''' </summary>
    Public Sub ConfiguracionEmpresasBD(varCodEmpresa As Integer)
        Dim dtSucursal As New DataTable
        Dim strSql As String = "SELECT * FROM sucursales WHERE seq='" & varCodEmpresa & "'"
        dtSucursal = BaseDatos.HacerQuery(strSql, CadenaConex).Copy()
        If dtSucursal.Rows.Count > 0 Then
            BDServer = dtSucursal.Rows(0)("servidor")
            BDName = dtSucursal.Rows(0)("basededatos")
            BDUser = dtSucursal.Rows(0)("usuario")
            BDpass = dtSucursal.Rows(0)("clave")
            CadenaConexSucursal = "Data Source=" & BDServer & ";Initial Catalog=" & BDName & ";User ID =" & BDUser & ";Password=" & BDpass & ""
        End If
    End Sub

    ''' <summary>
    ''' Needs CadenaConexSucursal set by ConfiguracionEmpresasBD first. Impuesto keeps its previous
    ''' value when the branch has no IVA row.
    ''' </summary>
    Public Sub BuscarImpuesto()
        Dim dtImpuesto As New DataTable
        Dim strSql As String = "SELECT * FROM SATAXES WHERE CodTaxs='IVA'"
        dtImpuesto = BaseDatos.HacerQuery(strSql, CadenaConexSucursal).Copy()
        If dtImpuesto.Rows.Count > 0 Then
            Impuesto = dtImpuesto.Rows(0)("MtoTax")
        End If
    End Sub

    ''' <summary>
    ''' Keeps the first five digits of a non-negative random integer: 1234567890 gives 12345, and 42
    ''' stays 42, so results range from 0 to 99999. Static keeps a single Random across calls, so
    ''' rapid calls do not reuse a seed.
    ''' </summary>
    Public Function GenerarNumeroAleatorioSin() As Integer
        Static Aleatorio As New Random
        Return CInt(Mid(Convert.ToString(Aleatorio.Next()), 1, 5))
    End Function

    ''' <summary>
    ''' Returns the column name when dbo.Tabla has the column Campo, otherwise "", so callers can
    ''' use it as an existence test. Apostrophes are doubled so the names stay inside their
    ''' literals. The parameter hides the module-level CadenaConexSucursal.
    ''' </summary>
    Public Function BuscarCampoTabla(Tabla As String, Campo As String, CadenaConexSucursal As String) As String
        Dim dtCampo As New DataTable
        Dim strSql As String = " SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = 'dbo' AND TABLE_NAME = '" & Replace(Tabla, "'", "''") & "' AND COLUMN_NAME = '" & Replace(Campo, "'", "''") & "' order by ORDINAL_POSITION"
        dtCampo = BaseDatos.HacerQuery(strSql, CadenaConexSucursal).Copy()
        If dtCampo.Rows.Count > 0 Then
            Return dtCampo.Rows(0)("COLUMN_NAME")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Queries the branch database. Both a missing product and a NULL commission give 0.
    ''' </summary>
    Public Function BuscarComision(varCodProd As String) As Double
        Dim dtComision As New DataTable
        Dim strSql As String = "SELECT Comision FROM SAPROD_11 where CodProd='" & Replace(varCodProd, "'", "''") & "'"
        dtComision = BaseDatos.HacerQuery(strSql, CadenaConexSucursal).Copy()
        If dtComision.Rows.Count > 0 Then
            If IsDBNull(dtComision.Rows(0)("Comision")) Then
                Return 0
            Else
                Return dtComision.Rows(0)("Comision")
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns 0 both for a product not found in the branch database and for a NULL stock value.
    ''' </summary>
    Public Function BuscarExistencia(varCodProd As String) As Double
        Dim dtExistencia As New DataTable
        Dim strSql As String = "SELECT Existen FROM SAPROD where CodProd='" & Replace(varCodProd, "'", "''") & "'"
        dtExistencia = BaseDatos.HacerQuery(strSql, CadenaConexSucursal).Copy()
        If dtExistencia.Rows.Count > 0 Then
            If IsDBNull(dtExistencia.Rows(0)("Existen")) Then
                Return 0
            Else
                Return dtExistencia.Rows(0)("Existen")
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Takes the url from the first row returned with Activo = '1'. Without ORDER BY, the choice
    ''' among several active rows follows the server's row order. With no active row, it returns
    ''' UrlWeb.
    ''' </summary>
    Public Function BuscarUrlConex() As String
        Dim dtConex As New DataTable
        Dim strSql As String = "SELECT url FROM RalbeNia_Conex WHERE Activo = '1' "
        dtConex = BaseDatos.HacerQuery(strSql, CadenaConex).Copy()
        If dtConex.Rows.Count > 0 Then
            Return dtConex.Rows(0)("url")
        Else
            Return UrlWeb
        End If
    End Function

    ''' <summary>
    ''' AppendText creates the file if needed, but the folder must already exist. Errors are not
    ''' caught here, so they reach the caller.
    ''' </summary>
    Public Sub RegistrarLog(varMensaje As String)
        Dim RutaLog As String = "C:\RalbeNia\SaintLog_100.txt"
        Dim Escritor As StreamWriter = File.AppendText(RutaLog)
        Escritor.WriteLine(varMensaje)
        Escritor.Flush()
        Escritor.Close()
    End Sub
End Module
