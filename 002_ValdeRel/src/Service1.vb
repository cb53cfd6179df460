' Runs as a Windows service that, on 20-second timers, walks the active branches listed in
' RalbeNia_Suc on the central database (CadenaConex), checks each branch's license and uploads
' branch data through the Upload_ routines while licensed days remain. OnStart loads configuration
' and the web URL, then sets nine timers to 20 seconds and enables them; OnStop disables them. The
' three Elapsed handlers run the same branch loop and differ only in which uploads they call. Each
' handler holds the shared Candado lock for its whole pass, because the loop writes module-level
' fields, so passes from different timers run strictly one after another. Errors and expired or
' unreachable branches are written to RalbeNia_Log, which is emptied once it holds more than 1000
' rows.
Imports System.ServiceProcess
Imports System.Timers

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Service1
    Inherits ServiceBase

    ''' <summary>
    ''' Each timer is created with a 50 ms interval, and OnStart replaces it with 20000 ms before
    ''' enabling. System.Timers.Timer raises Elapsed on a thread-pool thread, so passes from
    ''' different timers can overlap in time unless they take Candado.
    ''' </summary>
    Private WithEvents tim_Reg_Syncher As New Timers.Timer(50)
    Private WithEvents tim_Reg_Syncher_1 As New Timers.Timer(50)
    Private WithEvents tim_Reg_Syncher_2 As New Timers.Timer(50)
    Private WithEvents tim_Reg_Syncher_3 As New Timers.Timer(50)
    Private WithEvents tim_Reg_Syncher_4 As New Timers.Timer(50)
    Private WithEvents tim_Reg_Syncher_5 As New Timers.Timer(50)
    Private WithEvents tim_Reg_Syncher_6 As New Timers.Timer(50)
    Private WithEvents tim_Reg_Syncher_7 As New Timers.Timer(50)
    Private WithEvents tim_Reg_Syncher_8 As New Timers.Timer(50)
    Dim activo As String = ""
    ' The passes of all timers share the modules' globals (CadenaConexSucursales, DiasDisponibles,
    ' NombreSucursal, LicSucursal), so only one pass runs at a time.
    Private Shared ReadOnly Candado As New Object

    Private components As System.ComponentModel.IContainer

    Public Sub New()

        InitializeComponent()

    End Sub
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Both calls finish before any timer is enabled, so the first pass already sees UrlWeb and
        ' whatever the configuration read sets up.
        LeerArchivoConfiguracionBD()
        UrlWeb = BuscarUrlConex()

        ' Setting Interval before Enabled means each timer's first tick comes a full 20 seconds
        ' after start.
        tim_Reg_Syncher.Interval = 20000
        tim_Reg_Syncher.Enabled = True
        tim_Reg_Syncher_1.Interval = 20000
        tim_Reg_Syncher_1.Enabled = True
        tim_Reg_Syncher_2.Interval = 20000
        tim_Reg_Syncher_2.Enabled = True
        tim_Reg_Syncher_3.Interval = 20000
        tim_Reg_Syncher_3.Enabled = True
        tim_Reg_Syncher_4.Interval = 20000
        tim_Reg_Syncher_4.Enabled = True
        tim_Reg_Syncher_5.Interval = 20000
        tim_Reg_Syncher_5.Enabled = True
        tim_Reg_Syncher_6.Interval = 20000
        tim_Reg_Syncher_6.Enabled = True
        tim_Reg_Syncher_7.Interval = 20000
        tim_Reg_Syncher_7.Enabled = True
        tim_Reg_Syncher_8.Interval = 20000
        tim_Reg_Syncher_8.Enabled = True
    End Sub
    Protected Overrides Sub OnStop()
        ' Disabling stops only future ticks. A pass already inside a handler finishes its branch
        ' loop, and the Enabled = True at the end of that handler turns its timer on again.
        tim_Reg_Syncher.Enabled = False
        tim_Reg_Syncher_1.Enabled = False
        tim_Reg_Syncher_2.Enabled = False
        tim_Reg_Syncher_3.Enabled = False
        tim_Reg_Syncher_4.Enabled = False
        tim_Reg_Syncher_5.Enabled = False
        tim_Reg_Syncher_6.Enabled = False
        tim_Reg_Syncher_7.Enabled = False
        tim_Reg_Syncher_8.Enabled = False
    End Sub
    Private Sub tim_Reg_Syncher_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tim_Reg_Syncher.Elapsed
        Try

            ' Turning this timer off before waiting on the lock stops it from starting another
            ' pass while this one runs. Both the end of the Try and the Catch turn it back on,
            ' which restarts the 20-second countdown from the end of the pass.
            tim_Reg_Syncher.Enabled = False
            Threading.Monitor.Enter(Candado)
            ' Both bounds go through a short-time string and back to Date, and TimeOfDay carries
            ' seconds. So the test below skips exactly 00:00:00 and everything from 23:59:00 on:
            ' 23:58:40 runs a pass, 23:59:10 does not.
            Dim HoraInicio As Date = FormatDateTime(CDate("00:00"), DateFormat.ShortTime)
            Dim HoraFin As Date = FormatDateTime(CDate("23:59"), DateFormat.ShortTime)

            If TimeOfDay > HoraInicio And TimeOfDay < HoraFin Then

                Dim dtr As DataTable = HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                ' With no active branch rows, the loop is skipped and only the timer is re-armed.
                If dtr.Rows.Count > 0 Then
                    For index = 0 To dtr.Rows.Count - 1

                        ' Each active row of RalbeNia_Suc gets its own connection string,
                        ' built from its Servidor, BaseDatos, Usuario and Clave columns.
                        CadenaConexSucursales = "Data Source=" & dtr.Rows(index)("Servidor") & ";Initial Catalog=" & dtr.Rows(index)("BaseDatos") & ";User ID =" & dtr.Rows(index)("Usuario") & ";Password=" & dtr.Rows(index)("Clave") & ""
                        BuscarDatosSaintSuc(CadenaConexSucursales)
                        ' FechaDiaActual and DiasDisponibles are shared fields, so each branch
                        ' overwrites the previous branch's values. They are valid only inside this
                        ' iteration.
                        FechaDiaActual = BuscarFechaLocal()
                        Dim FechaLic As String = BuscarFechaLic(CadenaConexSucursales)
                        DiasDisponibles = BuscarDiasLic(CadenaConexSucursales)

                        ' The serial check runs when the stored license date is empty or differs
                        ' from today. For example, "" triggers it, today's date skips it, and any
                        ' older date triggers it.
                        If FechaLic = "" Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        Else
                            If FechaLic <> FechaDiaActual Then
                                VerificarSerial(LicSucursal, CadenaConexSucursales)
                            End If
                        End If

                        ' Because TimeOfDay includes seconds, this equality holds only when the
                        ' check happens at exactly 12:00:00.
                        If TimeOfDay = CDate(FormatDateTime(CDate("12:00"), DateFormat.ShortTime)) Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If

                        ' DiasDisponibles was read before the serial checks and is not read again
                        ' here. This test therefore uses BuscarDiasLic's value unless
                        ' VerificarSerial changes the shared field itself. Zero or fewer days logs
                        ' the branch instead of uploading.
                        If DiasDisponibles > 0 Then
                            ' NombreSucursal is set before the uploads so that all of them see the
                            ' current branch's name.
                            NombreSucursal = dtr.Rows(index)("Sucursal")
                            Upload_Saconf(CadenaConexSucursales)
                            Upload_Ssusrs(CadenaConexSucursales)
                            Upload_Sainsta(CadenaConexSucursales)
                            Upload_Sadepo(CadenaConexSucursales)
                            Upload_Satarj(CadenaConexSucursales)
                            Upload_Saoper(CadenaConexSucursales)
                            Upload_Saesta(CadenaConexSucursales)
                            Dim dtrLog As DataTable = HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            ' The log is trimmed per branch, after that branch's uploads: 1001
                            ' rows empties the whole table, while 1000 rows leaves it untouched.
                            If dtrLog.Rows.Count > 1000 Then
                                NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            ' Single quotes in the license text are doubled so the SQL string
                            ' literal stays intact. The timestamp is written as text in dd/MM/yyyy
                            ' HH:mm:ss form.
                            HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " |LIC VENCIDA o SIN CONEXION" & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                        End If
                    Next
                End If
            End If
            tim_Reg_Syncher.Enabled = True
        Catch ex As Exception
            ' Any exception ends the pass for all remaining branches and is logged; turning the
            ' timer back on here keeps the 20-second cycle going.
            tim_Reg_Syncher.Enabled = True
            ' The exception message gets the same quote doubling before insertion. Branches after
            ' the failing one are not processed until the next pass.
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            ' The lock is released even when the body throws, so a failed pass does not block the
            ' other timers' handlers.
            Threading.Monitor.Exit(Candado)
        End Try
    End Sub
    ''' <summary>
    ''' Same pass as the first handler, under the same lock and with the same license checks, time
    ''' window and log trimming. The only upload per licensed branch is Upload_Saclie.
    ''' </summary>
    Private Sub tim_Reg_Syncher_1_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tim_Reg_Syncher_1.Elapsed
        Try

            ' Disabled before taking the lock, for the same reason as in the first handler.
            tim_Reg_Syncher_1.Enabled = False
            Threading.Monitor.Enter(Candado)
            Dim HoraInicio As Date = FormatDateTime(CDate("00:00"), DateFormat.ShortTime)
            Dim HoraFin As Date = FormatDateTime(CDate("23:59"), DateFormat.ShortTime)

            If TimeOfDay > HoraInicio And TimeOfDay < HoraFin Then

                Dim dtr As DataTable = HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                If dtr.Rows.Count > 0 Then
                    For index = 0 To dtr.Rows.Count - 1

                        CadenaConexSucursales = "Data Source=" & dtr.Rows(index)("Servidor") & ";Initial Catalog=" & dtr.Rows(index)("BaseDatos") & ";User ID =" & dtr.Rows(index)("Usuario") & ";Password=" & dtr.Rows(index)("Clave") & ""
                        BuscarDatosSaintSuc(CadenaConexSucursales)
                        FechaDiaActual = BuscarFechaLocal()
                        Dim FechaLic As String = BuscarFechaLic(CadenaConexSucursales)
                        DiasDisponibles = BuscarDiasLic(CadenaConexSucursales)

                        If FechaLic = "" Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        Else
                            If FechaLic <> FechaDiaActual Then
                                VerificarSerial(LicSucursal, CadenaConexSucursales)
                            End If
                        End If

                        If TimeOfDay = CDate(FormatDateTime(CDate("12:00"), DateFormat.ShortTime)) Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If


                        ' A branch with days left uploads only through Upload_Saclie. Otherwise it
                        ' is logged as expired or unreachable.
                        If DiasDisponibles > 0 Then
                            NombreSucursal = dtr.Rows(index)("Sucursal")
                            Upload_Saclie(CadenaConexSucursales)
                            Dim dtrLog As DataTable = HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            If dtrLog.Rows.Count > 1000 Then
                                NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " |LIC VENCIDA o SIN CONEXION" & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                        End If
                    Next
                End If
            End If
            tim_Reg_Syncher_1.Enabled = True
        Catch ex As Exception
            ' Re-armed before logging, so the cycle continues even if writing the log row itself
            ' fails.
            tim_Reg_Syncher_1.Enabled = True
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            Threading.Monitor.Exit(Candado)
        End Try
    End Sub
    ''' <summary>
    ''' Same pass as the first handler, under the shared lock, but the only upload per licensed
    ''' branch is Upload_Saexis. Because it shares Candado, its pass waits for any running pass of
    ''' the other two handlers.
    ''' </summary>
    Private Sub tim_Reg_Syncher_2_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tim_Reg_Syncher_2.Elapsed
        Try

            tim_Reg_Syncher_2.Enabled = False
            Threading.Monitor.Enter(Candado)
            Dim HoraInicio As Date = FormatDateTime(CDate("00:00"), DateFormat.ShortTime)
            Dim HoraFin As Date = FormatDateTime(CDate("23:59"), DateFormat.ShortTime)

            If TimeOfDay > HoraInicio And TimeOfDay < HoraFin Then

                Dim dtr As DataTable = HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                If dtr.Rows.Count > 0 Then
                    For index = 0 To dtr.Rows.Count - 1

                        CadenaConexSucursales = "Data Source=" & dtr.Rows(index)("Servidor") & ";Initial Catalog=" & dtr.Rows(index)("BaseDatos") & ";User ID =" & dtr.Rows(index)("Usuario") & ";Password=" & dtr.Rows(index)("Clave") & ""
                        BuscarDatosSaintSuc(CadenaConexSucursales)
                        FechaDiaActual = BuscarFechaLocal()
                        Dim FechaLic As String = BuscarFechaLic(CadenaConexSucursales)
                        DiasDisponibles = BuscarDiasLic(CadenaConexSucursales)

                        If FechaLic = "" Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        Else
                            If FechaLic <> FechaDiaActual Then
                                VerificarSerial(LicSucursal, CadenaConexSucursales)
                            End If
                        End If

                        ' Matches only at exactly 12:00:00 when this line runs, as in the other
                        ' handlers.
                        If TimeOfDay = CDate(FormatDateTime(CDate("12:00"), DateFormat.ShortTime)) Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If

                        ' With days left, only Upload_Saexis runs for this branch. Otherwise an
                        ' expired-or-unreachable row is written instead.
                        If DiasDisponibles > 0 Then
                            NombreSucursal = dtr.Rows(index)("Sucursal")
                            Upload_Saexis(CadenaConexSucursales)
                            Dim dtrLog As DataTable = HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            If dtrLog.Rows.Count > 1000 Then
                                NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(LicSucursal, "'", "''") & " |LIC VENCIDA o SIN CONEXION" & "' ,'" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                        End If
                    Next
                End If
            End If
            tim_Reg_Syncher_2.Enabled = True
        Catch ex As Exception
            ' Re-arming in the Catch keeps this timer's 20-second cycle running after any error.
            tim_Reg_Syncher_2.Enabled = True
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            Threading.Monitor.Exit(Candado)
        End Try
    End Sub


End Class
