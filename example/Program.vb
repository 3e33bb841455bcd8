Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports ILanreVan

' An example host: it loads the plug-in as the invoicing program does, completes the document of a
' file and prints what CompletarXmlPE returned and the completed XML.
' Arguments: connection string, company, document type, correlative, XML file.
Module Program
    Sub Main(ByVal args As String())
        Dim plugin = CType(Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LanreVan.dll")).CreateInstance("LanreVan.LanreVan"), IServicesPE)
        plugin.StringSqlConnection = args(0)
        plugin.TEmpresa = args(1)
        plugin.TTipodocto = args(2)
        plugin.ITipoDocto = CLng(args(2))
        plugin.ICorrelativo = args(3)
        Dim documento As New XmlDocument
        documento.Load(args(4))
        Console.WriteLine(plugin.CompletarXmlPE(documento))
        documento.Save(Console.Out)
        Console.WriteLine()
    End Sub
End Module
