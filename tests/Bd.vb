Imports System.Data.SqlClient

' The tests' database: FACTURACION on the SQL Server stand-in, and a way to put rows in it.
Module Bd
    Public Const Conexion As String = "Data Source=127.0.0.1,1433;Initial Catalog=FACTURACION;User ID=sa;Password=sa"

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
