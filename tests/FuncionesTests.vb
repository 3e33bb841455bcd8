Imports System.Xml
Imports Xunit

Public Class FuncionesTests
    <Fact>
    Public Sub Vb2SqlYSql2Vb()
        Assert.Equal("it''s", Funciones.Vb2Sql("it's"))
        Assert.Equal("3.75", Funciones.Vb2Sql(3.75))
        Assert.Equal("42", Funciones.Vb2Sql(42))
        Assert.Equal("S", Funciones.Vb2Sql(True))
        Assert.Equal("", Funciones.Sql2Vb(DBNull.Value, 8))
        Assert.Equal(0.0, Funciones.Sql2Vb(DBNull.Value, 5))
        Assert.Equal(12.5, Funciones.Sql2Vb(12.5D, 5))
        Assert.Equal(0L, Funciones.Sql2Vb(DBNull.Value, 3))
        Assert.Equal("01-01-1900", Funciones.Sql2Vb(DBNull.Value, 7))
        Assert.True(Funciones.Sql2Vb("S", 11))
        Assert.False(Funciones.Sql2Vb(DBNull.Value, 11))
    End Sub
End Class
