''' <summary>
''' The branch's stored licence (table DsDashCon, written by Service1.VerificarSerial) and the
''' values that the timers' passes share.
''' </summary>
Module funciones
    Public CadenaConexSucursales As String = ""
    Public FechaDiaActual As Date
    Public DiasDisponibles As Integer = 0

    ''' <summary>
    ''' The date of the branch's last licence check, "" when there is none or DsDashCon can't be read.
    ''' </summary>
    Public Function BuscarFechaLic(cadena As String) As String
        Try
            Dim tabla As DataTable = BaseDatos.HacerQuery("SELECT date_now FROM DsDashCon", cadena)
            If tabla.Rows.Count > 0 AndAlso Not IsDBNull(tabla.Rows(0)("date_now")) Then
                Return tabla.Rows(0)("date_now")
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The licence days stored for the branch, 0 when there are none.
    ''' </summary>
    Public Function BuscarDiasLic(cadena As String) As Integer
        Try
            Dim tabla As DataTable = BaseDatos.HacerQuery("SELECT day FROM DsDashCon", cadena)
            If tabla.Rows.Count > 0 AndAlso Not IsDBNull(tabla.Rows(0)("day")) Then
                Return CInt(tabla.Rows(0)("day"))
            End If
        Catch ex As Exception
        End Try
        Return 0
    End Function
End Module
