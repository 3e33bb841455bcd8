Imports Xunit

Public Class SapTests
    <Fact>
    Public Sub ValidaTipoProdServ()
        Bd.Ejecutar("insert into gen_tabcod (empresa, tipo, codigo, texto1) values (@p0, 'CONFIG.FE', 'FE_TipoProdServ', @p1)", "T15", "S")
        Assert.Equal("True", Funciones.ValidaTipoProdServ(Bd.Conexion, "T15"))
        Assert.Equal("False", Funciones.ValidaTipoProdServ(Bd.Conexion, "T99"))
    End Sub
End Class
