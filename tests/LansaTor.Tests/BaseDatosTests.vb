''' <summary>
''' Checks the program's BaseDatos helpers against a fresh catalog per test. It covers HacerQuery's
''' column types and date filters, NonQuery's return value, HacerQuery throwing SqlException,
''' ProbarConexion, and BuscarDatosSaint filling LicSaint, NombreSaint, Factor and VersionSaint from
''' SACONF.
''' </summary>
Public Class BaseDatosTests

    <Fact>
    Public Sub HacerQueryGivesSqlServerTypesAndFiltersByDate()
        Dim cadena As String = NuevoCatalogo("tSucursal")
        BaseDatos.NonQuery("INSERT INTO SAACXP (CodProv,NroUnico,FechaE,Monto,NumeroD) VALUES ('P1',7,'2026-12-01 10:30:00',12.5,NULL)", cadena)
        BaseDatos.NonQuery("INSERT INTO SAACXP (CodProv,NroUnico,FechaE,Monto) VALUES ('P2',8,'2026-12-09 08:00:00',3)", cadena)
        ' Only P1, dated 2026-12-01, lies in the 30 Nov to 1 Dec range and matches the Format
        ' filter, while P2 on 9 December fails both, so one row returns. FechaE is read twice: as
        ' text through CONVERT style 20, and raw as Fecha, which must come back as a Date.
        Dim tabla As DataTable = BaseDatos.HacerQuery("SELECT TOP 1000 IsNull(CodProv,'') As CodProv,NroUnico,IsNull(CONVERT(varchar,FechaE,20),'') as FechaE,Monto,NumeroD,FechaE As Fecha,IsNull(NroUnico,0) As Otro FROM SAACXP WHERE cast(FechaE as Date) Between cast('2026-11-30' As Date) AND cast('2026-12-01' As Date) AND Format(FechaE,'yyyy-MM-dd') = '2026-12-01'", cadena)

        Assert.Equal(1, tabla.Rows.Count)
        Dim fila As DataRow = tabla.Rows(0)
        Assert.Equal("P1", fila("CodProv"))
        Assert.Equal(7, fila("NroUnico"))
        Assert.Equal("2026-12-01 10:30:00", fila("FechaE"))
        Assert.Equal(12.5, fila("Monto"))
        Assert.Equal(DBNull.Value, fila("NumeroD"))
        Assert.Equal(New Date(2026, 12, 1, 10, 30, 0), fila("Fecha"))
        Assert.IsType(Of Integer)(fila("Otro"))
    End Sub

    <Fact>
    Public Sub NonQueryReportsFailureAndHacerQueryThrows()
        Dim cadena As String = NuevoCatalogo("tSucursal")
        ' NonQuery gives False when the statement runs and True when it fails. The first ALTER
        ' adds NroSerialDs to the fresh catalog, and the second fails because the column now
        ' exists.
        Assert.False(BaseDatos.NonQuery("ALTER TABLE [dbo].[SACONF] ADD NroSerialDs varchar(25) null ", cadena))
        Assert.True(BaseDatos.NonQuery("ALTER TABLE [dbo].[SACONF] ADD NroSerialDs varchar(25) null ", cadena))
        Assert.Throws(Of SqlClient.SqlException)(Function() BaseDatos.HacerQuery("SELECT Nada FROM NoExiste", cadena))
    End Sub

    <Fact>
    Public Sub ProbarConexionTellsWhetherTheServerAnswers()
        Assert.True(BaseDatos.ProbarConexion(NuevoCatalogo("tSucursal")))
        ' Nothing listens on port 1, so the probe must return False rather than throw.
        Assert.False(BaseDatos.ProbarConexion("Data Source=127.0.0.1,1;Initial Catalog=x;User ID =sa;Password=x;Connect Timeout=3"))
    End Sub

    <Fact>
    Public Sub BuscarDatosSaintCopiesTheSerialOnlyOnTheFirstRun()
        CadenaConex = NuevoCatalogo("tPrincipal")
        BaseDatos.NonQuery("INSERT INTO SACONF (Descrip,NroSerial,Factor,FactorM,IdVersion) VALUES ('EMPRESA PRINCIPAL','SER-1',36.5,1,3)", CadenaConex)

        BuscarDatosSaint()
        Assert.Equal("SER-1", LicSaint)
        Assert.Equal("EMPRESA PRINCIPAL", NombreSaint)
        Assert.Equal(36.5, Factor)
        Assert.Equal(3, VersionSaint)

        BaseDatos.NonQuery("UPDATE SACONF SET NroSerial = 'SER-2'", CadenaConex)
        BuscarDatosSaint()
        ' LicSaint keeps SER-1 after NroSerial changes, because the serial is copied only on the
        ' first run.
        Assert.Equal("SER-1", LicSaint)
    End Sub

End Class
