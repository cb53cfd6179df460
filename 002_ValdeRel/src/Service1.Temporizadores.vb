' Five timer handlers run the same pass over the active branches and differ only in which Upload_
' calls they make for each branch. Each pass reads the active rows of RalbeNia_Suc from the
' central database and builds each branch's connection string. It then refreshes that branch's
' license state and uploads only while DiasDisponibles is above zero. All five lock the shared
' Candado for the whole pass, so their bodies never overlap, which keeps the shared fields they
' overwrite per branch (CadenaConexSucursales, FechaDiaActual, DiasDisponibles, NombreSucursal)
' from mixing between passes. Errors and license failures go to RalbeNia_Log, which is emptied
' once it holds more than 1000 rows.
Imports System.Timers
Partial Public Class Service1


    ''' <summary>
    ''' Uploads through Upload_Saprod and then Upload_Saserv for each licensed active branch; the
    ''' four handlers below repeat this pass with other upload calls.
    ''' </summary>
    Private Sub tim_Reg_Syncher_3_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tim_Reg_Syncher_3.Elapsed
        Try
            ' Disabling the timer first stops it from raising another Elapsed on a pool thread
            ' while this pass runs; the lock alone would only queue that call behind this one.
            ' Re-enabling it at the end restarts the interval, so the next pass starts one
            ' interval after this one finishes.
            tim_Reg_Syncher_3.Enabled = False
            ' Every handler in this class takes Candado, so this pass waits here until any other
            ' handler's Finally has released it.
            Threading.Monitor.Enter(Candado)

            ' FormatDateTime returns a string, which is converted back to a Date holding only a
            ' time, so both bounds compare against TimeOfDay on the same default date.
            Dim Inicio As Date = FormatDateTime("00:00", DateFormat.ShortTime)
            Dim Fin As Date = FormatDateTime("23:59", DateFormat.ShortTime)
            ' Both bounds are strict, so a tick at 00:00:00 or at any time from 23:59:00 on skips
            ' the whole pass and only re-enables the timer. For example, a tick at 23:59:30 does
            ' nothing, while one at 23:58:59 proceeds.
            If TimeOfDay > Inicio And TimeOfDay < Fin Then
                Dim dt As DataTable
                ' Only rows whose Activo is '1' are visited, in the order the query returns them.
                ' With no rows the loop is skipped and the pass ends quietly.
                dt = BaseDatos.HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                If dt.Rows.Count > 0 Then
                    ' All per-branch state lives in class fields, so each iteration overwrites
                    ' what the previous branch set.
                    For cont = 0 To dt.Rows.Count - 1
                        '-Inicio.Sucursal
                        CadenaConexSucursales = "Data Source=" & dt.Rows(cont)("Servidor") & ";Initial Catalog=" & dt.Rows(cont)("BaseDatos") & ";User ID =" & dt.Rows(cont)("Usuario") & ";Password=" & dt.Rows(cont)("Clave") & ""
                        ' CadenaConexSucursales is built just above from the row's Servidor,
                        ' BaseDatos, Usuario and Clave columns, and every branch-side call in this
                        ' iteration uses it.
                        BuscarDatosSaintSuc(CadenaConexSucursales)
                        ' FechaDiaActual is refreshed for every branch rather than once per pass,
                        ' so the comparison below uses the local date at the moment this branch is
                        ' handled.
                        FechaDiaActual = BuscarFechaLocal()
                        Dim FechaLic As String = BuscarFechaLic(CadenaConexSucursales)
                        DiasDisponibles = BuscarDiasLic(CadenaConexSucursales)
                        ' VerificarSerial runs when the branch has no stored license date, or when
                        ' that date differs from FechaDiaActual; a branch whose stored date
                        ' matches today skips it.
                        If FechaLic = "" Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        ElseIf Not FechaLic = FechaDiaActual Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If

                        ' This test is independent of the date test above. It matches only when
                        ' TimeOfDay, which has whole-second precision, equals 12:00:00, so it
                        ' fires only for a branch reached during that second, possibly right after
                        ' the verification above.
                        If TimeOfDay = FormatDateTime("12:00", DateFormat.ShortTime) Then

                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        End If


                        ' The gate reads DiasDisponibles as it stands after the verification
                        ' calls. With 5 days the branch uploads; with 0 or a negative value it is
                        ' logged instead and the loop moves on.
                        If DiasDisponibles > 0 Then
                            ' NombreSucursal is assigned only on this path, from the row's
                            ' Sucursal column, right before the uploads.
                            NombreSucursal = dt.Rows(cont)("Sucursal")
                            ' If Upload_Saprod throws, Upload_Saserv, the log check and all later
                            ' branches are skipped for this pass.
                            Upload_Saprod(CadenaConexSucursales)
                            Upload_Saserv(CadenaConexSucursales)
                            ' The whole log table is read only to count its rows. More than 1000
                            ' clears it completely: 1001 rows leave none, while exactly 1000 are
                            ' kept. The check runs after every uploaded branch.
                            Dim dt_Log = BaseDatos.HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            If dt_Log.Rows.Count > 1000 Then
                                BaseDatos.NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            ' The failure row holds LicSucursal with single quotes doubled for the
                            ' SQL literal, a fixed suffix, and the local time as dd/MM/yyyy
                            ' HH:mm:ss.
                            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES (" + "'" + Replace(LicSucursal, "'", "''") + " |LIC VENCIDA o SIN CONEXION'" + " ," + "'" + Format(System.DateTime.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)

                        End If
                    Next
                End If
            End If
            ' Reached only when the pass ends without an exception; the Catch re-enables the timer
            ' on the other path.
            tim_Reg_Syncher_3.Enabled = True
        Catch ex As Exception
            ' Any exception ends the pass for the remaining branches and is logged. Branches after
            ' the failing one wait for the next tick, which starts again from the first branch.
            tim_Reg_Syncher_3.Enabled = True
            ' The timer is re-enabled before this insert, so it keeps running even if logging the
            ' error fails. Quotes in the message are doubled as in the license log.
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            ' Runs on both paths and releases Candado, letting a handler waiting on it begin its
            ' own pass.
            Threading.Monitor.Exit(Candado)
        End Try
    End Sub

    ''' <summary>
    ''' Same pass as the handler above, with Upload_Safact as the only upload for each licensed
    ''' branch.
    ''' </summary>
    Private Sub tim_Reg_Syncher_4_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tim_Reg_Syncher_4.Elapsed
        Try
            tim_Reg_Syncher_4.Enabled = False
            Threading.Monitor.Enter(Candado)

            Dim Inicio As Date = FormatDateTime("00:00", DateFormat.ShortTime)
            Dim Fin As Date = FormatDateTime("23:59", DateFormat.ShortTime)
            If TimeOfDay > Inicio And TimeOfDay < Fin Then
                Dim dt As DataTable
                ' RalbeNia_Suc is re-read on every tick, so a branch activated or deactivated
                ' between ticks is picked up on the next pass.
                dt = BaseDatos.HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                If dt.Rows.Count > 0 Then
                    For cont = 0 To dt.Rows.Count - 1
                        '-Inicio.Sucursal
                        CadenaConexSucursales = "Data Source=" & dt.Rows(cont)("Servidor") & ";Initial Catalog=" & dt.Rows(cont)("BaseDatos") & ";User ID =" & dt.Rows(cont)("Usuario") & ";Password=" & dt.Rows(cont)("Clave") & ""
                        BuscarDatosSaintSuc(CadenaConexSucursales)
                        FechaDiaActual = BuscarFechaLocal()
                        Dim FechaLic As String = BuscarFechaLic(CadenaConexSucursales)
                        DiasDisponibles = BuscarDiasLic(CadenaConexSucursales)
                        If FechaLic = "" Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        ElseIf Not FechaLic = FechaDiaActual Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If

                        If TimeOfDay = FormatDateTime("12:00", DateFormat.ShortTime) Then

                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        End If


                        If DiasDisponibles > 0 Then
                            NombreSucursal = dt.Rows(cont)("Sucursal")
                            ' An exception here still skips the log size check and every remaining
                            ' branch of this pass.
                            Upload_Safact(CadenaConexSucursales)
                            Dim dt_Log = BaseDatos.HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            If dt_Log.Rows.Count > 1000 Then
                                BaseDatos.NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES (" + "'" + Replace(LicSucursal, "'", "''") + " |LIC VENCIDA o SIN CONEXION'" + " ," + "'" + Format(System.DateTime.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)

                        End If
                    Next
                End If
            End If
            tim_Reg_Syncher_4.Enabled = True
        Catch ex As Exception
            tim_Reg_Syncher_4.Enabled = True
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            Threading.Monitor.Exit(Candado)
        End Try


    End Sub
    ''' <summary>
    ''' Same pass again, with Upload_Saitemfac as the only upload for each licensed branch.
    ''' </summary>
    Private Sub tim_Reg_Syncher_5_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tim_Reg_Syncher_5.Elapsed
        Try
            tim_Reg_Syncher_5.Enabled = False
            Threading.Monitor.Enter(Candado)

            Dim Inicio As Date = FormatDateTime("00:00", DateFormat.ShortTime)
            Dim Fin As Date = FormatDateTime("23:59", DateFormat.ShortTime)
            If TimeOfDay > Inicio And TimeOfDay < Fin Then
                Dim dt As DataTable
                dt = BaseDatos.HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                If dt.Rows.Count > 0 Then
                    For cont = 0 To dt.Rows.Count - 1
                        '-Inicio.Sucursal
                        CadenaConexSucursales = "Data Source=" & dt.Rows(cont)("Servidor") & ";Initial Catalog=" & dt.Rows(cont)("BaseDatos") & ";User ID =" & dt.Rows(cont)("Usuario") & ";Password=" & dt.Rows(cont)("Clave") & ""
                        BuscarDatosSaintSuc(CadenaConexSucursales)
                        FechaDiaActual = BuscarFechaLocal()
                        ' FechaLic and DiasDisponibles are both read from the branch database
                        ' before any verification in this iteration.
                        Dim FechaLic As String = BuscarFechaLic(CadenaConexSucursales)
                        DiasDisponibles = BuscarDiasLic(CadenaConexSucursales)
                        If FechaLic = "" Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        ElseIf Not FechaLic = FechaDiaActual Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If

                        If TimeOfDay = FormatDateTime("12:00", DateFormat.ShortTime) Then

                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        End If


                        If DiasDisponibles > 0 Then
                            NombreSucursal = dt.Rows(cont)("Sucursal")
                            ' Like the other uploads, it receives the branch connection string
                            ' explicitly, while NombreSucursal is left in the shared field set
                            ' just above.
                            Upload_Saitemfac(CadenaConexSucursales)
                            Dim dt_Log = BaseDatos.HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            If dt_Log.Rows.Count > 1000 Then
                                BaseDatos.NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES (" + "'" + Replace(LicSucursal, "'", "''") + " |LIC VENCIDA o SIN CONEXION'" + " ," + "'" + Format(System.DateTime.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)

                        End If
                    Next
                End If
            End If
            tim_Reg_Syncher_5.Enabled = True
        Catch ex As Exception
            tim_Reg_Syncher_5.Enabled = True
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            Threading.Monitor.Exit(Candado)
        End Try

    End Sub

    ''' <summary>
    ''' Same pass, uploading through Upload_Sacomp and then Upload_Saitemcom for each licensed
    ''' branch.
    ''' </summary>
    Private Sub tim_Reg_Syncher_6_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tim_Reg_Syncher_6.Elapsed
        Try
            tim_Reg_Syncher_6.Enabled = False
            Threading.Monitor.Enter(Candado)

            Dim Inicio As Date = FormatDateTime("00:00", DateFormat.ShortTime)
            Dim Fin As Date = FormatDateTime("23:59", DateFormat.ShortTime)
            If TimeOfDay > Inicio And TimeOfDay < Fin Then
                Dim dt As DataTable
                dt = BaseDatos.HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                If dt.Rows.Count > 0 Then
                    For cont = 0 To dt.Rows.Count - 1
                        '-Inicio.Sucursal
                        CadenaConexSucursales = "Data Source=" & dt.Rows(cont)("Servidor") & ";Initial Catalog=" & dt.Rows(cont)("BaseDatos") & ";User ID =" & dt.Rows(cont)("Usuario") & ";Password=" & dt.Rows(cont)("Clave") & ""
                        BuscarDatosSaintSuc(CadenaConexSucursales)
                        FechaDiaActual = BuscarFechaLocal()
                        Dim FechaLic As String = BuscarFechaLic(CadenaConexSucursales)
                        DiasDisponibles = BuscarDiasLic(CadenaConexSucursales)
                        If FechaLic = "" Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        ElseIf Not FechaLic = FechaDiaActual Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If

                        If TimeOfDay = FormatDateTime("12:00", DateFormat.ShortTime) Then

                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        End If


                        If DiasDisponibles > 0 Then
                            NombreSucursal = dt.Rows(cont)("Sucursal")
                            Upload_Sacomp(CadenaConexSucursales)
                            ' Runs only after Upload_Sacomp returns for this branch; an exception
                            ' there leaves this call out.
                            Upload_Saitemcom(CadenaConexSucursales)
                            Dim dt_Log = BaseDatos.HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            If dt_Log.Rows.Count > 1000 Then
                                BaseDatos.NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES (" + "'" + Replace(LicSucursal, "'", "''") + " |LIC VENCIDA o SIN CONEXION'" + " ," + "'" + Format(System.DateTime.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)

                        End If
                    Next
                End If
            End If
            tim_Reg_Syncher_6.Enabled = True
        Catch ex As Exception
            tim_Reg_Syncher_6.Enabled = True
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            Threading.Monitor.Exit(Candado)
        End Try

    End Sub
    ''' <summary>
    ''' Same pass, uploading through Upload_Saopei, Upload_Taspipavtav2 and Upload_Saipavta, in that
    ''' order, for each licensed branch.
    ''' </summary>
    Private Sub tim_Reg_Syncher_7_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tim_Reg_Syncher_7.Elapsed
        Try
            tim_Reg_Syncher_7.Enabled = False
            Threading.Monitor.Enter(Candado)

            Dim Inicio As Date = FormatDateTime("00:00", DateFormat.ShortTime)
            Dim Fin As Date = FormatDateTime("23:59", DateFormat.ShortTime)
            If TimeOfDay > Inicio And TimeOfDay < Fin Then
                Dim dt As DataTable
                dt = BaseDatos.HacerQuery("SELECT * FROM RalbeNia_Suc WHERE Activo='1' ", CadenaConex)
                If dt.Rows.Count > 0 Then
                    For cont = 0 To dt.Rows.Count - 1
                        '-Inicio.Sucursal
                        CadenaConexSucursales = "Data Source=" & dt.Rows(cont)("Servidor") & ";Initial Catalog=" & dt.Rows(cont)("BaseDatos") & ";User ID =" & dt.Rows(cont)("Usuario") & ";Password=" & dt.Rows(cont)("Clave") & ""
                        BuscarDatosSaintSuc(CadenaConexSucursales)
                        FechaDiaActual = BuscarFechaLocal()
                        Dim FechaLic As String = BuscarFechaLic(CadenaConexSucursales)
                        DiasDisponibles = BuscarDiasLic(CadenaConexSucursales)
                        If FechaLic = "" Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        ElseIf Not FechaLic = FechaDiaActual Then
                            VerificarSerial(LicSucursal, CadenaConexSucursales)
                        End If

                        If TimeOfDay = FormatDateTime("12:00", DateFormat.ShortTime) Then

                            VerificarSerial(LicSucursal, CadenaConexSucursales)

                        End If


                        If DiasDisponibles > 0 Then
                            NombreSucursal = dt.Rows(cont)("Sucursal")
                            Upload_Saopei(CadenaConexSucursales)
                            Upload_Taspipavtav2(CadenaConexSucursales)
                            ' Reached only when both earlier uploads for this branch have returned
                            ' without an exception.
                            Upload_Saipavta(CadenaConexSucursales)
                            Dim dt_Log = BaseDatos.HacerQuery("SELECT * from RalbeNia_Log", CadenaConex)
                            If dt_Log.Rows.Count > 1000 Then
                                BaseDatos.NonQuery("DELETE FROM RalbeNia_Log", CadenaConex)
                            End If
                        Else
                            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES (" + "'" + Replace(LicSucursal, "'", "''") + " |LIC VENCIDA o SIN CONEXION'" + " ," + "'" + Format(System.DateTime.Now, "dd/MM/yyyy HH:mm:ss") + "')", CadenaConex)

                        End If
                    Next
                End If
            End If
            tim_Reg_Syncher_7.Enabled = True
        Catch ex As Exception
            tim_Reg_Syncher_7.Enabled = True
            BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) VALUES ('" & Replace(ex.Message.ToString, "'", "''") & "','" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
        Finally
            ' Releasing the lock here, after the timer was already re-enabled, lets whichever
            ' handler is waiting on Candado run next.
            Threading.Monitor.Exit(Candado)
        End Try

    End Sub
End Class
