Imports System.Xml
Imports ILanreVan
Imports Xunit

' The plug-in, called through ILanreVan.IServicesPE as the host program calls it.
Public Class LanreVanTests
    Private Shared Function Plugin(ByVal empresa As String, ByVal tipo As Long, ByVal correlativo As Integer) As IServicesPE
        ' The document row supplies the payment text, the contact, the printer, the reference and
        ' the two comment parts that Completado and the tests below expect.
        Bd.Ejecutar("insert into documento values (@p0, @p1, @p2, '2026-03-15', 'RM-1', 'CONTADO', '555', 'PRN1', 'Servicios ', null, 'de marzo', null)", empresa, CStr(tipo), correlativo)
        Bd.Ejecutar("insert into documentod values (@p0, @p1, @p2, 1, 1190.6, 2381.2, 'L1'), (@p0, @p1, @p2, 2, 1000, 1000, null)", empresa, CStr(tipo), correlativo)
        ' The type is set twice, once as text and once as a number, and the correlative is set as
        ' text.
        Dim p As IServicesPE = New Global.LanreVan.LanreVan
        p.StringSqlConnection = Bd.Conexion
        p.TEmpresa = empresa
        p.TTipodocto = CStr(tipo)
        p.ICorrelativo = CStr(correlativo)
        p.ITipoDocto = tipo
        Return p
    End Function

    ''' <summary>
    ''' The section name changes per test. The default Receptor holds an empty Contacto, and passing
    ''' "" leaves Receptor with no Contacto at all.
    ''' </summary>
    Private Shared Function Documento(ByVal seccion As String, Optional ByVal receptor As String = "<Contacto/>") As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml("<DTE><" & seccion & "><Encabezado><IdDoc><MntPagos><GlosaPagos/></MntPagos><FchVenc/></IdDoc><Receptor>" & receptor & "</Receptor></Encabezado>" &
                    "<Detalle><NroLinDet>1</NroLinDet><NmbItem>Caja</NmbItem><DscItem/><QtyItem>2</QtyItem><PrcItem>1190.6</PrcItem><MontoItem>2381.2</MontoItem></Detalle>" &
                    "<Detalle><NroLinDet>2</NroLinDet><NmbItem>Flete</NmbItem><DscItem/><QtyItem>1</QtyItem><PrcItem>1000</PrcItem><MontoItem>1000</MontoItem></Detalle>" &
                    "<Referencia><Impresora/></Referencia></" & seccion & "></DTE>")
        Return doc
    End Function

    ' The Adicional block and the header fields that the procedure's row fills.
    Private Shared Sub Completado(ByVal d As XmlNode)
        ' NodosA must end up with exactly six children, and A1 holds the date in day/month/year
        ' form.
        Assert.Equal(6, d.SelectNodes("Adicional/NodosA/*").Count)
        Assert.Equal("15/03/2026", d.SelectSingleNode("Adicional/NodosA/A1").InnerText)
        Assert.Equal("CONTADO", d.SelectSingleNode("Encabezado/IdDoc/MntPagos/GlosaPagos").InnerText)
        ' Unlike A1, FchVenc keeps the date as stored in the row.
        Assert.Equal("2026-03-15", d.SelectSingleNode("Encabezado/IdDoc/FchVenc").InnerText)
        Assert.Equal("555", d.SelectSingleNode("Encabezado/Receptor/Contacto").InnerText)
    End Sub

    <Fact>
    Public Sub CompletarXmlBoletaDeE11()
        Dim doc = Documento("Documento")
        Dim p = Plugin("E11", 39, 101)
        Assert.True(p.CompletarXmlPE(doc))
        Dim d = doc.SelectSingleNode("/DTE/Documento")
        Completado(d)
        ' For company E11 the reference and printer values are copied; CompletarXmlExportacion
        ' expects both to stay empty.
        Assert.Equal("RM-1", d.SelectSingleNode("Adicional/NodosA/A2").InnerText)
        Assert.Equal("PRN1", d.SelectSingleNode("Referencia/Impresora").InnerText)
        Dim lineas = d.SelectNodes("Detalle")
        ' Each item name gets " - Lote: " and its lot appended.
        Assert.Equal("Caja - Lote: L1", lineas(0).SelectSingleNode("NmbItem").InnerText)
        Assert.Equal("Flete - Lote: ", lineas(1).SelectSingleNode("NmbItem").InnerText)
        ' Price 1190.6 becomes 1191 and amount 2381.2 becomes 2381, both rounded to whole numbers.
        Assert.Equal("1191", lineas(0).SelectSingleNode("PrcItem").InnerText)
        Assert.Equal("2381", lineas(0).SelectSingleNode("MontoItem").InnerText)
        ' Each call gives back the connections that it opens, but for the plug-in's own, which the
        ' next call replaces; a pool of three is then enough for any number of calls.
        p.StringSqlConnection = Bd.Conexion & ";Max Pool Size=3;Connect Timeout=2"
        ' Each of the two extra calls uses the same plug-in instance and a fresh document, and
        ' must still return True under the capped pool.
        For llamada = 1 To 2
            Assert.True(p.CompletarXmlPE(Documento("Documento")))
        Next
    End Sub

    <Fact>
    Public Sub CompletarXmlExportacion()
        Dim doc = Documento("Exportaciones")
        Assert.True(Plugin("X01", 110, 102).CompletarXmlPE(doc))
        Dim d = doc.SelectSingleNode("/DTE/Exportaciones")
        Completado(d)
        Assert.Equal("", d.SelectSingleNode("Adicional/NodosA/A2").InnerText)
        Assert.Equal("", d.SelectSingleNode("Referencia/Impresora").InnerText)
        ' The export section keeps the item name without a lot suffix.
        Assert.Equal("Caja", d.SelectSingleNode("Detalle/NmbItem").InnerText)
    End Sub

    <Fact>
    Public Sub CompletarXmlUneLasLineas()
        ' This row lists type 33 under cambio_comentario for company M01; with it, the call merges
        ' the detail lines.
        Bd.Ejecutar("insert into gen_tabcod (empresa, tipo, descripcion) values (@p0, 'cambio_comentario', '33')", "M01")
        Dim doc = Documento("Documento")
        Assert.True(Plugin("M01", 33, 103).CompletarXmlPE(doc))
        Dim lineas = doc.SelectNodes("/DTE/Documento/Detalle")
        ' The description joins the row's two comment parts, "Servicios " and "de marzo".
        Assert.Equal("Servicios de marzo", lineas(0).SelectSingleNode("DscItem").InnerText)
        Assert.Equal("1", lineas(0).SelectSingleNode("QtyItem").InnerText)
        ' 2381.2 + 1000 = 3381.2, so with quantity 1 the price equals the summed amount.
        Assert.Equal("3381.2", lineas(0).SelectSingleNode("PrcItem").InnerText)
        Assert.Equal("3381.2", lineas(0).SelectSingleNode("MontoItem").InnerText)
        Assert.Equal("Caja", lineas(0).SelectSingleNode("NmbItem").InnerText)
        ' The second Detalle element stays in the document but is emptied.
        Assert.False(lineas(1).HasChildNodes)
    End Sub

    <Fact>
    Public Sub CompletarXmlSinNodoDevuelveFalse()
        ' When Receptor has no Contacto node, the call returns False.
        Assert.False(Plugin("F01", 33, 104).CompletarXmlPE(Documento("Documento", "")))
    End Sub

    <Fact>
    Public Sub LetValueRef()
        Dim p = Plugin("V01", 33, 105)
        Dim doc = Documento("Documento")
        Const contacto = "/DTE/Documento/Encabezado/Receptor/Contacto"
        ' @empresa, @tipo and @Corr are filled from the plug-in's own properties, so the query
        ' reads the row inserted for V01.
        p.LetValueRef(doc, Nothing, "select telefono from documento where empresa=@empresa and tipodocto=@tipo and correlativo=@Corr", contacto)
        Assert.Equal("555", doc.SelectSingleNode(contacto).InnerText)
        ' No row has correlative 0, so the call still returns True but leaves Contacto unchanged.
        Assert.True(p.LetValueRef(doc, Nothing, "select remolque from documento where empresa=@empresa and correlativo=0", contacto))
        Assert.Equal("555", doc.SelectSingleNode(contacto).InnerText)
        ' With an empty query, the default value given as the last argument is written into the
        ' node.
        p.LetValueRef(doc, Nothing, "", contacto, "Juan")
        Assert.Equal("Juan", doc.SelectSingleNode(contacto).InnerText)
    End Sub
End Class
