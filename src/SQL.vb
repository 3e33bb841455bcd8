Imports System.Data.SqlClient
''' <summary>
''' Data access over System.Data.SqlClient. Parameters are kept apart from the command, so they can
''' be cleared while a reader of an earlier ExecuteSql is still open.
''' </summary>
Public Class SQL
    Public tSql As String
    Private mConexion As SqlConnection
    Private mParametros As New List(Of SqlParameter)

    ''' <summary>
    ''' Opens a new connection, closing the one opened before by this object.
    ''' </summary>
    Public Sub Open(ByVal StringConexion As String)
        Close()
        mConexion = New SqlConnection(StringConexion)
        mConexion.Open()
    End Sub

    Public Sub ClearParameter()
        mParametros = New List(Of SqlParameter)
    End Sub

    Public Sub AddParameter(ByVal Nombre As String, ByVal Valor As Object)
        mParametros.Add(New SqlParameter(Nombre, Valor))
    End Sub

    ''' <summary>
    ''' Runs tSql with the parameters added since the last ClearParameter, for queries and for
    ''' INSERT, UPDATE and Exec alike.
    ''' </summary>
    Public Function ExecuteSql() As SqlDataReader
        Dim wComando As New SqlCommand(tSql, mConexion)
        wComando.Parameters.AddRange(mParametros.ToArray)
        Return wComando.ExecuteReader
    End Function

    Public Sub Close()
        If mConexion IsNot Nothing Then mConexion.Close()
    End Sub
End Class
