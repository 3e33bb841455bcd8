Imports System.Data.SqlClient

' The tests' database: FACTURACION on the SQL Server stand-in, and a way to put rows in it.
Module Bd
    Public Const Conexion As String = "Data Source=127.0.0.1,1433;Initial Catalog=FACTURACION;User ID=sa;Password=sa"
    ' A pool of one connection of its own for a test: once a helper has left its connection open,
    ' the next Open times out.
    Public Function UnaConexion(ByVal prueba As String) As String
        Return Conexion & ";Application Name=" & prueba & ";Max Pool Size=1;Connect Timeout=2"
    End Function

    Public Function Ejecutar(ByVal sentencia As String, ParamArray ByVal valores() As Object) As Object
        Using cn As New SqlConnection(Conexion), cmd As New SqlCommand(sentencia, cn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module
