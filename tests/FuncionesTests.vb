Imports System.IO
Imports System.Xml
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The shared helpers of Funciones that need no server, but for the mail server of SendEmail.
Public Class FuncionesTests
    ''' <summary>
    ''' Vb2Sql handles each kind of value in its own way. It doubles apostrophes, writes decimals
    ''' with a point, turns True into S, writes a date as dd/MM/yyyy without its time, and turns the
    ''' default Date into an empty string.
    ''' </summary>
    <Fact>
    Public Sub Vb2SqlYSql2Vb()
        Assert.Equal("it''s", Funciones.Vb2Sql("it's"))
        Assert.Equal("3.75", Funciones.Vb2Sql(3.75))
        Assert.Equal("42", Funciones.Vb2Sql(42))
        Assert.Equal("S", Funciones.Vb2Sql(True))
        Assert.Equal("15/03/2026", Funciones.Vb2Sql(#3/15/2026 10:30:00 AM#))
        Assert.Equal("", Funciones.Vb2Sql(New Date))
        ' For DBNull, the result type follows the second argument alone: an empty string, 0.0, 0L,
        ' a fixed text or False.
        Assert.Equal("", Funciones.Sql2Vb(DBNull.Value, 8))
        Assert.Equal(0.0, Funciones.Sql2Vb(DBNull.Value, 5))
        Assert.Equal(12.5, Funciones.Sql2Vb(12.5D, 5))
        Assert.Equal(0L, Funciones.Sql2Vb(DBNull.Value, 3))
        Assert.Equal("01-01-1900", Funciones.Sql2Vb(DBNull.Value, 7))
        Assert.True(Funciones.Sql2Vb("S", 11))
        Assert.False(Funciones.Sql2Vb(DBNull.Value, 11))
    End Sub

    <Fact>
    Public Sub BuscarValorYAtributoDeNodo()
        Dim doc As New XmlDocument
        doc.LoadXml("<r xmlns=""urn:dte""><a k=""1"" j=""2"">valor</a></r>")
        ' On a document with a default namespace, the path needs a bound prefix. Without one
        ' nothing matches, and the lookup throws NullReferenceException instead of returning
        ' empty.
        Assert.Equal("valor", Funciones.BuscarValorNodo(doc, "/d:r/d:a", "d", "urn:dte"))
        Assert.Equal("2", Funciones.BuscarAtributoNodo(doc, "/d:r/d:a", 1, "d", "urn:dte"))
        Assert.Throws(Of NullReferenceException)(Function() Funciones.BuscarValorNodo(doc, "/r/a"))
        doc.LoadXml("<r><a k=""1"">valor</a></r>")
        Assert.Equal("valor", Funciones.BuscarValorNodo(doc, "/r/a"))
        ' The attribute is chosen by position, so index 1 on an element with a single attribute
        ' throws.
        Assert.Equal("1", Funciones.BuscarAtributoNodo(doc, "/r/a", 0))
        Assert.Throws(Of NullReferenceException)(Function() Funciones.BuscarAtributoNodo(doc, "/r/a", 1))
    End Sub

    <Fact>
    Public Sub FormatoFecha()
        Assert.Equal("15/03/2026", Funciones.FormatoFecha("2026-03-15"))
        Assert.Equal("15/03/2026", Funciones.FormatoFecha(#3/15/2026#))
        ' A string without its day part throws rather than giving a partial result.
        Assert.Throws(Of IndexOutOfRangeException)(Function() Funciones.FormatoFecha("2026-03"))
    End Sub

    <Fact>
    Public Sub CaracteresEspeciales()
        Dim tabla(2, 0) As String
        ' Row 0 holds the code and row 1 its replacement; the spaces around No. are expected to be
        ' trimmed away.
        tabla(0, 0) = "#35" : tabla(1, 0) = " No. "
        ' This table is shared state of Funciones that CargarCaracEspeciales also fills. Tests
        ' touching it must not overlap, which the assembly-wide DisableTestParallelization
        ' ensures.
        Funciones._ARRECaractEspeciales = tabla
        Assert.Equal("ANo.&amp;B", Funciones.StrCaracEspeciales("A#&B"))
        ' The cut falls inside the &amp;, which is left out whole.
        Assert.Equal("ANo.", Funciones.StrCaracEspeciales("A#&B", 5))
        ' StrCambiarCaracEspeciales undoes both the code replacement and the &amp; escape.
        Assert.Equal("A#&amp;B", Funciones.StrCambiarCaracEspeciales("ANo.&amp;B"))
    End Sub

    <Fact>
    Public Sub LlenadorCombosMuestraSuNombre()
        Assert.Equal("Uno", New Funciones.LlenadorCombos(1, "Uno").ToString)
    End Sub

    <Theory>
    <InlineData(False, "Documento", "Dte.xml")>
    <InlineData(True, "Exportaciones", "DteExp.xml")>
    Public Sub AgregarNodosFaltantes(ByVal exportacion As Boolean, ByVal seccion As String, ByVal plantilla As String)
        Dim doc As New XmlDocument
        doc.LoadXml("<Impresion><DTE><" & seccion & "><Encabezado><IdDoc><Folio>7</Folio></IdDoc></Encabezado><Detalle><NmbItem>Caja</NmbItem></Detalle></" & seccion & "></DTE></Impresion>")
        ' The templates Dte.xml and DteExp.xml sit in the base directory, passed without its
        ' trailing slash. The export flag pairs with the Exportaciones section and DteExp.xml.
        Funciones.StrAgregarNodosFaltantes(doc, AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c), exportacion)
        Dim dte = doc.SelectSingleNode("Impresion/DTE/" & seccion)
        Assert.Equal("7", dte.SelectSingleNode("Encabezado/IdDoc/Folio").InnerText)
        Assert.Equal("Caja", dte.SelectSingleNode("Detalle/NmbItem").InnerText)
        Dim modelo As New XmlDocument
        modelo.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, plantilla))
        ' Each leaf of the template becomes a path relative to the section, built by climbing
        ' until the element named as the section. That path must then exist in the completed
        ' document, alongside the values that were already there.
        For Each nodo As XmlNode In modelo.SelectNodes("//*[not(*)]")
            Dim ruta = ""
            Dim n = nodo
            Do While n.Name <> seccion
                ruta = "/" & n.Name & ruta
                n = n.ParentNode
            Loop
            Assert.True(dte.SelectSingleNode(ruta.Substring(1)) IsNot Nothing, ruta)
        Next
    End Sub

    <Fact>
    Public Sub SendEmailAdjuntaSegunTipoEnvio()
        Dim xml = Path.GetTempFileName, pdf = Path.GetTempFileName
        File.WriteAllText(xml, "<DTE/>") : File.WriteAllText(pdf, "%PDF-1.4")
        ' Each case gives the send type, the user name, then the XML and PDF file names expected
        ' in the message, with Nothing where a file must be absent. Both an empty and a set user
        ' are covered.
        Dim casos = {New String() {"XML - PDF", "", Path.GetFileName(xml), Path.GetFileName(pdf)},
                     New String() {"PDF", "", Nothing, Path.GetFileName(pdf)},
                     New String() {"XML", "usuario", Path.GetFileName(xml), Nothing}}
        For Each caso In casos
            ' A fresh GUID in the subject picks this message out of the mail directory.
            Dim asunto = "DTE " & Guid.NewGuid.ToString
            Assert.True(Funciones.SendEmail("cliente@example.com", "fe@example.com", "Adjunto", asunto, xml, pdf, caso(0), "127.0.0.1", caso(1), "clave"))
            Dim mensaje = Recibido(asunto)
            For i = 2 To 3
                If caso(i) IsNot Nothing Then Assert.Contains(caso(i), mensaje) Else Assert.DoesNotContain(Path.GetFileName(If(i = 2, xml, pdf)), mensaje)
            Next
        Next
    End Sub

    ' The message that the mail server kept with that subject.
    Private Function Recibido(ByVal asunto As String) As String
        ' The check polls up to 50 times at 100 ms, about five seconds, to give the mail server
        ' time to write the file.
        For intento = 1 To 50
            For Each archivo In Directory.GetFiles("/tmp/lanrevan-mail/new")
                Dim texto = File.ReadAllText(archivo)
                If texto.Contains(asunto) Then Return texto
            Next
            Threading.Thread.Sleep(100)
        Next
        Throw New Exception("no message with subject " & asunto)
    End Function
End Class
