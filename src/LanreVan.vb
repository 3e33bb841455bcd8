' Completes a DTE XML document with values read from SQL Server, behind the IServicesPE contract.
' Callers set the connection string, company, document type and correlative through the
' properties, then call CompletarXmlPE, which runs AgregarReferencia and turns any exception into
' False. AgregarReferencia edits the document in place. It adds an Adicional block, fills payment,
' due-date, contact and printer fields, appends lot text for company E11 and rounds prices for
' type 39. For types flagged in gen_tabcod it collapses the detail lines into one. LetValueRef is
' separate: it copies one query result into one node.
Imports System.Xml
Imports ILanreVan
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows.Forms
''' <summary>
''' Every query filters by TEmpresa, TTipodocto and ICorrelativo, so these must be set before any
''' call. Branching uses the numeric ITipoDocto: types 110, 111 and 112 work under
''' /DTE/Exportaciones and all others under /DTE/Documento.
''' </summary>
Public Class LanreVan
    Implements IServicesPE

    ''' <summary>
    ''' Shared helper that runs the stored procedure and the lot queries in AgregarReferencia. It is
    ''' reused for each query, so its parameters are cleared before the next one is added.
    ''' </summary>
    Dim OBD As New SQL

    ''' <summary>
    ''' The document is changed in place and also returned. A missing XPath node makes
    ''' SelectSingleNode return Nothing and the following assignment throw; the exception is
    ''' rethrown to the caller.
    ''' </summary>
    Function AgregarReferencia(ByRef xmldte As XmlDocument) As XmlDocument Implements IServicesPE.AgregarReferencia
        Dim wContador As Integer = 0
        Dim wLinea As Integer = 1
        Dim wNodoX As XmlNode
        Dim wSqlCmd As SqlCommand
        Dim wSqlDr As SqlDataReader
        Dim wTieneDetalleH As Boolean = False
        Dim wSubtoalH As Double = 0
        Dim wPrecioH As String = ""
        Dim wSubTotalH As String = ""
        Dim wSql As String
        Dim wSql1 As String
        Dim wcomentarioH As String = ""
        Dim wSqlCn As SqlConnection

        Try
            Dim wReferencia As String = ""

            Dim wIdReferencia As Integer = 0

            Dim wQyt As Integer

            Dim wNodosDetalle As XmlNodeList

            Dim wNodosDetalleExp As XmlNodeList
            wLinea = 1

            Dim sqlbuffer As New StringBuilder

            wPrecioH = ""
            wcomentarioH = ""
            wSubTotalH = ""
            wSql = ""
            wSql1 = ""
            ' Second connection, used for the type-39 price query and the comment query. The
            ' Finally block closes it on every exit path, including the early return.
            wSqlCn = New SqlConnection(StringSqlConnection)
            wSqlCn.Open()

            wNodosDetalle = xmldte.SelectNodes("/DTE/Documento/Detalle")
            wNodosDetalleExp = xmldte.SelectNodes("/DTE/Exportaciones/Detalle")
            wQyt = 0
            wSql = ""
            wTieneDetalleH = False
            wcomentarioH = ""
            ' Same path as wNodosDetalle; used only by the type-39 price loop.
            Dim NodosRef As XmlNodeList = xmldte.SelectNodes("/DTE/Documento/Detalle")

            Dim wNodoD As XmlNode
            Dim codpago As String = ""


            Funciones.CargarCaracEspeciales(StringSqlConnection, TEmpresa)
            sqlbuffer.Remove(0, sqlbuffer.Length)
            OBD.Open(StringSqlConnection)
            OBD.ClearParameter()


            Dim wNodo As XmlElement
            Dim wNodoExp As XmlElement
            Dim wNodoAdicional As XmlNode
            Dim wNodoAdicional1 As XmlNode
            Dim wNodoAdicional2 As XmlNode
            Dim wNodoAdicional3 As XmlNode
            Dim wNodoAdicional4 As XmlNode
            Dim wNodoAdicional5 As XmlNode
            Dim wNodoAdicional6 As XmlNode
            Dim wNodoCDetalle As XmlNode

            ' Builds Adicional/NodosA/A1..A6. A1 always gets the stored procedure's DPfechavto
            ' when a row exists, and A2 is filled only for company E11. A3 to A6 are left empty
            ' here.
            wNodoAdicional = xmldte.CreateNode(XmlNodeType.Element, "Adicional", String.Empty)
            wNodoCDetalle = xmldte.CreateNode(XmlNodeType.Element, "NodosA", String.Empty)
            wNodoAdicional1 = xmldte.CreateNode(XmlNodeType.Element, "A1", String.Empty)
            wNodoAdicional2 = xmldte.CreateNode(XmlNodeType.Element, "A2", String.Empty)
            wNodoAdicional3 = xmldte.CreateNode(XmlNodeType.Element, "A3", String.Empty)
            wNodoAdicional4 = xmldte.CreateNode(XmlNodeType.Element, "A4", String.Empty)
            wNodoAdicional5 = xmldte.CreateNode(XmlNodeType.Element, "A5", String.Empty)
            wNodoAdicional6 = xmldte.CreateNode(XmlNodeType.Element, "A6", String.Empty)
            wNodo = xmldte.SelectSingleNode("/DTE/Documento")
            wNodoExp = xmldte.SelectSingleNode("/DTE/Exportaciones")

            sqlbuffer.Append("Exec SP_PE_Get_DatoAdj_FE @empresa, @tipo, @Corr ")

            OBD.tSql = sqlbuffer.ToString
            ' If(x, "") replaces Nothing with an empty string, so each parameter always has a
            ' value.
            OBD.AddParameter("@empresa", If(mTEmpresa, ""))
            OBD.AddParameter("@tipo", If(mTTipodocto, ""))
            OBD.AddParameter("@Corr", If(mICorrelativo, ""))
            wSqlDr = OBD.ExecuteSql()

            ' With no row, none of these fields change, but the Adicional block is still appended
            ' below with empty children.
            If wSqlDr.Read Then
                wNodoAdicional1.InnerText = wSqlDr("DPfechavto").ToString
                If TEmpresa = "E11" Then
                    wNodoAdicional2.InnerText = wSqlDr("PRemolque").ToString
                End If
                If ITipoDocto = 110 Or ITipoDocto = 111 Or ITipoDocto = 112 Then
                    xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/IdDoc/MntPagos/GlosaPagos").InnerText = wSqlDr("CodPago").ToString

                Else
                    xmldte.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc/MntPagos/GlosaPagos").InnerText = wSqlDr("CodPago").ToString

                End If
                If ITipoDocto = 110 Or ITipoDocto = 111 Or ITipoDocto = 112 Then
                    xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/IdDoc/FchVenc").InnerText = wSqlDr("Dfechavto").ToString
                    xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/Receptor/Contacto").InnerText = wSqlDr("Telefono").ToString
                Else
                    xmldte.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc/FchVenc").InnerText = wSqlDr("Dfechavto").ToString
                    xmldte.SelectSingleNode("/DTE/Documento/Encabezado/Receptor/Contacto").InnerText = wSqlDr("Telefono").ToString
                End If
                ' Types 39 and 41 also get the printer name, always under the /DTE/Documento path.
                If ITipoDocto = 39 Or ITipoDocto = 41 Then
                    xmldte.SelectSingleNode("/DTE/Documento/Referencia/Impresora").InnerText = wSqlDr("impresora").ToString
                End If
            End If

            wSqlDr.Close()
            wNodoCDetalle.AppendChild(wNodoAdicional1)
            wNodoCDetalle.AppendChild(wNodoAdicional2)
            wNodoCDetalle.AppendChild(wNodoAdicional3)
            wNodoCDetalle.AppendChild(wNodoAdicional4)
            wNodoCDetalle.AppendChild(wNodoAdicional5)
            wNodoCDetalle.AppendChild(wNodoAdicional6)


            wNodoAdicional.AppendChild(wNodoCDetalle)

            ' Adicional goes under the same root the header fields were written to.
            If ITipoDocto = 110 Or ITipoDocto = 111 Or ITipoDocto = 112 Then
                wNodoExp.AppendChild(wNodoAdicional)
            Else
                wNodo.AppendChild(wNodoAdicional)
            End If
            '''' Obtenemos lote

            If TEmpresa = "E11" Then
                If ITipoDocto = 110 Or ITipoDocto = 111 Or ITipoDocto = 112 Then
                    For Each wNodoX In wNodosDetalleExp
                        sqlbuffer.Remove(0, sqlbuffer.Length)
                        OBD.ClearParameter()
                        sqlbuffer.Append("select coalesce(analisis1,'') Analisis1 from documentod where empresa=@empresa and  tipodocto=@tipo and correlativo=@Corr and linea=@linea ")

                        OBD.tSql = sqlbuffer.ToString
                        OBD.AddParameter("@empresa", If(mTEmpresa, ""))
                        OBD.AddParameter("@tipo", If(mTTipodocto, ""))
                        OBD.AddParameter("@Corr", If(mICorrelativo, ""))
                        OBD.AddParameter("@linea", wNodoX.SelectSingleNode("NroLinDet").InnerText)
                        wSqlDr = OBD.ExecuteSql

                        If wSqlDr.Read Then
                            wNodoX.SelectSingleNode("NmbItem").InnerText = wNodoX.SelectSingleNode("NmbItem").InnerText + " - Lote: " + wSqlDr(0).ToString
                        End If
                        wSqlDr.Close()
                    Next
                Else
                    For Each wNodoX In wNodosDetalle
                        sqlbuffer.Remove(0, sqlbuffer.Length)
                        OBD.ClearParameter()
                        sqlbuffer.Append("select coalesce(analisis1,'') Analisis1 from documentod where empresa=@empresa and  tipodocto=@tipo and correlativo=@Corr and linea=@linea ")

                        OBD.tSql = sqlbuffer.ToString
                        OBD.AddParameter("@empresa", If(mTEmpresa, ""))
                        OBD.AddParameter("@tipo", If(mTTipodocto, ""))
                        OBD.AddParameter("@Corr", If(mICorrelativo, ""))
                        OBD.AddParameter("@linea", wNodoX.SelectSingleNode("NroLinDet").InnerText)
                        wSqlDr = OBD.ExecuteSql

                        If wSqlDr.Read Then
                            wNodoX.SelectSingleNode("NmbItem").InnerText = wNodoX.SelectSingleNode("NmbItem").InnerText + " - Lote: " + wSqlDr(0).ToString
                        End If
                        wSqlDr.Close()
                    Next
                End If
            End If
            '' FIN DE LOTE()
            If ITipoDocto = 39 Then

                ' The documentod line number comes from wLinea, not from NroLinDet. wLinea starts
                ' at 1 and grows once per row read, so nodes are matched to lines by position.
                For Each wNodoD In NodosRef

                    ' Values are rounded to whole units. Example: Precio 1190.6 and subtotal
                    ' 2381.2 become 1191 and 2381.
                    wSql = "select round(Precio,0) Precio,round(subtotal,0) subtotal from documentod where empresa=@empresa and tipodocto=@tipo and correlativo=@Corr and linea=@linea "

                    wSqlCmd = New SqlCommand(wSql, wSqlCn)
                    wSqlCmd.Parameters.AddWithValue("@empresa", If(mTEmpresa, ""))
                    wSqlCmd.Parameters.AddWithValue("@tipo", If(mTTipodocto, ""))
                    wSqlCmd.Parameters.AddWithValue("@Corr", If(mICorrelativo, ""))
                    wSqlCmd.Parameters.AddWithValue("@linea", CStr(wLinea))
                    wSqlDr = wSqlCmd.ExecuteReader
                    Do While wSqlDr.Read

                        Dim lPrecio As Double = 0
                        Dim lSubtotal As Double = 0
                        ' When the rounded price is zero, both locals stay 0 and the node keeps
                        ' its existing PrcItem and MontoItem.
                        If (CDbl(wSqlDr(0).ToString) <> 0) Then
                            lPrecio = CDbl(wSqlDr(0).ToString)
                            lSubtotal = CDbl(wSqlDr(1).ToString)

                        End If

                        If lPrecio <> 0 Then
                            wNodoD.SelectSingleNode("PrcItem").InnerText = lPrecio
                            wNodoD.SelectSingleNode("MontoItem").InnerText = lSubtotal
                        End If

                        wLinea = wLinea + 1
                    Loop

                    wSqlDr.Close()
                Next
            End If
            ' The left join against gen_tabcod rows of tipo 'cambio_comentario' marks document
            ' types to collapse. Descripcion is non-empty only when the type is listed there. The
            ' comment is the concatenation of comentario1 to comentario4, with nulls treated as
            ' ''.
            wSql = "select coalesce(gt.descripcion,'') Descripcion, coalesce(comentario1,'')+coalesce(comentario2,'')+coalesce(comentario3,'')+coalesce(comentario4,'') 'Comentario' from documento d left join gen_tabcod gt on  gt.tipo='cambio_comentario' and d.empresa=gt.empresa and d.tipodocto=gt.descripcion where d.empresa=@empresa and d.tipodocto=@tipo and d.correlativo =@Corr "
            wSqlCmd = New SqlCommand(wSql, wSqlCn)
            wSqlCmd.Parameters.AddWithValue("@empresa", If(mTEmpresa, ""))
            wSqlCmd.Parameters.AddWithValue("@Corr", If(mICorrelativo, ""))
            wSqlCmd.Parameters.AddWithValue("@tipo", If(mTTipodocto, ""))
            wSqlDr = wSqlCmd.ExecuteReader
            If wSqlDr.Read Then
                If wSqlDr(0).ToString <> "" Then
                    wTieneDetalleH = True

                    wcomentarioH = wSqlDr(1).ToString
                End If
            End If
            wSqlDr.Close()
            ' Types not flagged return here with their detail lines intact; Finally still closes
            ' wSqlCn.
            If Not wTieneDetalleH Then
                Return xmldte
            End If
            ' Only /DTE/Documento lines are collapsed; export documents keep their
            ' /DTE/Exportaciones lines as they are.
            wNodosDetalle = xmldte.SelectNodes("/DTE/Documento/Detalle")

            ' Sums MontoItem over every line, including any type-39 values just rewritten.
            ' Example: 1000 and 2500 give 3500. A MontoItem that CDbl cannot parse throws.
            For Each wNodoD In wNodosDetalle
                wSubtoalH = wSubtoalH + CDbl(wNodoD.SelectSingleNode("MontoItem").InnerText)
                wNodoX = wNodoD.Clone
            Next
            ' Only the first line is changed, hence Exit For. It becomes quantity 1 with price and
            ' amount equal to the sum, e.g. 1 x 3500 = 3500. The joined comment replaces DscItem
            ' only when it is non-empty.
            For Each wNodoD In wNodosDetalle
                If wcomentarioH <> "" Then
                    wNodoD.SelectSingleNode("DscItem").InnerText = wcomentarioH

                End If

                wNodoD.SelectSingleNode("QtyItem").InnerText = 1
                wNodoD.SelectSingleNode("PrcItem").InnerText = wSubtoalH
                wNodoD.SelectSingleNode("MontoItem").InnerText = wSubtoalH
                Exit For
            Next
            '' dejar sólo la primera linea 
            wLinea = 0
            ' RemoveAll strips the children and attributes of every line after the first, but the
            ' empty Detalle elements stay in the document.
            For Each wNodoD In wNodosDetalle
                If wLinea > 0 Then
                    wNodoD.RemoveAll()
                End If
                wLinea = wLinea + 1
            Next

            wSqlDr.Close()

            Return xmldte
        Catch ex As Exception
            ' Rethrown so CompletarXmlPE can report the failure as False.
            Throw ex
        Finally
            If wSqlCn IsNot Nothing Then wSqlCn.Close()
        End Try


    End Function


    ''' <summary>
    ''' Returns True only when AgregarReferencia finishes; any exception gives False. The document
    ''' may then be partly edited.
    ''' </summary>
    Public Function CompletarXmlPE(ByRef XMLDOCUMENTO As System.Xml.XmlDocument) As Boolean Implements IServicesPE.CompletarXmlPE
        Try
            AgregarReferencia(XMLDOCUMENTO)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Private mICorrelativo As String
    Public Property ICorrelativo() As String Implements IServicesPE.ICorrelativo
        Get
            Return mICorrelativo
        End Get
        Set(ByVal Value As String)
            mICorrelativo = Value
        End Set
    End Property

    Private mIdSetPruebas As String
    Public Property IdSetPruebas() As String Implements IServicesPE.IdSetPruebas
        Get
            Return mIdSetPruebas
        End Get
        Set(ByVal Value As String)
            mIdSetPruebas = Value
        End Set
    End Property

    Private mINroDocto As String
    Public Property INroDocto() As String Implements IServicesPE.INroDocto
        Get
            Return mINroDocto
        End Get
        Set(ByVal Value As String)
            mINroDocto = Value
        End Set
    End Property

    ''' <summary>
    ''' Numeric document type that picks the XML branches (39, 41, 110 to 112). The string
    ''' TTipodocto is what goes to SQL.
    ''' </summary>
    Private mITipoDocto As Int64
    Public Property ITipoDocto() As Int64 Implements IServicesPE.ITipoDocto
        Get
            Return mITipoDocto
        End Get
        Set(ByVal Value As Int64)
            mITipoDocto = Value
        End Set
    End Property

    Public Function LetValueRef(ByVal xmldte As System.Xml.XmlDocument, ByVal NodeERP As System.Xml.XmlNode, ByVal Sqlt As String, ByVal KeyXml As String, Optional ByVal value As String = "", Optional ByVal iteracion As Integer = 1, Optional ByVal Cabecera As String = "/Detalle") As Boolean Implements IServicesPE.LetValueRef
        Try
            If Len(Sqlt) > 0 Then


                Dim sqlbuffer = New System.Text.StringBuilder
                Dim oSql = New SQL
                Dim SqlDr As SqlDataReader

                oSql.Open(Me.StringSqlConnection)
                oSql.ClearParameter()
                sqlbuffer.Remove(0, sqlbuffer.Length)
                sqlbuffer.Append(Sqlt)
                oSql.tSql = sqlbuffer.ToString
                oSql.AddParameter("@empresa", TEmpresa)
                oSql.AddParameter("@tipo", TTipodocto)
                oSql.AddParameter("@Corr", Me.ICorrelativo)

                SqlDr = oSql.ExecuteSql

                If SqlDr.Read Then
                    value = Funciones.Sql2Vb(SqlDr(0), VariantType.String)
                    SqlDr.Close()
                    ' A missing row or a blank value returns True without touching the XML.
                    If Trim(value) = "" Then
                        oSql.Close()
                        Return True
                    Else
                        ' Sets the result to False but does not return, so execution goes on to
                        ' write the value.
                        LetValueRef = False

                    End If
                Else
                    oSql.Close()
                    Return True
                End If

                oSql.Close()


            End If
            Dim NodeRes As System.Xml.XmlElement

            ' On the first iteration KeyXml is an absolute path in xmldte. Later iterations drop
            ' KeyXml's first 26 characters and look up the rest relative to NodeERP.
            If iteracion = 1 Then
                NodeRes = xmldte.SelectSingleNode(KeyXml)
            Else
                NodeRes = NodeERP.SelectSingleNode(Right(KeyXml, Len(KeyXml) - 26))
            End If
            ' If no node is found, the function ends with its Boolean result, False unless set
            ' otherwise.
            If Not NodeRes Is Nothing Then
                NodeRes.InnerText = Funciones.Sql2Vb(value, VariantType.String)

                If NodeRes.InnerText = "" Then
                    Return True
                End If
                Return False
            End If
        Catch ex As Exception
            ' Errors are shown in a message box instead of being rethrown, and the result stays
            ' False.
            MessageBox.Show(ex.Message)
        End Try
    End Function

    Private mOnDebug As Boolean
    Public Property OnDebug() As Boolean Implements IServicesPE.OnDebug
        Get
            Return mOnDebug
        End Get
        Set(ByVal Value As Boolean)
            mOnDebug = Value
        End Set
    End Property

    ''' <summary>
    ''' Used to open OBD, the SqlConnection in AgregarReferencia and the SQL instance in
    ''' LetValueRef.
    ''' </summary>
    Private mStringSqlConnection As String
    Public Property StringSqlConnection() As String Implements IServicesPE.StringSqlConnection
        Get
            Return mStringSqlConnection
        End Get
        Set(ByVal Value As String)
            mStringSqlConnection = Value
        End Set
    End Property


    Private mTEmpresa As String
    Public Property TEmpresa() As String Implements IServicesPE.TEmpresa
        Get
            Return mTEmpresa
        End Get
        Set(ByVal Value As String)
            mTEmpresa = Value
        End Set
    End Property

    Private mTTipodocto As String
    Public Property TTipodocto() As String Implements IServicesPE.TTipodocto
        Get
            Return mTTipodocto
        End Get
        Set(ByVal Value As String)
            mTTipodocto = Value
        End Set
    End Property
End Class
