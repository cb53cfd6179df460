Imports System.Net

Module ModuleInternet

    ''' <summary>
    ''' Reports success as a Boolean instead of throwing: any exception from the download becomes
    ''' False, and the caller gets no error detail.
    ''' </summary>
    Function Descargar_Archivo(Url As String, Path_Destino As String) As Boolean

        Try
            Using Cliente As New WebClient
                Cliente.DownloadFile(Url, Path_Destino)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


End Module
