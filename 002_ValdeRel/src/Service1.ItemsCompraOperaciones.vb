' Moves queued change rows from two staging tables in a branch database (DsDashSaItemCom and
' DsDashSaOpeI) to a JSON web service. Each routine reads up to 1000 rows ordered by Id through
' the branch connection string it receives, maps them to detail objects stamped with LicSucursal,
' serializes the list, and POSTs it as UTF-8 to varUrl plus a route name. The JSON reply decides
' what happens next: on "COD_000" each sent row is deleted by Id on the branch connection,
' otherwise the rows stay for a later call. Log entries go to RalbeNia_Log through CadenaConex, a
' different connection from the branch one. Because the select takes the lowest Ids first,
' repeated calls drain each queue oldest first.
Imports System.IO
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Service1

    ''' <summary>
    ''' Sends one batch of up to 1000 DsDashSaItemCom rows to the dashboard service. Rows are
    ''' deleted from the branch table only once the service accepts the batch; a failed post leaves
    ''' them queued and is written to the log.
    ''' </summary>
    Private Sub Upload_Saitemcom(ByVal CadenaConexSuc As String)
        Dim dtSaitemcom As New DataTable
        ' The three date columns arrive as text in SQL Server style 20 (yyyy-mm-dd hh:mi:ss), and
        ' a null date becomes an empty string, not DBNull.
        Dim SqlString = "SELECT TOP 1000 Id,TipoCom,NumeroD,CodProv,OTipo,ONumero,NroLinea,NroLineaC,CodItem,CodUbic,Descrip1,Descrip2,Descrip3,Descrip4,Descrip5,Descrip6,Descrip7,Descrip8,Descrip9,Descrip10,Refere,Signo,Cantidad,CantidadO,Tara,ExistAntU,ExistAnt,CantidadU,CantidadA,CantidadUA,Costo,MtoTax,TotalItem,Precio1,Precio2,Precio3,Precio,Descto,NroUnicoL,NroLote,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,IsNull(CONVERT(varchar,FechaL,20),'') as FechaL,IsNull(CONVERT(varchar,FechaV,20),'') as FechaV,EsServ,EsUnid,EsFreeP,EsPesa,EsExento,UsaServ,DEsLote,DEsSeri,CodSucu,Evento FROM DsDashSaItemCom  order by Id "
        dtSaitemcom = BaseDatos.HacerQuery(SqlString, CadenaConexSuc)
        ' An empty queue returns at once, with no request sent and no log row written.
        If (dtSaitemcom.Rows.Count > 0) Then

            ' The Try also covers the read loop, so an exception partway through is logged and the
            ' batch stays queued.
            Try

                Dim v_list As List(Of SaitemcomDetails) = New List(Of SaitemcomDetails)()
                For i = 0 To dtSaitemcom.Rows.Count - 1
                    ' Each row becomes one SaitemcomDetails, and every item gets the same Serial
                    ' value, LicSucursal. Text columns go through IIf so that DBNull becomes "".
                    ' Numeric and flag columns are copied as they come. Id is not copied into the
                    ' item; it stays only in dtSaitemcom and is used for the deletes after a
                    ' successful post.
                    v_list.Add(New SaitemcomDetails With {
                               .Serial = LicSucursal,
                               .TipoCom = dtSaitemcom.Rows(i)("TipoCom"),
                               .NumeroD = dtSaitemcom.Rows(i)("NumeroD"),
                               .Codprov = dtSaitemcom.Rows(i)("CodProv"),
                               .OTipo = IIf(IsDBNull(dtSaitemcom.Rows(i)("OTipo")) = True, "", dtSaitemcom.Rows(i)("OTipo")),
                               .ONumero = IIf(IsDBNull(dtSaitemcom.Rows(i)("ONumero")) = True, "", dtSaitemcom.Rows(i)("ONumero")),
                               .NroLinea = dtSaitemcom.Rows(i)("NroLinea"),
                               .NroLineaC = dtSaitemcom.Rows(i)("NroLineaC"),
                               .CodItem = IIf(IsDBNull(dtSaitemcom.Rows(i)("CodItem")) = True, "", dtSaitemcom.Rows(i)("CodItem")),
                               .CodUbic = IIf(IsDBNull(dtSaitemcom.Rows(i)("CodUbic")) = True, "", dtSaitemcom.Rows(i)("CodUbic")),
                                .Descrip1 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip1")) = True, "", dtSaitemcom.Rows(i)("Descrip1")),
                                .Descrip2 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip2")) = True, "", dtSaitemcom.Rows(i)("Descrip2")),
                                .Descrip3 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip3")) = True, "", dtSaitemcom.Rows(i)("Descrip3")),
                                .Descrip4 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip4")) = True, "", dtSaitemcom.Rows(i)("Descrip4")),
                                .Descrip5 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip5")) = True, "", dtSaitemcom.Rows(i)("Descrip5")),
                                .Descrip6 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip6")) = True, "", dtSaitemcom.Rows(i)("Descrip6")),
                                .Descrip7 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip7")) = True, "", dtSaitemcom.Rows(i)("Descrip7")),
                                .Descrip8 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip8")) = True, "", dtSaitemcom.Rows(i)("Descrip8")),
                                .Descrip9 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip9")) = True, "", dtSaitemcom.Rows(i)("Descrip9")),
                                .Descrip10 = IIf(IsDBNull(dtSaitemcom.Rows(i)("Descrip10")) = True, "", dtSaitemcom.Rows(i)("Descrip10")),
                                .Refere = IIf(IsDBNull(dtSaitemcom.Rows(i)("Refere")) = True, "", dtSaitemcom.Rows(i)("Refere")),
                                .Signo = dtSaitemcom.Rows(i)("Signo"),
                                .Cantidad = dtSaitemcom.Rows(i)("Cantidad"),
                                .CantidadO = dtSaitemcom.Rows(i)("CantidadO"),
                                .Tara = dtSaitemcom.Rows(i)("Tara"),
                                .ExistAntU = dtSaitemcom.Rows(i)("ExistAntU"),
                               .ExistAnt = dtSaitemcom.Rows(i)("ExistAnt"),
                               .CantidadU = dtSaitemcom.Rows(i)("CantidadU"),
                               .CantidadA = dtSaitemcom.Rows(i)("CantidadA"),
                               .CantidadUA = dtSaitemcom.Rows(i)("CantidadUA"),
                               .Costo = dtSaitemcom.Rows(i)("Costo"),
                               .MtoTax = dtSaitemcom.Rows(i)("MtoTax"),
                               .TotalItem = dtSaitemcom.Rows(i)("TotalItem"),
                               .Precio1 = dtSaitemcom.Rows(i)("Precio1"),
                               .Precio2 = dtSaitemcom.Rows(i)("Precio2"),
                               .Precio3 = dtSaitemcom.Rows(i)("Precio3"),
                               .Precio = dtSaitemcom.Rows(i)("Precio"),
                               .Descto = dtSaitemcom.Rows(i)("Descto"),
                               .NroUnicoL = dtSaitemcom.Rows(i)("NroUnicoL"),
                                .NroLote = IIf(IsDBNull(dtSaitemcom.Rows(i)("NroLote")) = True, "", dtSaitemcom.Rows(i)("NroLote")),
                                .FechaE = IIf(IsDBNull(dtSaitemcom.Rows(i)("FechaE")) = True, "", dtSaitemcom.Rows(i)("FechaE")),
                                .FechaL = IIf(IsDBNull(dtSaitemcom.Rows(i)("FechaL")) = True, "", dtSaitemcom.Rows(i)("FechaL")),
                                .FechaV = IIf(IsDBNull(dtSaitemcom.Rows(i)("FechaV")) = True, "", dtSaitemcom.Rows(i)("FechaV")),
                               .EsServ = dtSaitemcom.Rows(i)("EsServ"),
                               .EsUnid = dtSaitemcom.Rows(i)("EsUnid"),
                               .EsFreeP = dtSaitemcom.Rows(i)("EsFreeP"),
                               .EsPesa = dtSaitemcom.Rows(i)("EsPesa"),
                               .EsExento = dtSaitemcom.Rows(i)("EsExento"),
                               .UsaServ = dtSaitemcom.Rows(i)("UsaServ"),
                               .DEsLote = dtSaitemcom.Rows(i)("DEsLote"),
                               .DEsSeri = dtSaitemcom.Rows(i)("DEsSeri"),
                                .CodSucu = IIf(IsDBNull(dtSaitemcom.Rows(i)("CodSucu")) = True, "", dtSaitemcom.Rows(i)("CodSucu")),
                               .Evento = dtSaitemcom.Rows(i)("Evento")
                           })
                Next

                Dim serializedData As String

                Dim response As StreamReader
                Dim sResponse As String = ""
                ' Produces a JSON array with one object per row, using the property names
                ' SaitemcomDetails defines.
                serializedData = JsonConvert.SerializeObject(v_list)
                ' No separator is inserted, so varUrl has to end with the trailing slash before
                ' the route name.
                Dim UrlRoute As String = varUrl & "SaitemcomWs"
                Dim encoding = New UTF8Encoding()
                ' ContentLength below must be the byte count, not the string length. For example,
                ' "ñ" is one character but two UTF-8 bytes.
                Dim byteData() As Byte = encoding.GetBytes(serializedData)
                Dim postReq As HttpWebRequest = DirectCast(WebRequest.Create(UrlRoute), HttpWebRequest)
                postReq.Method = "POST"
                postReq.KeepAlive = True
                postReq.ContentType = "application/json"
                postReq.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                postReq.ContentLength = byteData.Length
                ' The body is written and its stream closed before GetResponse is called, because
                ' the request cannot complete while the request stream is still open.
                Dim postreqstream As Stream = postReq.GetRequestStream()
                postreqstream.Write(byteData, 0, byteData.Length)
                postreqstream.Close()
                Dim postresponse As HttpWebResponse
                ' For an HTTP error status, GetResponse throws a WebException, which lands in the
                ' Catch below; the rows stay queued.
                postresponse = DirectCast(postReq.GetResponse(), HttpWebResponse)
                response = New StreamReader(postresponse.GetResponseStream())
                sResponse = response.ReadToEnd()
                response.Close()
                postresponse.Close()
                ' The whole body is parsed as one JSON object. A body that is not a JSON object
                ' throws and is logged by the Catch.
                Dim jsonResponse As JObject = JObject.Parse(sResponse)

                ' Only an exact "COD_000" in the "success" property counts as acceptance. A
                ' missing property or any other value takes the Else branch.
                If jsonResponse("success") = "COD_000" Then
                    ' Rows are deleted one statement at a time. If a delete fails partway, the
                    ' earlier rows are already gone and the rest are sent again on the next call.
                    For i As Integer = 0 To dtSaitemcom.Rows.Count - 1
                        BaseDatos.NonQuery("DELETE DsDashSaItemCom WHERE Id='" & dtSaitemcom.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    ' The success entry is written through CadenaConex, not the branch connection.
                    ' Fecha is stored as text in dd/MM/yyyy HH:mm:ss format.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) " _
                                 & "VALUES ('" & LicSucursal & " | UPLOAD SAITEMCOM' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                Else
                    ' The service's "mensaje" text is logged with each single quote doubled so it
                    ' stays inside the SQL literal; for example, it's becomes it''s.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) " _
                                 & "VALUES ('" & jsonResponse("mensaje").ToString().Replace("'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If
            Catch ex As Exception
                ' Catches network errors, HTTP error statuses, unparsable replies and failed
                ' deletes alike. Only the exception message is kept.
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) " _
                                 & "VALUES ('" & ex.Message.ToString.Replace("'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Same flow as Upload_Saitemcom for DsDashSaOpeI rows, but the read loop runs outside the
    ''' Try.
    ''' </summary>
    Private Sub Upload_Saopei(ByVal CadenaConexSuc As String)
        Dim dtSaopei As DataTable
        Dim SqlString = ""
        ' Every column except Id and Evento is wrapped in IsNull. This is why the mapping below
        ' assigns values directly, without the DBNull checks used in Upload_Saitemcom.
        SqlString = "SELECT TOP 1000 Id,IsNull(CodSucu,'') As CodSucu, IsNull(TipoOpI,'') As TipoOpI, IsNull(NumeroD,'') As NumeroD, IsNull(NroUnico,0) As NroUnico, IsNull(CodEsta,'') As CodEsta, IsNull(CodUsua,'') As CodUsua, IsNull(CodUbic,'') As CodUbic, IsNull(Signo,0) As Signo, IsNull(CONVERT(varchar,FechaT,20),'') as FechaT, IsNull(OTipo,'') As OTipo, IsNull(ONumero,'') As ONumero, IsNull(Autori,'') As Autori, IsNull(Respon,'') As Respon, IsNull(UsoMat,'') As UsoMat, IsNull(OrdenC,'') As OrdenC, IsNull(Monto,0) As Monto, IsNull(CONVERT(varchar,FechaE,20),'') as FechaE, IsNull(CodOper,'') As CodOper, IsNull(UsoInterno,0) As UsoInterno, IsNull(Notas1,'') As Notas1, IsNull(Notas2,'') As Notas2, IsNull(Notas3,'') As Notas3, IsNull(Notas4,'') As Notas4, IsNull(Notas5,'') As Notas5, IsNull(Notas6,'') As Notas6, IsNull(Notas7,'') As Notas7, IsNull(Notas8,'') As Notas8, IsNull(Notas9,'') As Notas9, IsNull(Notas10,'') As Notas10, Evento FROM DsDashSaOpeI order by Id "
        dtSaopei = BaseDatos.HacerQuery(SqlString, CadenaConexSuc)
        ' As in Upload_Saitemcom, an empty result skips the request and the logging entirely.
        If (dtSaopei.Rows.Count > 0) Then

            Dim v_list As List(Of SaopeiDetails) = New List(Of SaopeiDetails)()
            ' An exception in this loop is not caught here and propagates to the caller.
            For i = 0 To dtSaopei.Rows.Count - 1
                ' Each row becomes one SaopeiDetails with Serial set to LicSucursal. Id is left
                ' out and used only by the deletes further down.
                v_list.Add(New SaopeiDetails With {
                           .Serial = LicSucursal,
                           .CodSucu = dtSaopei.Rows(i)("CodSucu"),
                           .TipoOpI = dtSaopei.Rows(i)("TipoOpI"),
                           .NumeroD = dtSaopei.Rows(i)("NumeroD"),
                           .NroUnico = dtSaopei.Rows(i)("NroUnico"),
                           .CodEsta = dtSaopei.Rows(i)("CodEsta"),
                           .CodUsua = dtSaopei.Rows(i)("CodUsua"),
                           .CodUbic = dtSaopei.Rows(i)("CodUbic"),
                           .Signo = dtSaopei.Rows(i)("Signo"),
                           .FechaT = dtSaopei.Rows(i)("FechaT"),
                           .OTipo = dtSaopei.Rows(i)("OTipo"),
                           .ONumero = dtSaopei.Rows(i)("ONumero"),
                           .Autori = dtSaopei.Rows(i)("Autori"),
                           .Respon = dtSaopei.Rows(i)("Respon"),
                           .UsoMat = dtSaopei.Rows(i)("UsoMat"),
                           .OrdenC = dtSaopei.Rows(i)("OrdenC"),
                           .Monto = dtSaopei.Rows(i)("Monto"),
                           .FechaE = dtSaopei.Rows(i)("FechaE"),
                           .CodOper = dtSaopei.Rows(i)("CodOper"),
                           .UsoInterno = dtSaopei.Rows(i)("UsoInterno"),
                           .Notas1 = dtSaopei.Rows(i)("Notas1"),
                           .Notas2 = dtSaopei.Rows(i)("Notas2"),
                           .Notas3 = dtSaopei.Rows(i)("Notas3"),
                           .Notas4 = dtSaopei.Rows(i)("Notas4"),
                           .Notas5 = dtSaopei.Rows(i)("Notas5"),
                           .Notas6 = dtSaopei.Rows(i)("Notas6"),
                           .Notas7 = dtSaopei.Rows(i)("Notas7"),
                           .Notas8 = dtSaopei.Rows(i)("Notas8"),
                           .Notas9 = dtSaopei.Rows(i)("Notas9"),
                           .Notas10 = dtSaopei.Rows(i)("Notas10"),
                           .Evento = dtSaopei.Rows(i)("Evento")
                       })
            Next

            Dim serializedData As String

            Dim response As StreamReader
            ' Serialization runs before the Try, so a failure here also reaches the caller instead
            ' of the log.
            serializedData = JsonConvert.SerializeObject(v_list)

            Try

                ' ServicePointManager.SecurityProtocol is a process-wide setting. Setting it here
                ' lets this and any later HttpWebRequest in the process negotiate TLS 1.2, 1.1 or
                ' 1.0, including Upload_Saitemcom if it runs afterwards.
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls

                Dim UrlRoute As String = varUrl & "SaopeiWs"
                Dim encoding = New UTF8Encoding()
                Dim byteData() As Byte = encoding.GetBytes(serializedData)
                Dim postReq As HttpWebRequest = DirectCast(WebRequest.Create(UrlRoute), HttpWebRequest)
                postReq.Method = "POST"
                postReq.KeepAlive = True
                ' Timeout is in milliseconds: 1,000,000 ms is about 16 minutes 40 seconds.
                ' Upload_Saitemcom leaves the default of 100 seconds.
                postReq.Timeout = 1000000
                postReq.ContentType = "application/json"
                postReq.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; ru; rv:1.9.2.3) Gecko/20100401 Firefox/4.0 (.NET CLR 3.5.30729)"
                postReq.ContentLength = byteData.Length
                Dim postreqstream As Stream = postReq.GetRequestStream()
                postreqstream.Write(byteData, 0, byteData.Length)
                postreqstream.Close()
                Dim postresponse As HttpWebResponse
                postresponse = DirectCast(postReq.GetResponse(), HttpWebResponse)
                response = New StreamReader(postresponse.GetResponseStream())
                Dim res As String = ""
                ' Only the first line of the body is read, so the parser below expects the entire
                ' JSON reply on one line.
                res = response.ReadLine()
                response.Close()
                postresponse.Close()

                ' arr holds the values of the reply's top-level properties in document order, with
                ' room for 111 entries.
                Dim arr(110) As Object
                Dim jsonResponse As JObject = JObject.Parse(res)
                Dim mytoken As List(Of Newtonsoft.Json.Linq.JToken) = jsonResponse.Children.ToList()
                Dim ControlArray As Integer = 0

                ' The children of a JObject are its JProperty entries, so the cast holds. For
                ' example, {"success":"COD_000","mensaje":"ok"} gives arr(0) = "COD_000" and
                ' arr(1) = "ok", whatever the property names are.
                For Each item As Newtonsoft.Json.Linq.JProperty In mytoken
                    Dim y1 As Object = item.Value
                    arr(ControlArray) = y1

                    ControlArray = ControlArray + 1

                Next
                ControlArray = 0

                ' The first property's value is read as the status code. Its position matters, not
                ' its name.
                Dim Vr_result As String = arr(0)

                ''''' If Response is success , do something 
                If Vr_result = "COD_000" Then
                    ' The rows are deleted by Id on the branch connection, one statement each. A
                    ' failure partway leaves the remaining rows queued for the next call.
                    For i As Integer = 0 To dtSaopei.Rows.Count - 1
                        BaseDatos.NonQuery("DELETE DsDashSaOpeI WHERE Id='" & dtSaopei.Rows(i)("Id") & "' ", CadenaConexSuc)
                    Next
                    ' The success entry goes through CadenaConex with the same dd/MM/yyyy HH:mm:ss
                    ' text timestamp used in Upload_Saitemcom.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) " _
                                    & "VALUES ('" & LicSucursal & " | UPLOAD TABLA SAOPEI','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
                End If

                ''''' If Webservice Response is catch Exception 
                If Vr_result = "CODE_000" Then
                    ' Only a status of exactly "CODE_000" writes this entry, using the second
                    ' property's value with its quotes doubled. Any status other than COD_000 and
                    ' CODE_000 leaves the rows queued and writes nothing.
                    BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) " _
                                 & "VALUES ('TRY CATCH TABLA SAOPEI - " & arr(1).ToString().Replace("'", "''") & "' ,'" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)

                End If
            Catch ex As Exception
                ' Covers failures from the TLS setting through to the deletes. Only the exception
                ' message is logged, with its quotes doubled.
                BaseDatos.HacerQuery("INSERT INTO RalbeNia_Log (Descripcion,Fecha) " _
                             & "VALUES ('" & ex.Message.ToString.Replace("'", "''") & "','" & Format(DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "')", CadenaConex)
            End Try
        End If
    End Sub


End Class
