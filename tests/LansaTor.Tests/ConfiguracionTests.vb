''' <summary>
''' Writes configuracion.ini through CrearArchivoConfiguracionBD in a new temporary working folder
''' and clears the module fields. It then checks that LeerArchivoConfiguracionBD restores each value
''' and builds CadenaConex, while the file's text never holds the plain password.
''' </summary>
Public Class ConfiguracionTests

    <Fact>
    Public Sub ConfigurationFileRoundTripsWithTheEncryptedPassword()
        Dim anterior As String = Environment.CurrentDirectory
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "cfg" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        ' The ini file is written in the current directory, so the test moves into a new folder
        ' and restores the old one in Finally.
        Environment.CurrentDirectory = carpeta
        Try
            CrearArchivoConfiguracionBD("127.0.0.1,14330", "Principal", "sa", "Clave Secreta", "http://127.0.0.1:18080/")
            ' Cleared so that the assertions below pass only if LeerArchivoConfiguracionBD sets
            ' each field again.
            BDServer = "" : BDName = "" : BDUser = "" : BDpass = "" : varUrl = ""
            Dim texto As String = File.ReadAllText(Path.Combine(carpeta, "configuracion.ini"))
            Assert.DoesNotContain("Clave Secreta", texto)

            LeerArchivoConfiguracionBD()

            Assert.Equal("127.0.0.1,14330", BDServer)
            Assert.Equal("Principal", BDName)
            Assert.Equal("sa", BDUser)
            Assert.Equal("Clave Secreta", BDpass)
            Assert.Equal("http://127.0.0.1:18080/", varUrl)
            Assert.Equal("Data Source=127.0.0.1,14330;Initial Catalog=Principal;User ID =sa;Password=Clave Secreta", CadenaConex)
        Finally
            Environment.CurrentDirectory = anterior
        End Try
    End Sub

End Class
