' Stand-in for the plug-in contract of the invoicing program that loads LanreVan. The host
' program is not here; this interface has exactly the members that LanreVan implements.
Public Interface IServicesPE
    Function AgregarReferencia(ByRef xmldte As System.Xml.XmlDocument) As System.Xml.XmlDocument
    Function CompletarXmlPE(ByRef XMLDOCUMENTO As System.Xml.XmlDocument) As Boolean
    Function LetValueRef(ByVal xmldte As System.Xml.XmlDocument, ByVal NodeERP As System.Xml.XmlNode, ByVal Sqlt As String, ByVal KeyXml As String, Optional ByVal value As String = "", Optional ByVal iteracion As Integer = 1, Optional ByVal Cabecera As String = "/Detalle") As Boolean
    Property ICorrelativo() As String
    Property IdSetPruebas() As String
    Property INroDocto() As String
    Property ITipoDocto() As Int64
    Property OnDebug() As Boolean
    Property StringSqlConnection() As String
    Property TEmpresa() As String
    Property TTipodocto() As String
End Interface
