Imports System.Data.SqlClient

''' <summary>
''' Every database call of both programs goes through here, over System.Data.SqlClient.
''' </summary>
Module BaseDatos

    ''' <summary>
    ''' Runs the SQL and returns what it selects. Errors reach the caller.
    ''' </summary>
    Public Function HacerQuery(sql As String, cadena As String) As DataTable
        Dim tabla As New DataTable
        Using conexion As New SqlConnection(cadena)
            Using adaptador As New SqlDataAdapter(sql, conexion)
                adaptador.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>
    ''' Runs a statement: False when it ran, True when it failed. It never throws.
    ''' </summary>
    Public Function NonQuery(sql As String, cadena As String) As Boolean
        Try
            Using conexion As New SqlConnection(cadena)
                conexion.Open()
                Using comando As New SqlCommand(sql, conexion)
                    comando.ExecuteNonQuery()
                End Using
            End Using
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' True when a connection opens with the given string.
    ''' </summary>
    Public Function ProbarConexion(cadena As String) As Boolean
        Try
            Using conexion As New SqlConnection(cadena)
                conexion.Open()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
