Imports Xunit

' The helpers of Funciones that read and write the company's databases on the SQL Server stand-in.
Public Class FuncionesBdTests
    ''' <summary>
    ''' Each test uses its own company code, so rows left in the shared FACTURACION database by one
    ''' test don't match the queries of another.
    ''' </summary>
    <Fact>
    Public Sub ObtenerNumero()
        Bd.Ejecutar("insert into tipodocumento (empresa, tipodocto, largoserie, largonumero) values (@p0, '33', 2, 6)", "N04")
        Dim obd As New SQL
        obd.Open(Bd.Conexion)
        ' With largonumero 6, 42 is expected padded to six digits, while 1234567, which has seven,
        ' is expected whole rather than cut.
        Assert.Equal("XX000042", Funciones.obtenerNumero(obd, Nothing, "33", 42, "N04"))
        Assert.Equal("XX1234567", Funciones.obtenerNumero(obd, Nothing, "33", 1234567, "N04"))
        obd.Close()
    End Sub

    <Fact>
    Public Sub CargarCaracEspeciales()
        Bd.Ejecutar("insert into gen_tabcod (empresa, tipo, codigo, texto, texto1) values (@p0, 'FACELEC_CESPECIALES', '02', '#39', ' '), (@p0, 'FACELEC_CESPECIALES', '01', '#35', 'No.')", "C08")
        ' The rows go in with codigo 02 first, yet the loaded table is expected to start with the
        ' row of codigo 01.
        Funciones.CargarCaracEspeciales(Bd.Conexion, "C08")
        Assert.Equal("#35", Funciones._ARRECaractEspeciales(0, 0))
        ' The apostrophe, whose row has a blank texto1, is expected to vanish rather than become a
        ' space, and & becomes &amp; with no row of its own.
        Assert.Equal("Caja No.5 de Juans&amp;Co", Funciones.StrCaracEspeciales("Caja #5 de Juan's&Co"))
    End Sub

    <Fact>
    Public Sub GrabarLogFE()
        Funciones.GrabarLogFE("dbo", Bd.UnaConexion("GrabarLogFE"), "L10", "ana", "LanreVan", "Folio", "de 7 a 8", #3/15/2026 10:30:00 AM#)
        ' This uses the same application name as the call above, so its pool of one connection
        ' opens within the two-second timeout only if GrabarLogFE closed its own.
        Using cn As New SqlClient.SqlConnection(Bd.UnaConexion("GrabarLogFE"))
            cn.Open()
        End Using
        Assert.Equal(1L, Bd.Ejecutar("select count(*) from dbo.aud_logFe where empresa=@p0 and usuario='ana' and campo='Folio' and texto='de 7 a 8' and fechamodif=@p1", "L10", #3/15/2026 10:30:00 AM#))
    End Sub

    <Fact>
    Public Sub ValidaConexionConSAP()
        Bd.Ejecutar("insert into gen_tabcod (empresa, tipo, codigo, texto) values (@p0, 'CONFIG.EMPRESA', 'XSAPB1', 'otra'), (@p0, 'CONFIG.EMPRESA', 'BD_SAPB1', 'sbo_demo')", "S11")
        ' The database name comes back upper-cased from the BD_SAPB1 row, and a company without
        ' rows gives an empty string.
        Assert.Equal("SBO_DEMO", Funciones.ValidaConexionConSAP(Bd.UnaConexion("ValidaConexionConSAP"), "S11"))
        Assert.Equal("", Funciones.ValidaConexionConSAP(Bd.UnaConexion("ValidaConexionConSAP"), "S99"))
    End Sub

    <Fact>
    Public Sub ValidaTipoProdServ()
        Bd.Ejecutar("insert into gen_tabcod (empresa, tipo, codigo, texto1) values (@p0, 'CONFIG.FE', 'FE_TipoProdServ', 'S')", "T15")
        ' The answer is the text True or False, not a Boolean: texto1 S gives True, and a company
        ' without the row gives False.
        Assert.Equal("True", Funciones.ValidaTipoProdServ(Bd.Conexion, "T15"))
        Assert.Equal("False", Funciones.ValidaTipoProdServ(Bd.Conexion, "T99"))
    End Sub

    Private Const Compra = "FACTURA ELECTRONICA DE COMPRA"

    <Fact>
    Public Sub ValidarFoliosCompraSAP()
        Bd.Ejecutar("insert into tipodocumento (empresa, tipodocto, sistema) values (@p0, @p1, 'COMPRAS')", "S12", Compra)
        Bd.Ejecutar("insert into documentosbo_demo (empresa, tipodocto, correlativo, numero, ctacte, periodolibro) values " &
                    "(@p0, @p1, 1, 0, 'C1', '202603'), (@p0, @p1, 2, 55, 'C2', '202603'), (@p0, @p1, 3, 0, 'C3', '202604'), (@p0, @p1, 4, 0, 'C4', '202604')", "S12", Compra)
        ' NUMERO in each expected line is the correlative, because the rows looked for have numero
        ' 0.
        Dim linea = Function(n As Integer) "### DOCUMENTO: " & Compra & "    NUMERO: " & n & "    CTACTE: C" & n
        ' MENSUAL over the first period expects correlative 1 alone: correlative 2 already has
        ' numero 55, and 3 and 4 fall in the next period.
        Assert.Equal(linea(1), Funciones.ValidarFoliosCompraSAP(Bd.UnaConexion("ValidarFoliosCompraSAP"), "S12", "SBO_DEMO", "COMPRA", "MENSUAL", "2026-03", "2026-03", False, Nothing))
        ' The grid is indexed (field, row). Field 1 holds the document type and field 2 the
        ' correlative, while field 0 and row 2 stay Nothing.
        Dim grilla(2, 2) As String
        grilla(1, 0) = Compra : grilla(2, 0) = "1"
        grilla(1, 1) = Compra : grilla(2, 1) = "3"
        ' ESPECIAL over both periods, with True and the grid, expects only the correlatives the
        ' grid lists, 1 and 3, so 4 is left out although it is also unnumbered.
        Dim especial = Funciones.ValidarFoliosCompraSAP(Bd.UnaConexion("ValidarFoliosCompraSAP"), "S12", "SBO_DEMO", "COMPRA", "ESPECIAL", "2026-03", "2026-04", True, grilla)
        ' Each reported line starts with ###, so splitting on it counts the lines.
        Assert.Equal(2, especial.Split({"###"}, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.Contains(linea(1), especial)
        Assert.Contains(linea(3), especial)
    End Sub

    ' The sales book's configuration of the company, and its document type.
    Private Shared Sub Libro(ByVal empresa As String, ByVal tipo As String)
        Bd.Ejecutar("insert into tipodocumento (empresa, tipodocto, sistema, tipodoctodte) values (@p0, @p1, 'VENTAS', '030')", empresa, tipo)
        ' Each book field names in texto1 the document column that receives it, ENCV01 to ENCV04.
        ' Texto3 ties MONTO IVA and MONTO EXENTO to the tax codes IVA and EXE that Factura puts on
        ' its lines.
        Bd.Ejecutar("insert into gen_tabcod (empresa, tipo, codigo, valor1, texto1, texto3) values " &
                    "(@p0, 'facelec_libroventas', 'MONTO NETO', 1, 'U_FLEX_ENCV01', null), (@p0, 'facelec_libroventas', 'MONTO AFECTO', 2, 'U_FLEX_ENCV02', null), " &
                    "(@p0, 'facelec_libroventas', 'MONTO IVA', 3, 'U_FLEX_ENCV03', 'IVA'), (@p0, 'facelec_libroventas', 'MONTO EXENTO', 4, 'U_FLEX_ENCV04', 'EXE')", empresa)
    End Sub

    ' A sales invoice (or, with dln and 15, a delivery guide) of docnum = correlativo with lines
    ' taxed (IVA) and exempt (EXE).
    Private Shared Sub Factura(ByVal empresa As String, ByVal tipo As String, ByVal correlativo As Integer, ByVal calimp As String, ByVal dte As String, Optional ByVal tabla As String = "inv", Optional ByVal objtype As Integer = 13)
        ' The numero is set equal to the correlative and u_flex_encv05 starts at 0; tests change
        ' encv05 afterwards to vary the case.
        Bd.Ejecutar("insert into documentosbo_demo (empresa, tipodocto, correlativo, numero, periodolibro, docsubtype, u_flex_calimp, u_flex_encv05) values (@p0, @p1, @p2, @p2, '202603', '--', @p3, 0)", empresa, tipo, correlativo, calimp)
        ' The header agrees with the lines below: 1000 taxed, plus 190 IVA, plus 200 exempt is
        ' doctotal 1390. The column u_flex_encv02 is preset to 7, which shows whether it was
        ' overwritten.
        Bd.Ejecutar("insert into sbo_demo.dbo.o" & tabla & " (docentry, docnum, docsubtype, objtype, u_flex_dte, doctotal, discprcnt, discsum, vatsum, u_flex_calimp, u_flex_encv02) values (@p0, @p0, '--', @p3, @p1, 1390, 0, 0, 190, @p2, 7)", correlativo, dte, calimp, objtype)
        Bd.Ejecutar("insert into sbo_demo.dbo." & tabla & "1 (docentry, currency, linetotal, vatprcnt, priceafvat, vatsum, taxcode, gtotal) values (@p0, 'CLP', 1000, 19, 1190, 190, 'IVA', 1190), (@p0, 'CLP', 200, 0, 200, 0, 'EXE', 200)", correlativo)
        ' A single IVA row of 190 on a base of 1000, at 19.
        Bd.Ejecutar("insert into sbo_demo.dbo." & tabla & "4 (docentry, stacode, taxrate, taxsum, basesum) values (@p0, 'IVA', 19, 190, 1000)", correlativo)
    End Sub

    Private Shared Function Columnas(ByVal docnum As Integer, Optional ByVal tabla As String = "oinv") As String
        ' The columns come in a fixed order: calimp, the four book fields, then encp03. Concat_ws
        ' skips nulls, so a null column drops out of the string instead of leaving an empty slot.
        Return Bd.Ejecutar("select concat_ws(' ', u_flex_calimp, u_flex_encv01, u_flex_encv02, u_flex_encv03, u_flex_encv04, u_flex_encp03) from sbo_demo.dbo." & tabla & " where docnum=@p0", docnum)
    End Function

    <Fact>
    Public Sub ActualizaDoctosSAP()
        Libro("S13", "FACTURA ELECTRONICA DE VENTA")
        Factura("S13", "FACTURA ELECTRONICA DE VENTA", 501, Nothing, "Y")
        Factura("S13", "FACTURA ELECTRONICA DE VENTA", 502, Nothing, "Y")
        Bd.Ejecutar("update documentosbo_demo set u_flex_encv05=100 where correlativo=502")
        ' 10% off the whole document: 900 taxed, 171 IVA, 180 exempt.
        Factura("S13", "FACTURA ELECTRONICA DE VENTA", 503, Nothing, "Y")
        Bd.Ejecutar("update sbo_demo.dbo.oinv set doctotal=1251, discprcnt=10, discsum=120, vatsum=171 where docnum=503")
        Bd.Ejecutar("update sbo_demo.dbo.inv4 set taxsum=171, basesum=900 where docentry=503")
        Funciones.ActualizaDoctosSAP(Bd.Conexion, "S13", "SBO_DEMO", "VENTA", "MENSUAL", "2026-03", "2026-03", False, Nothing)
        ' Neto 1390, afecto 1390 - 190 - 200, IVA 190 at 19%, exento 200.
        Assert.Equal("1 1390 1000 190 200 19", Columnas(501))
        ' Correlative 502, whose encv05 was set to 100, is expected to get 0 in every book field.
        ' The exception is encv02, which keeps the preset 7, while calimp still becomes 1.
        Assert.Equal("1 0 7 0 0 0", Columnas(502))
        ' Doctotal 1251 is 900 + 171 + 180.
        Assert.Equal("1 1251 900 171 180 19", Columnas(503))
    End Sub

    <Fact>
    Public Sub ActualizaDoctosSAPTODO()
        Libro("S14", "FACTURA DE VENTA")
        ' Here calimp is already 1 and the dte flag is N. With encv05 at 5, the document is still
        ' expected to get its full totals.
        Factura("S14", "FACTURA DE VENTA", 601, "1", "N")
        Bd.Ejecutar("update documentosbo_demo set u_flex_encv05=5 where correlativo=601")
        Bd.Ejecutar("insert into tipodocumento (empresa, tipodocto, sistema, tipodoctodte) values (@p0, @p1, 'VENTAS', '052')", "S14", "GUIA DE DESPACHO DE VENTA")
        ' The delivery guide goes into odln, dln1 and dln4 with object type 15, and it is expected
        ' to get the same columns as the invoice.
        Factura("S14", "GUIA DE DESPACHO DE VENTA", 602, "1", "N", "dln", 15)
        Funciones.ActualizaDoctosSAPTODO(Bd.Conexion, "S14", "SBO_DEMO", "VENTA", "MENSUAL", "2026-03", "2026-03", False, Nothing)
        Assert.Equal("1 1390 1000 190 200 19", Columnas(601))
        Assert.Equal("1 1390 1000 190 200 19", Columnas(602, "odln"))
    End Sub
End Class
