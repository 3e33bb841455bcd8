' Converts values between Visual Basic variants and SQL text, escapes and shortens text for XML
' using a special-character table, fills generated XML documents with empty elements copied from
' template files, sends mail with attachments, writes audit rows, and recomputes amount columns in
' a database whose name the caller passes as _BDSAPB1. CargarCaracEspeciales fills the shared
' table _ARRECaractEspeciales from gen_tabcod. StrCaracEspeciales and StrCambiarCaracEspeciales
' return their input unchanged while that table is Nothing, so it must be loaded first. Most
' database methods create their own SQL object, bind @ parameters, read the SqlDataReader that
' ExecuteSql returns and close it. ActualizaDoctosSAP and ActualizaDoctosSAPTODO choose document
' rows and pass each one to the private UpdateDoctoSAP_ methods, which do the writing.
Imports System.Text
Imports System.Windows.Forms
Imports System.Web.Mail
Imports System.Xml
Imports ILanreVan
Imports System.Data.SqlClient
Imports System.IO
''' <summary>
''' All members are Shared, so there is no per-instance state. The only shared data are
''' _ARRECaractEspeciales and _Precision, so a table loaded for one company stays in force for every
''' caller until CargarCaracEspeciales runs again.
''' </summary>
Public Class Funciones
    ''' <summary>
    ''' Special-character table with its entries along the second dimension. (0, y) holds a code;
    ''' the text from its second character on is passed to Chr to give the character to replace. (1,
    ''' y) holds the replacement text, which is trimmed wherever it is used. The table stays Nothing
    ''' until CargarCaracEspeciales runs. After a load with no rows it is an empty array with an
    ''' upper bound of -1, so the loops that walk it do nothing.
    ''' </summary>
    Public Shared _ARRECaractEspeciales(,) As String
    ''' <summary>
    ''' Value exposed through Precicion. Within this class it keeps its initial 0 and is only read.
    ''' </summary>
    Public Shared _Precision As Integer = 0
    Public Shared ReadOnly Property Precicion() As Integer
        Get
            Return _Precision
        End Get
    End Property

    ''' <summary>
    ''' Turns a value into text for building SQL. With VbType 0 the type comes from VarType and is
    ''' folded into a few cases: Empty counts as String, Byte as Integer, and Single, Currency and
    ''' Decimal as Double. Any other type is used as it is. A nonzero VbType forces the case, so a
    ''' caller can pass VariantType.String to get quote escaping for any value. On an exception the
    ''' message is shown in a MessageBox and the function returns Nothing.
    ''' </summary>
    Public Shared Function Vb2Sql(ByVal VbValue As Object, Optional ByVal VbType As Integer = 0) As String
        Try
            If (VbType = 0) Then
                Select Case VarType(VbValue)
                    Case VariantType.Empty : VbType = VariantType.String
                    Case VariantType.Byte : VbType = VariantType.Integer
                    Case VariantType.Single, VariantType.Currency, VariantType.Decimal : VbType = VariantType.Double
                    Case Else : VbType = VarType(VbValue)
                End Select
            End If
            Select Case VbType
                Case VariantType.String
                    ' Single quotes are doubled so the text can sit inside a quoted SQL literal:
                    ' it's becomes it''s. The caller adds the surrounding quotes.
                    Return Replace(VbValue, "'", "''")
                Case VariantType.Double
                    ' Format follows the current culture, so under a comma-decimal culture 3.5 is
                    ' written "3,5". Swapping commas for dots gives "3.5" for the SQL text.
                    Return Replace(Format(VbValue), ",", ".")
                Case VariantType.Integer, VariantType.Long
                    Return Format(VbValue)
                Case VariantType.Date
                    ' Date.MinValue, the value of a Date that was never set, becomes an empty
                    ' string rather than a date literal.
                    If VbValue = Date.MinValue Then
                        Return ""
                    End If
                    ' The backslashes make each slash literal, so the separator stays "/" whatever
                    ' date separator the culture uses. The output has a two-digit day, a two-digit
                    ' month and a four-digit year.
                    Return Format(VbValue, "dd\/MM\/yyyy")
                Case VariantType.Boolean
                    ' Booleans become "S" or "N", the same letters that Sql2Vb reads back, where
                    ' only "S" counts as True.
                    Return IIf(VbValue, "S", "N")
                Case Else
                    ' Any other type is converted to String by the return itself. A value that
                    ' cannot convert raises an exception, which ends in the catch.
                    Return VbValue
            End Select

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Reads a database value back as the Visual Basic type named by VbType and puts a default in
    ''' place of a database null: "" for String and for unlisted types, 0 for numbers, the text
    ''' "01-01-1900" for dates and False for Boolean. No return type is declared, so the result is
    ''' an Object. Errors show a MessageBox and give Nothing.
    ''' </summary>
    Public Shared Function Sql2Vb(ByVal SqlValue As Object, ByVal VbType As Integer)
        Try
            Select Case VbType
                Case VariantType.String
                    ' VarType reports VariantType.Null for DBNull.Value, which is how null columns
                    ' arrive from a data reader.
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = ""
                    End If
                    Return SqlValue
                Case VariantType.Double
                    '  VT_NUMBER
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = 0.0
                    End If
                    ' Val reads only a dot as the decimal point and stops at the first other
                    ' character. A Decimal whose text is "12,5" would therefore give 12, while
                    ' replacing the comma first makes Val return 12.5.
                    If VarType(SqlValue) = VariantType.Decimal Then
                        SqlValue = Replace(SqlValue, ",", ".")
                    End If
                    Return Val(SqlValue)
                Case VariantType.Integer, VariantType.Long
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = 0.0
                    End If
                    If VarType(SqlValue) = VariantType.Decimal Then
                        SqlValue = Replace(SqlValue, ",", ".")
                    End If
                    ' CLng rounds Val's Double to the nearest whole number, with halves going to
                    ' the even neighbour: 7.6 gives 8 and 2.5 gives 2.
                    Return CLng(Val(SqlValue))
                Case VariantType.Date
                    '  VT_DATE
                    If VarType(SqlValue) = VariantType.Null Then
                        ' The null default is the text "01-01-1900", not a Date value, so callers
                        ' get a String in this case.
                        SqlValue = "01-01-1900"
                    End If
                    ' A stored date equal to the first of January 1900 is replaced by the same
                    ' text, so a null and that date both come back as "01-01-1900".
                    If SqlValue = DateSerial(1900, 1, 1) Then
                        SqlValue = "01-01-1900"
                    End If
                    Return SqlValue
                Case VariantType.Boolean
                    '  VT_BIT
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = ""
                    End If
                    ' Only the exact text "S" gives True. "N", a null (turned into "" just above)
                    ' or any other text gives False.
                    Return SqlValue = "S"
                Case Else
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = ""
                    End If
                    Return SqlValue
            End Select

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Concatenates text nro times, so repeat("0", 3) is "000". A count of 0 or less skips the loop
    ''' and returns "". Errors show a MessageBox and return Nothing.
    ''' </summary>
    Public Shared Function repeat(ByVal text As String, ByVal nro As Long) As String
        Dim i As Long, Resultado As String
        Try
            Resultado = ""
            For i = 0 To nro - 1
                Resultado = Resultado & text
            Next
            Return Resultado
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds a document number pattern from tipodocumento: largoserie letters "X", then
    ''' correlativo left-padded with zeros to largonumero characters. With largoserie 3, largonumero
    ''' 6 and correlativo 42, the result is "XXX" &amp; "0000" &amp; "42", which is "XXX000042". The
    ''' method does not call Open on OBD2, so the caller opens it first. The ors argument only holds
    ''' the reader that this method opens and closes. Errors, including the case where no row
    ''' matches, show a MessageBox and return Nothing.
    ''' </summary>
    Public Shared Function obtenerNumero(ByVal OBD2 As SQL, ByVal ors As SqlDataReader, ByVal tipodocto As String, ByVal correlativo As Long, ByVal _Empresa As String) As String
        Dim Resultado As String, ancho As Long, anchonumero As Long
        Dim ssql As New StringBuilder
        Try
            ssql.Remove(0, ssql.Length)
            ' OBD2 comes from the caller, so parameters left over from its previous use are
            ' cleared before the two added here.
            OBD2.ClearParameter()
            ssql.Append("select largoserie,largonumero ")
            ssql.Append(" from tipodocumento ")
            ssql.Append(" where tipodocto=@tipodocto and empresa=@empresa ")
            OBD2.tSql = ssql.ToString()
            OBD2.AddParameter("@Empresa", _Empresa)
            OBD2.AddParameter("@tipodocto", tipodocto)
            ors = OBD2.ExecuteSql()
            ' Only the first row is used. With no row, the column reads that follow throw, and
            ' control goes to the catch.
            ors.Read()
            ancho = ors("largoserie")
            anchonumero = ors("largonumero")
            ' Len(Trim(correlativo)) counts the digits of the number. If the number already has
            ' largonumero digits or more, repeat gets a zero or negative count and adds no zeros,
            ' so a longer number is kept whole.
            Resultado = repeat("X", ancho) & repeat("0", anchonumero - Len(Trim(correlativo))) & correlativo
            ors.Close()
            Return Resultado
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends one plain-text message through System.Web.Mail to the server TSMTP. Attachments are
    ''' chosen by TipoEnvio, and SMTP authentication is added when a user is given. Returns True
    ''' once Send completes. On any error the message is written to the console and the function
    ''' returns False, the default for Boolean.
    ''' </summary>
    Public Shared Function SendEmail(ByVal TTo As String, ByVal TFrom As String, ByVal TBody As String, ByVal TSubject As String, ByVal TPathAttach As String, ByVal TPathAttachPdf As String, ByVal TipoEnvio As String, ByVal TSMTP As String, ByVal TUsuarioAutent As String, ByVal TPwdAutent As String) As Boolean
        Dim objMail As New System.Web.Mail.MailMessage

        Try
            objMail.To = TTo
            objMail.From = TFrom
            objMail.Body = TBody
            objMail.Subject = TSubject
            objMail.BodyFormat = MailFormat.Text
            objMail.Attachments.Clear()

            ' "XML - PDF" attaches both files and "PDF" attaches only TPathAttachPdf. "XML", or
            ' any other value, attaches only TPathAttach, so an unknown TipoEnvio still sends the
            ' XML file.
            Select Case TipoEnvio
                Case "XML - PDF"
                    Dim attachmentXML As System.Web.Mail.MailAttachment
                    attachmentXML = New System.Web.Mail.MailAttachment(TPathAttach)
                    objMail.Attachments.Add(attachmentXML)

                    Dim attachmentPdf As System.Web.Mail.MailAttachment
                    attachmentPdf = New System.Web.Mail.MailAttachment(TPathAttachPdf)
                    objMail.Attachments.Add(attachmentPdf)
                Case "XML"
                    Dim attachmentXML As System.Web.Mail.MailAttachment
                    attachmentXML = New System.Web.Mail.MailAttachment(TPathAttach)
                    objMail.Attachments.Add(attachmentXML)
                Case "PDF"
                    Dim attachmentPdf As System.Web.Mail.MailAttachment
                    attachmentPdf = New System.Web.Mail.MailAttachment(TPathAttachPdf)
                    objMail.Attachments.Add(attachmentPdf)
                Case Else
                    Dim attachmentXML As System.Web.Mail.MailAttachment
                    attachmentXML = New System.Web.Mail.MailAttachment(TPathAttach)
                    objMail.Attachments.Add(attachmentXML)
            End Select

            ' An empty TUsuarioAutent sends without authentication. Otherwise three CDO
            ' configuration fields turn on SMTP authentication and carry the user name and
            ' password with the message.
            If TUsuarioAutent <> "" Then
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1")
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", TUsuarioAutent)
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", TPwdAutent)
            End If

            ' SmtpServer is a shared property of SmtpMail, so setting it here also sets the server
            ' for any later send in the process that does not set it again.
            System.Web.Mail.SmtpMail.SmtpServer = TSMTP
            System.Web.Mail.SmtpMail.Send(objMail)
            Return True
        Catch Ex As Exception
            Console.WriteLine(Ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the InnerText of the first node matched by the XPath StrPath. When StrUri is not
    ''' empty, StrPrefix is bound to it in a namespace manager so the path can use prefixed names;
    ''' without StrUri, StrPrefix is ignored. There is no error handling: a path that matches
    ''' nothing makes SelectSingleNode return Nothing, and reading InnerText then throws to the
    ''' caller.
    ''' </summary>
    Public Shared Function BuscarValorNodo(ByVal XAux As Xml.XmlDocument, ByVal StrPath As String, Optional ByVal StrPrefix As String = "", Optional ByVal StrUri As String = "") As String
        If StrUri.Length > 0 Then
            Dim nameSpaceManager As New Xml.XmlNamespaceManager(XAux.NameTable)
            nameSpaceManager.AddNamespace(StrPrefix, StrUri)
            Return XAux.SelectSingleNode(StrPath, nameSpaceManager).InnerText
        Else
            Return XAux.SelectSingleNode(StrPath).InnerText
        End If

    End Function
    ''' <summary>
    ''' Same lookup as BuscarValorNodo, but returns the value of the attribute at zero-based
    ''' position IAtributo of the matched element, counted in the order the attributes appear. As
    ''' there, a path that matches nothing throws to the caller.
    ''' </summary>
    Public Shared Function BuscarAtributoNodo(ByVal XAux As Xml.XmlDocument, ByVal StrPath As String, ByVal IAtributo As Integer, Optional ByVal StrPrefix As String = "", Optional ByVal StrUri As String = "") As String
        If StrUri.Length > 0 Then
            Dim nameSpaceManager As New Xml.XmlNamespaceManager(XAux.NameTable)
            nameSpaceManager.AddNamespace(StrPrefix, StrUri)
            Return XAux.SelectSingleNode(StrPath, nameSpaceManager).Attributes.Item(IAtributo).Value
        Else
            Return XAux.SelectSingleNode(StrPath).Attributes.Item(IAtributo).Value
        End If
    End Function
    ''' <summary>
    ''' Reverses the three hyphen-separated parts and joins them with slashes, so "a-b-c" becomes
    ''' "c/b/a" and text in the form yyyy-MM-dd becomes dd/MM/yyyy. Fewer than three parts throw
    ''' IndexOutOfRangeException, and parts after the third are dropped.
    ''' </summary>
    Public Shared Function FormatoFecha(ByVal tFecha As String) As String
        Dim tfechaSplit() As String = tFecha.Split("-"c)
        Dim strStringBuilder As New StringBuilder()
        strStringBuilder.Append(tfechaSplit(2))
        strStringBuilder.Append("/")
        strStringBuilder.Append(tfechaSplit(1))
        strStringBuilder.Append("/")
        strStringBuilder.Append(tfechaSplit(0))
        Return strStringBuilder.ToString
    End Function
    Public Shared Function FormatoFecha(ByVal dFecha As Date) As String
        ' Formats the date as yyyy-MM-dd and reuses the string overload, so the result is
        ' day/month/year with a two-digit day and month.
        Return FormatoFecha(Format(dFecha, "yyyy-MM-dd"))
    End Function
    ''' <summary>
    ''' Escapes ampersands as &amp;amp;, swaps the characters listed in _ARRECaractEspeciales for
    ''' their replacement texts and, when Largo is positive and smaller than the result, shortens it
    ''' without cutting an escape in half. The work runs on ArrAux, the pieces of Str between
    ''' ampersands. Every piece except the last carries a trailing "&amp;amp;" marker for the
    ''' ampersand that ended it. Nothing and "" come back unchanged, and so does any Str while the
    ''' table is Nothing.
    ''' </summary>
    Public Shared Function StrCaracEspeciales(ByVal Str As String, Optional ByVal Largo As Integer = 0) As String
        'Funcion que se encarga de buscar los caracteres especiales dentro de una cadena de caracteres
        'con el fin de poder cortar una cadena a un largo determinado sin que queden & abiertos o algo asi
        'Ej. Si el largo final de una Cadena trae un & seguro lo pierde, por lo tanto,
        'para que no pierda esta funcionalidad lo que hara sera contar cuantos caracteres tiene hasta 
        'antes de &amp; y ver si se cumple el largo determinado
        Dim FinCE As Integer = 0 ' Variable que indica el Fin del caracter especial
        ' PosCE is Len("&amp;"), the length of the marker that ends a piece.
        Dim PosCE As Integer = 5 ' Indica la Ultilma posicion del caracter especial
        Dim Aux, CadenaAux As String ' Variable auxiliar
        Dim ArrAux() As String ' Arrelgo auxiliar
        Dim i As Integer ' Contador
        Dim y As Integer

        If IsNothing(Str) Then
            Return Str
        ElseIf Str = "" Then
            Return Str
        End If

        '--------Dividir la cadena en Substrings si tiene caracteres especiales-----------
        FinCE = 0
        CadenaAux = Str
        ' IndexOf gives the zero-based position of the first ampersand, or -1 when there is none.
        ' In that case the whole string is the only piece and gets no marker.
        FinCE = CadenaAux.IndexOf("&")
        i = 0
        If FinCE = -1 Then
            ReDim Preserve ArrAux(0)
            ArrAux(0) = CadenaAux
        Else
            ' Splits at each &: "A&B&C" gives "A&amp;", "B&amp;" and "C". A trailing & leaves an
            ' empty last piece.
            Do While FinCE <> -1
                ' ReDim Preserve grows the array by one slot for each ampersand found and keeps
                ' the pieces already stored.
                ReDim Preserve ArrAux(i)
                ArrAux(i) = Left(CadenaAux, FinCE) & "&amp;"
                ' Substring skips the ampersand itself, so the next search starts at the character
                ' after it.
                CadenaAux = CadenaAux.Substring(FinCE + 1, (CadenaAux.Length - FinCE - 1))
                FinCE = CadenaAux.IndexOf("&")
                If FinCE = -1 Then
                    ' After the last ampersand, the remaining text (possibly empty) goes into the
                    ' next slot as the final piece, without a marker.
                    ReDim Preserve ArrAux(i + 1)
                    ArrAux(i + 1) = CadenaAux
                End If
                i += 1
            Loop
        End If

        '--------Cambiar los caracteres Especiales de la cadena------------
        If IsNothing(_ARRECaractEspeciales) Then
            ' With no table loaded, the original Str is returned neither escaped nor shortened, so
            ' Largo has no effect until CargarCaracEspeciales has run.
            Return Str
        End If
        i = 0
        Dim Hay As Boolean = False
        ' Entries are applied in table order, which is codigo order at load time. Each entry runs
        ' over every piece before the next entry starts, so a later entry can change text written
        ' by an earlier one.
        For y = 0 To UBound(_ARRECaractEspeciales, 2)
            For i = 0 To UBound(ArrAux)
                Hay = False
                ' The marker is removed before searching so an entry for a character inside
                ' "&amp;", such as "a" or ";", cannot alter it. Hay records that the marker must
                ' be put back.
                If Strings.Right(ArrAux(i), PosCE) = "&amp;" Then
                    Hay = True
                    Aux = Left(ArrAux(i), ArrAux(i).Length - PosCE)
                Else
                    Aux = Left(ArrAux(i), ArrAux(i).Length)
                End If
                'Si hubiese el caracter especial entonces se cambia por la , o punto, etc.
                If Aux.IndexOf(Strings.Chr(Strings.Mid(_ARRECaractEspeciales(0, y), 2))) <> -1 Then
                    ' The character searched for is Chr of the entry's code from its second
                    ' character on. Replace swaps every occurrence in the piece for the trimmed
                    ' replacement text.
                    Aux = Aux.Replace(Mid(Strings.Chr(Mid(_ARRECaractEspeciales(0, y), 2)), 1), Trim(_ARRECaractEspeciales(1, y)))
                    If Hay Then
                        ArrAux(i) = Aux & "&amp;"
                    Else
                        ArrAux(i) = Aux
                    End If
                End If
            Next
        Next

        '----------Concatenar la cadena basica--------------
        Str = ""
        ' Any & left inside a piece, including one from a replacement text, is written as &amp;
        ' here, so a replacement "&lt;" ends up as "&amp;lt;". The trailing marker stays a single
        ' &amp;.
        For i = 0 To UBound(ArrAux)
            If Strings.Right(ArrAux(i), PosCE) = "&amp;" Then
                ArrAux(i) = Replace(Strings.Left(ArrAux(i), ArrAux(i).Length - PosCE), "&", "&amp;") & "&amp;"
                Str += ArrAux(i)
            Else
                ArrAux(i) = Replace(Strings.Left(ArrAux(i), ArrAux(i).Length), "&", "&amp;")
                Str += ArrAux(i)
            End If
        Next
        '-------------Buscar largos de las cadenas SubStrings---------------
        Dim DD As Integer = 0, Largo1 As Integer = 0, Aux1 As String
        Dim posaux As Integer, poslibre As Integer
        ' A Largo at or above the joined length returns the whole joined text, and so does 0,
        ' which means no limit.
        If Largo >= Len(Str) Then
            Return Str
        Else
            If Largo = 0 Then
                Return Str
            Else
                'Se ha encontrado la teta Hay que cortar la mierda sin que quede mal asi que a encontrar las posiciones
                'donde uno puede cortar.
                Str = ""
                ' Whole pieces are taken while they fit. From "AB&CDE" with no table match the
                ' pieces are "AB&amp;" and "CDE". Largo 8 keeps the first piece (7) and one
                ' character of the second, giving "AB&amp;C". Largo 5 cannot keep the first piece
                ' whole, so it is taken without its marker, giving "AB".
                For i = 0 To UBound(ArrAux)
                    DD = ArrAux(i).Length
                    ' Whole pieces, markers included, are kept while the running length Largo1
                    ' stays within Largo.
                    If Largo1 + DD <= Largo Then
                        Largo1 += DD
                        Str += ArrAux(i)
                    Else
                        ' If the piece fits once its marker is dropped, its text is kept without
                        ' the ampersand and the cut ends there.
                        If Largo1 + DD - PosCE <= Largo And Strings.Right(ArrAux(i), PosCE) = "&amp;" Then
                            Largo1 += DD - PosCE
                            Str += Strings.Left(ArrAux(i), DD - PosCE)
                            ' Setting i to UBound ends the For at the next step, so no later piece
                            ' is examined.
                            i = UBound(ArrAux)
                        Else
                            If Strings.Right(ArrAux(i), PosCE) = "&amp;" Then
                                Aux1 = Strings.Left(ArrAux(i), ArrAux(i).Length - PosCE)
                            Else
                                Aux1 = ArrAux(i)
                            End If
                            ' Otherwise the piece is cut to the room left, Largo - Largo1. Escapes
                            ' are collapsed to a bare "&" so a cut that lands inside one can be
                            ' detected: when the last "&" comes after the last ";", the escape was
                            ' split, and only the text before that "&" is kept. With room 4 and
                            ' the piece "AB&amp;CD", the cut is "AB&a". The "&" at index 2 has no
                            ' ";" after it, so "AB" is added.
                            Aux1 = Strings.Left(ArrAux(i), Largo - Largo1)
                            Aux1 = Replace(Aux1, "&amp;", "&")
                            Aux1 = Replace(Aux1, "&AMP;", "&")
                            posaux = Aux1.LastIndexOf("&")
                            poslibre = Aux1.LastIndexOf(";")
                            If posaux > poslibre Then
                                Str += Strings.Left(ArrAux(i), posaux)
                            Else
                                Str += Aux1
                            End If
                            i = UBound(ArrAux)
                        End If

                    End If
                Next
            End If

            Return Str
        End If
    End Function
    ''' <summary>
    ''' Returns the texto, upper-cased, of the company's CONFIG.EMPRESA row whose codigo is
    ''' BD_SAPB1, or "" when there is no such row. In the LIKE pattern '%_SAPB1' the underscore
    ''' stands for any one character, so the query can return other codigos ending in SAPB1. The
    ''' loop stops at the first row that matches exactly. There is no error handling, so exceptions
    ''' reach the caller.
    ''' </summary>
    Public Shared Function ValidaConexionConSAP(ByVal strconexion As String, ByVal _Empresa As String) As String
        Dim ssql As New StringBuilder
        Dim Resultado As String = ""
        Dim OBD As New SQL
        ssql.Remove(0, ssql.Length)
        OBD.Open(strconexion)
        OBD.ClearParameter()
        ssql.Append("SELECT codigo, texto ")
        ssql.Append(" FROM gen_tabcod ")
        ssql.Append(" WHERE empresa=@Empresa AND tipo='CONFIG.EMPRESA' AND codigo LIKE '%_SAPB1' ")
        OBD.tSql = ssql.ToString
        OBD.AddParameter("@Empresa", _Empresa)
        Dim ors As SqlDataReader
        ors = OBD.ExecuteSql()

        While ors.Read()
            ' Sql2Vb turns a null codigo into "", so the comparison does not fail on DBNull.
            If Sql2Vb(ors(0), VariantType.String) = "BD_SAPB1" Then
                Resultado = UCase(Sql2Vb(ors(1), VariantType.String))
                Exit While
            End If
        End While

        ors.Close()
        OBD.Close()
        Return Resultado
    End Function
    ''' <summary>
    ''' Replaces the shared special-character table with the company's FACELEC_CESPECIALES rows from
    ''' gen_tabcod, in codigo order: texto goes to row 0 and texto1 to row 1 of each entry. Because
    ''' the table is shared, a call for another company replaces the entries every caller sees. With
    ''' no rows the table is empty but not Nothing, so StrCaracEspeciales still escapes ampersands
    ''' and applies its length limit.
    ''' </summary>
    Public Shared Sub CargarCaracEspeciales(ByVal strconeccion As String, ByVal _Empresa As String)
        Dim ssql As New System.Text.StringBuilder
        Dim OBD As New SQL
        Dim ors As SqlDataReader
        Dim Seguir As Boolean
        Dim i As Integer
        'Cargar los Caracteres Especiales
        ' An upper bound of -1 leaves the table with no entry until a row is read.
        ReDim _ARRECaractEspeciales(2, -1)
        ssql.Remove(0, ssql.Length)
        OBD.Open(strconeccion)
        OBD.ClearParameter()
        ssql.Append(" select texto,texto1 ")
        ssql.Append(" from gen_tabcod ")
        ssql.Append(" where empresa=@empresa  and tipo='FACELEC_CESPECIALES' order by codigo")
        OBD.tSql = ssql.ToString
        OBD.AddParameter("@Empresa", _Empresa)
        ors = OBD.ExecuteSql()
        ' The first Read happens before the loop so the loop body always has a current row. Each
        ' pass reads the next row at its end and stops when Read returns False.
        If ors.Read() = False Then
            ors.Close()
            OBD.Close()
            Exit Sub
        Else
            Seguir = True
            i = 0
            Do While Seguir
                ' ReDim Preserve can change only the last dimension. That is why entries grow
                ' along the second dimension while the first stays fixed at 0 to 2.
                ReDim Preserve _ARRECaractEspeciales(2, i)
                _ARRECaractEspeciales(0, i) = ors("texto")
                _ARRECaractEspeciales(1, i) = ors("texto1")
                If ors.Read() = False Then
                    Seguir = False
                End If
                i += 1
            Loop
            ors.Close()
            OBD.Close()
        End If
    End Sub
    ''' <summary>
    ''' Turns replacement texts from the table back into their characters. It first collapses
    ''' escaped ampersands, then, for each entry, swaps the trimmed replacement text for its
    ''' character, and finally escapes every ampersand again. Entries whose replacement is exactly
    ''' &amp;lt; or &amp;gt; are not reversed.
    ''' </summary>
    Public Shared Function StrCambiarCaracEspeciales(ByVal Str As String, Optional ByVal impresion As Boolean = False) As String
        'Funcion que es un reeplazo de la funcion StrCaracEspeciales, la cual solo sirve
        'para las observaciones, ya que es imposible usarla en el XML, esta cambia codigos
        'de reemplazo por los caracteres reales
        Dim Encontro As Boolean
        Dim PosCE As Integer = 0
        ' With no table loaded, the input comes back untouched: no ampersands are collapsed and
        ' none are escaped at the end.
        If IsNothing(_ARRECaractEspeciales) Then
            Return Str
        End If

        ' Two passes undo two levels of escaping. "&amp;amp;" becomes "&amp;" after the first line
        ' and "&" after the second, while "&amp;lt;" becomes "&lt;" and then stays. The upper-case
        ' pair works the same way.
        Str = Replace(Str, "&amp;", "&")
        Str = Replace(Str, "&amp;", "&")
        Str = Replace(Str, "&AMP;", "&")
        Str = Replace(Str, "&AMP;", "&")

        Do While PosCE <= UBound(_ARRECaractEspeciales, 2)
            Encontro = True
            ' The inner loop repeats while the replacement text is still present. String.Replace
            ' swaps every occurrence at once, so normally the second check finds none and the loop
            ' ends.
            Do While Encontro
                ' An empty replacement is skipped, because IndexOf("") is 0 for any string and
                ' String.Replace refuses an empty search text. And evaluates both sides, so
                ' IndexOf("") still runs, but it does no harm.
                If Str.IndexOf(Trim(_ARRECaractEspeciales(1, PosCE))) <> -1 And Trim(_ARRECaractEspeciales(1, PosCE)) <> "" Then
                    ' Replacements equal to &lt; or &gt; are not turned back, so < and > stay
                    ' escaped in the result.
                    If Trim(_ARRECaractEspeciales(1, PosCE)) <> "&lt;" And Trim(_ARRECaractEspeciales(1, PosCE)) <> "&gt;" Then
                        ' The character is Chr of the entry's code from its second character on,
                        ' the same one StrCaracEspeciales replaces, so this step undoes that
                        ' replacement.
                        Str = Str.Replace(Trim(_ARRECaractEspeciales(1, PosCE)), Mid(Strings.Chr(Mid(_ARRECaractEspeciales(0, PosCE), 2)), 1))
                    Else
                        Encontro = False
                    End If
                Else
                    Encontro = False
                End If
            Loop
            PosCE += 1
        Loop

        ' Every ampersand is escaped at the end, including those of &lt; and &gt; left in place.
        ' So "&lt;" comes out as "&amp;lt;", and an input "&amp;amp;lt;" ends the same way.
        Str = Replace(Str, "&", "&amp;")
        Return Str
    End Function
    ''' <summary>
    ''' Adds, as empty elements, every child that a template has and the generated document lacks.
    ''' The template is path &amp; "\DteExp.xml" when BExportacion is True and path &amp; "\Dte.xml"
    ''' otherwise, and its main element under DTE is Exportaciones or Documento to match. First the
    ''' child names at fixed template paths are read, one array per path. Then, for each
    ''' Impresion/DTE element of xmlFinal, the same paths are checked and missing names are
    ''' appended. xmlFinal is changed in place and also returned.
    ''' </summary>
    Public Shared Function StrAgregarNodosFaltantes(ByVal xmlFinal As System.Xml.XmlDocument, ByVal path As String, ByVal BExportacion As Boolean) As System.Xml.XmlDocument
        Dim ArrNodoPadre() As String
        Dim ArrNumEnc() As String
        Dim ArrNodoEncDocPadre() As String
        Dim ArrreceptorPadre() As String
        Dim ArrEmisorPadre() As String
        Dim ArrGuiaExport() As String
        Dim ArrAduanaPadre() As String
        Dim ArrExtranjeroPadre() As String
        Dim ArrOtraMonedaPadre() As String
        Dim ArrImpRetOtrMnda() As String
        Dim ArrImptoReten() As String
        Dim ArrComisiones() As String
        Dim ArrTotales() As String
        Dim ArrTransPadre() As String
        Dim ArrTipuBultPadre() As String
        Dim ArrChoferPadre() As String
        Dim ArrMntPagos() As String
        Dim ArrDetPadre() As String
        Dim ArrCodItemHijo() As String
        Dim ArrCdgItem() As String
        Dim ArrCantHijo() As String
        Dim ArrOtraMonedaHijo() As String
        Dim ArrSubDsctoHijo() As String
        Dim ArrSubRecargo() As String
        Dim ArrReferencia() As String


        Dim xmlAux As System.Xml.XmlDocument = New System.Xml.XmlDocument
        ' Setting XmlResolver to Nothing keeps Load from fetching external resources, such as a
        ' DTD or external entities named in the template.
        xmlAux.XmlResolver = Nothing

        Dim nodoAux As System.Xml.XmlNode
        If BExportacion = True Then
            xmlAux.Load(path & "\DteExp.xml")
        Else
            xmlAux.Load(path & "\Dte.xml")
        End If


        'Cabeceras ....
        'Se cargan los nodos padres y el numero de hijos
        'Documento
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "")
        ' Each template path read below must exist and have at least one child. A missing path
        ' leaves nodoAux Nothing, so ChildNodes throws. A path with no children leaves its array
        ' Nothing, so UBound throws in the comparison pass. Child names become XPath steps and
        ' element names, so these template nodes must hold elements only. Whitespace between tags
        ' does not count, because Load runs with PreserveWhitespace left False.
        Dim L As Integer
        For L = 0 To nodoAux.ChildNodes.Count - 1
            ' Names are stored in document order. A name repeated in the template is added only
            ' once below, because after the first append the lookup finds it.
            ReDim Preserve ArrNodoPadre(L)
            ArrNodoPadre(L) = nodoAux.ChildNodes(L).Name
        Next

        'Encabezado
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado")
        Dim N As Integer
        For N = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrNodoEncDocPadre(N)
            ArrNodoEncDocPadre(N) = nodoAux.ChildNodes(N).Name
        Next

        'IdDocto
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/IdDoc")
        Dim P As Integer
        For P = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrNumEnc(P)
            ArrNumEnc(P) = nodoAux.ChildNodes(P).Name
        Next

        'MntPagos
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/IdDoc/MntPagos")
        Dim X As Integer
        For X = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrMntPagos(X)
            ArrMntPagos(X) = nodoAux.ChildNodes(X).Name
        Next

        'Emisor
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Emisor")
        Dim J As Integer
        For J = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrEmisorPadre(J)
            ArrEmisorPadre(J) = nodoAux.ChildNodes(J).Name
        Next
        'Guia
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Emisor/GuiaExport")
        Dim Z As Integer
        For Z = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrGuiaExport(Z)
            ArrGuiaExport(Z) = nodoAux.ChildNodes(Z).Name
        Next


        'Receptor
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Receptor")
        Dim R As Integer
        For R = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrreceptorPadre(R)
            ArrreceptorPadre(R) = nodoAux.ChildNodes(R).Name
        Next

        'Extranjeros
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Receptor/Extranjero")
        Dim U As Integer
        For U = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrExtranjeroPadre(U)
            ArrExtranjeroPadre(U) = nodoAux.ChildNodes(U).Name
        Next

        'totales
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Totales")
        Dim S As Integer
        For S = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrTotales(S)
            ArrTotales(S) = nodoAux.ChildNodes(S).Name
        Next
        'ImpuestoRetencion
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Totales/ImptoReten")
        Dim V As Integer
        For V = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrImptoReten(V)
            ArrImptoReten(V) = nodoAux.ChildNodes(V).Name
        Next
        'comisiones
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Totales/Comisiones")
        Dim TC As Integer
        For TC = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrComisiones(TC)
            ArrComisiones(TC) = nodoAux.ChildNodes(TC).Name
        Next

        'Transporte
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Transporte")
        Dim I1 As Integer
        For I1 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrTransPadre(I1)
            ArrTransPadre(I1) = nodoAux.ChildNodes(I1).Name
        Next
        'Aduana
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Transporte/Aduana")
        Dim I2 As Integer
        For I2 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrAduanaPadre(I2)
            ArrAduanaPadre(I2) = nodoAux.ChildNodes(I2).Name
        Next

        'Tipo Bultos
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Transporte/Aduana/TipoBultos")
        Dim I3 As Integer
        For I3 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrTipuBultPadre(I3)
            ArrTipuBultPadre(I3) = nodoAux.ChildNodes(I3).Name
        Next

        'Chofer
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Transporte/Chofer")
        Dim I4 As Integer
        For I4 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrChoferPadre(I4)
            ArrChoferPadre(I4) = nodoAux.ChildNodes(I4).Name
        Next

        'OtraMoneda
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/OtraMoneda")
        Dim I11 As Integer
        For I11 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrOtraMonedaPadre(I11)
            ArrOtraMonedaPadre(I11) = nodoAux.ChildNodes(I11).Name
        Next


        'ImpRetOtrMnda
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/OtraMoneda/ImpRetOtrMnda")
        Dim I12 As Integer
        For I12 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrImpRetOtrMnda(I12)
            ArrImpRetOtrMnda(I12) = nodoAux.ChildNodes(I12).Name
        Next


        'Detalle
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle")
        Dim O As Integer
        For O = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrCodItemHijo(O)
            ArrCodItemHijo(O) = nodoAux.ChildNodes(O).Name
        Next
        'CodItems
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/CdgItem")
        Dim Q As Integer
        For Q = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrCdgItem(Q)
            ArrCdgItem(Q) = nodoAux.ChildNodes(Q).Name
        Next

        'Cantidad
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/Subcantidad")
        Dim I5 As Integer
        For I5 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrCantHijo(I5)
            ArrCantHijo(I5) = nodoAux.ChildNodes(I5).Name
        Next

        'Otra Moneda
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/OtrMnda")
        Dim T1 As Integer
        For T1 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrOtraMonedaHijo(T1)
            ArrOtraMonedaHijo(T1) = nodoAux.ChildNodes(T1).Name
        Next

        'SubDscto
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/SubDscto")
        Dim M As Integer
        For M = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrSubDsctoHijo(M)
            ArrSubDsctoHijo(M) = nodoAux.ChildNodes(M).Name
        Next

        'SubRecargo
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/SubRecargo")
        Dim K As Integer
        For K = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrSubRecargo(K)
            ArrSubRecargo(K) = nodoAux.ChildNodes(K).Name
        Next

        'DscRcgGlobal
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/DscRcgGlobal")
        Dim i13 As Integer
        For i13 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrDetPadre(i13)
            ArrDetPadre(i13) = nodoAux.ChildNodes(i13).Name
        Next
        'Referencias
        nodoAux = xmlAux.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Referencia")
        Dim i10 As Integer
        For i10 = 0 To nodoAux.ChildNodes.Count - 1
            ReDim Preserve ArrReferencia(i10)
            ArrReferencia(i10) = nodoAux.ChildNodes(i10).Name
        Next

        'Comparar y editar el archivo
        Dim xmlGlobal As New System.Xml.XmlDocument
        Dim MNodos As System.Xml.XmlNodeList
        ' Only DTE elements that are direct children of an Impresion document element are
        ' processed. Any other shape of xmlFinal comes back unchanged.
        MNodos = xmlFinal.SelectNodes("Impresion/DTE")

        'recorremos todos los nodos retornados por la consulta y modificamos cada uno de ellos
        For Each Mnodo As System.Xml.XmlNode In MNodos
            Dim nodo1 As System.Xml.XmlNode
            Dim nodo2 As System.Xml.XmlNode
            Dim nodo3 As System.Xml.XmlNode
            ' nodo1 is this DTE's Documento or Exportaciones element. It must exist, because its
            ' children are looked up on it directly.
            nodo1 = Mnodo.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "")
            Dim A As Integer
            For A = 0 To UBound(ArrNodoPadre)
                nodo2 = nodo1.SelectSingleNode(Trim(ArrNodoPadre(A)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrNodoPadre(A)) & "></" & Trim(ArrNodoPadre(A)) & ">")
                    'seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrNodoPadre(A)))
                    nodo2 = Mnodo.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "")
                    ' ImportNode copies the element from xmlGlobal into xmlFinal's document, since
                    ' a node owned by one XmlDocument cannot be appended to another. xmlGlobal is
                    ' reloaded for each missing name, so the import has to happen before the next
                    ' LoadXml replaces its content. AppendChild puts the new element after the
                    ' existing children, not at its template position.
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            'Encabezado
            nodo1 = Mnodo.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado")
            ' Encabezado children are completed before the deeper loops because those loops append
            ' inside IdDoc, Emisor, Receptor, Totales, Transporte and OtraMoneda. If one of these
            ' containers was missing, this pass has just created it, provided the template's
            ' Encabezado lists it. The same parent-first order holds further down, for example
            ' Transporte, then Aduana, then TipoBultos.
            Dim T As Integer
            For T = 0 To UBound(ArrNodoEncDocPadre)
                nodo2 = nodo1.SelectSingleNode(Trim(ArrNodoEncDocPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrNodoEncDocPadre(T)) & "></" & Trim(ArrNodoEncDocPadre(T)) & ">")
                    'seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrNodoEncDocPadre(T)))
                    nodo2 = Mnodo.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            ' nodo1 stays on this Encabezado for all the header loops that follow, and their paths
            ' are relative to it.
            nodo1 = Mnodo.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado")
            'IdDoc
            For T = 0 To UBound(ArrNumEnc)
                ' The path names the container and then the child. When several elements share the
                ' container's name, SelectSingleNode checks and appends to the first one only.
                nodo2 = nodo1.SelectSingleNode("IdDoc/" & Trim(ArrNumEnc(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrNumEnc(T)) & "></" & Trim(ArrNumEnc(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrNumEnc(T)))
                    nodo2 = nodo1.SelectSingleNode("IdDoc")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next
            'MntPagos
            For T = 0 To UBound(ArrMntPagos)
                ' MntPagos lies inside IdDoc, so this loop relies on the IdDoc pass above having
                ' added MntPagos when it was missing.
                nodo2 = nodo1.SelectSingleNode("IdDoc/MntPagos/" & Trim(ArrMntPagos(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrMntPagos(T)) & "></" & Trim(ArrMntPagos(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrMntPagos(T)))
                    nodo2 = nodo1.SelectSingleNode("IdDoc/MntPagos")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            'Emisor
            For T = 0 To UBound(ArrEmisorPadre)
                nodo2 = nodo1.SelectSingleNode("Emisor/" & Trim(ArrEmisorPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrEmisorPadre(T)) & "></" & Trim(ArrEmisorPadre(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrEmisorPadre(T)))
                    nodo2 = nodo1.SelectSingleNode("Emisor")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            ''GUIA
            For T = 0 To UBound(ArrGuiaExport)
                ' GuiaExport lies inside Emisor and is found only because the Emisor pass ran
                ' first.
                nodo2 = nodo1.SelectSingleNode("Emisor/GuiaExport/" & Trim(ArrGuiaExport(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrGuiaExport(T)) & "></" & Trim(ArrGuiaExport(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrGuiaExport(T)))
                    nodo2 = nodo1.SelectSingleNode("Emisor/GuiaExport")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            'Receptor
            For T = 0 To UBound(ArrreceptorPadre)
                nodo2 = nodo1.SelectSingleNode("Receptor/" & Trim(ArrreceptorPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrreceptorPadre(T)) & "></" & Trim(ArrreceptorPadre(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrreceptorPadre(T)))
                    nodo2 = nodo1.SelectSingleNode("Receptor")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            'Extranjero
            For T = 0 To UBound(ArrExtranjeroPadre)
                nodo2 = nodo1.SelectSingleNode("Receptor/Extranjero/" & Trim(ArrExtranjeroPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrExtranjeroPadre(T)) & "></" & Trim(ArrExtranjeroPadre(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrExtranjeroPadre(T)))
                    nodo2 = nodo1.SelectSingleNode("Receptor/Extranjero")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            ' Totales children are completed before the ImptoReten and Comisiones loops, which
            ' append inside those two containers.
            For T = 0 To UBound(ArrTotales)
                nodo2 = nodo1.SelectSingleNode("Totales/" & Trim(ArrTotales(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrTotales(T)) & "></" & Trim(ArrTotales(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrTotales(T)))
                    nodo2 = nodo1.SelectSingleNode("Totales")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            For T = 0 To UBound(ArrImptoReten)
                nodo2 = nodo1.SelectSingleNode("Totales/ImptoReten/" & Trim(ArrImptoReten(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrImptoReten(T)) & "></" & Trim(ArrImptoReten(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrImptoReten(T)))
                    nodo2 = nodo1.SelectSingleNode("Totales/ImptoReten")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next
            For T = 0 To UBound(ArrComisiones)
                nodo2 = nodo1.SelectSingleNode("Totales/Comisiones/" & Trim(ArrComisiones(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrComisiones(T)) & "></" & Trim(ArrComisiones(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrComisiones(T)))
                    nodo2 = nodo1.SelectSingleNode("Totales/Comisiones")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            ' Transporte children come first, then Aduana, then TipoBultos inside Aduana, and
            ' Chofer inside Transporte, so each container exists before its own children are
            ' checked.
            For T = 0 To UBound(ArrTransPadre)
                nodo2 = nodo1.SelectSingleNode("Transporte/" & Trim(ArrTransPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrTransPadre(T)) & "></" & Trim(ArrTransPadre(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrTransPadre(T)))
                    nodo2 = nodo1.SelectSingleNode("Transporte")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            For T = 0 To UBound(ArrAduanaPadre)
                nodo2 = nodo1.SelectSingleNode("Transporte/Aduana/" & Trim(ArrAduanaPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrAduanaPadre(T)) & "></" & Trim(ArrAduanaPadre(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrAduanaPadre(T)))
                    nodo2 = nodo1.SelectSingleNode("Transporte/Aduana")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            For T = 0 To UBound(ArrTipuBultPadre)
                nodo2 = nodo1.SelectSingleNode("Transporte/Aduana/TipoBultos/" & Trim(ArrTipuBultPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrTipuBultPadre(T)) & "></" & Trim(ArrTipuBultPadre(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrTipuBultPadre(T)))
                    nodo2 = nodo1.SelectSingleNode("Transporte/Aduana/TipoBultos")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            For T = 0 To UBound(ArrChoferPadre)
                nodo2 = nodo1.SelectSingleNode("Transporte/Chofer/" & Trim(ArrChoferPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrChoferPadre(T)) & "></" & Trim(ArrChoferPadre(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrChoferPadre(T)))
                    nodo2 = nodo1.SelectSingleNode("Transporte/Chofer")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            'Comparar y editar el archivo
            Dim NodosHijos As System.Xml.XmlNodeList
            NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/OtraMoneda")
            'recorremos todos los nodos retornados por la consulta y modificamos cada uno de ellos
            For T = 0 To UBound(ArrOtraMonedaPadre)
                ' The OtraMoneda lookups start from nodo1, the Encabezado, matching the template
                ' path Encabezado/OtraMoneda.
                nodo2 = nodo1.SelectSingleNode("OtraMoneda/" & Trim(ArrOtraMonedaPadre(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrOtraMonedaPadre(T)) & "></" & Trim(ArrOtraMonedaPadre(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrOtraMonedaPadre(T)))
                    nodo2 = nodo1.SelectSingleNode("OtraMoneda")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            'Comparar y editar el archivo
            NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/OtraMoneda/ImpRetOtrMnda")
            'recorremos todos los nodos retornados por la consulta y modificamos cada uno de ellos
            For T = 0 To UBound(ArrImpRetOtrMnda)
                nodo2 = nodo1.SelectSingleNode("OtraMoneda/ImpRetOtrMnda/" & Trim(ArrImpRetOtrMnda(T)))
                If IsNothing(nodo2) Then
                    'los agregamos de no estar
                    xmlGlobal.LoadXml("<" & Trim(ArrImpRetOtrMnda(T)) & "></" & Trim(ArrImpRetOtrMnda(T)) & ">")
                    ''seleccionamos el nodo importado
                    nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrImpRetOtrMnda(T)))
                    nodo2 = nodo1.SelectSingleNode("OtraMoneda/ImpRetOtrMnda")
                    nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                End If
            Next

            'Comparar y editar el archivo
            NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle")
            'recorremos todos los nodos retornados por la consulta y modificamos cada uno de ellos
            For Each HNodo As System.Xml.XmlNode In NodosHijos

                ' Each Detalle element of the DTE gets its own pass, so every line item is
                ' completed, not only the first. Missing direct children are appended to the
                ' Detalle itself.
                For T = 0 To UBound(ArrCodItemHijo)
                    nodo2 = HNodo.SelectSingleNode(Trim(ArrCodItemHijo(T)))
                    If IsNothing(nodo2) Then
                        'los agregamos de no estar
                        xmlGlobal.LoadXml("<" & Trim(ArrCodItemHijo(T)) & "></" & Trim(ArrCodItemHijo(T)) & ">")
                        ''seleccionamos el nodo importado
                        nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrCodItemHijo(T)))
                        nodo2 = HNodo.SelectSingleNode("Detalle")
                        HNodo.AppendChild(xmlFinal.ImportNode(nodo3, True))
                    End If
                Next

                'CdgItem
                NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/CdgItem")
                For T = 0 To UBound(ArrCdgItem)
                    ' CdgItem, Subcantidad, OtrMnda, SubDscto and SubRecargo were added by the
                    ' previous loop when missing, if the template's Detalle lists them, so each
                    ' lookup below finds a container to append to. Only the first such container
                    ' in the line is checked.
                    nodo2 = HNodo.SelectSingleNode("CdgItem/" & Trim(ArrCdgItem(T)))
                    If IsNothing(nodo2) Then
                        'los agregamos de no estar
                        xmlGlobal.LoadXml("<" & Trim(ArrCdgItem(T)) & "></" & Trim(ArrCdgItem(T)) & ">")
                        ''seleccionamos el nodo importado
                        nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrCdgItem(T)))
                        nodo2 = HNodo.SelectSingleNode("CdgItem")
                        nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                    End If
                Next
                NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/Subcantidad")
                For T = 0 To UBound(ArrCantHijo)
                    nodo2 = HNodo.SelectSingleNode("Subcantidad/" & Trim(ArrCantHijo(T)))
                    If IsNothing(nodo2) Then
                        'los agregamos de no estar
                        xmlGlobal.LoadXml("<" & Trim(ArrCantHijo(T)) & "></" & Trim(ArrCantHijo(T)) & ">")
                        ''seleccionamos el nodo importado
                        nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrCantHijo(T)))
                        nodo2 = HNodo.SelectSingleNode("Subcantidad")
                        nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                    End If
                Next

                NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/OtrMnda")
                For T = 0 To UBound(ArrOtraMonedaHijo)
                    nodo2 = HNodo.SelectSingleNode("OtrMnda/" & Trim(ArrOtraMonedaHijo(T)))
                    If IsNothing(nodo2) Then
                        'los agregamos de no estar
                        xmlGlobal.LoadXml("<" & Trim(ArrOtraMonedaHijo(T)) & "></" & Trim(ArrOtraMonedaHijo(T)) & ">")
                        ''seleccionamos el nodo importado
                        nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrOtraMonedaHijo(T)))
                        nodo2 = HNodo.SelectSingleNode("OtrMnda")
                        nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                    End If
                Next

                NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/SubDscto")
                For T = 0 To UBound(ArrSubDsctoHijo)
                    nodo2 = HNodo.SelectSingleNode("SubDscto/" & Trim(ArrSubDsctoHijo(T)))
                    If IsNothing(nodo2) Then
                        'los agregamos de no estar
                        xmlGlobal.LoadXml("<" & Trim(ArrSubDsctoHijo(T)) & "></" & Trim(ArrSubDsctoHijo(T)) & ">")
                        ''seleccionamos el nodo importado
                        nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrSubDsctoHijo(T)))
                        nodo2 = HNodo.SelectSingleNode("SubDscto")
                        nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                    End If
                Next
                'SubRecargo
                NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/SubRecargo")
                For T = 0 To UBound(ArrSubRecargo)
                    nodo2 = HNodo.SelectSingleNode("SubRecargo/" & Trim(ArrSubRecargo(T)))
                    If IsNothing(nodo2) Then
                        'los agregamos de no estar
                        xmlGlobal.LoadXml("<" & Trim(ArrSubRecargo(T)) & "></" & Trim(ArrSubRecargo(T)) & ">")
                        ''seleccionamos el nodo importado
                        nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrSubRecargo(T)))
                        nodo2 = HNodo.SelectSingleNode("SubRecargo")
                        nodo2.AppendChild(xmlFinal.ImportNode(nodo3, True))
                    End If
                Next

            Next

            NodosHijos = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/DscRcgGlobal")
            ' Each DscRcgGlobal element is completed on its own, with missing children appended to
            ' the element itself.
            For Each HNodo As System.Xml.XmlNode In NodosHijos
                For T = 0 To UBound(ArrDetPadre)
                    nodo2 = HNodo.SelectSingleNode(Trim(ArrDetPadre(T)))
                    If IsNothing(nodo2) Then
                        'los agregamos de no estar
                        xmlGlobal.LoadXml("<" & Trim(ArrDetPadre(T)) & "></" & Trim(ArrDetPadre(T)) & ">")
                        ''seleccionamos el nodo importado
                        nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrDetPadre(T)))
                        nodo2 = HNodo.SelectSingleNode("DscRcgGlobal")
                        HNodo.AppendChild(xmlFinal.ImportNode(nodo3, True))
                    End If
                Next
            Next

            'Referencias
            Dim NodosHijosR As System.Xml.XmlNodeList
            NodosHijosR = Mnodo.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Referencia")
            For Each HNodoR As System.Xml.XmlNode In NodosHijosR
                ' Each Referencia element is completed the same way. i10 is reused here from the
                ' template-reading loop.
                For i10 = 0 To UBound(ArrReferencia)
                    nodo2 = HNodoR.SelectSingleNode(Trim(ArrReferencia(i10)))
                    If IsNothing(nodo2) Then
                        'los agregamos de no estar
                        xmlGlobal.LoadXml("<" & Trim(ArrReferencia(i10)) & "></" & Trim(ArrReferencia(i10)) & ">")
                        ''seleccionamos el nodo importado
                        nodo3 = xmlGlobal.SelectSingleNode(Trim(ArrReferencia(i10)))
                        nodo2 = HNodoR.SelectSingleNode("Referencia")
                        HNodoR.AppendChild(xmlFinal.ImportNode(nodo3, True))
                    End If
                Next

            Next
        Next
        ' Returns the same XmlDocument object that was passed in, now modified.
        Return xmlFinal
    End Function
    ''' <summary>
    ''' Inserts one audit row into aud_logFe with company, user, application, field name, text and
    ''' date. The owner or schema name UsuarioBD is written into the statement text, because an
    ''' object name cannot be an @ parameter, while every value is bound as a parameter. Errors show
    ''' a MessageBox instead of reaching the caller.
    ''' </summary>
    Public Shared Sub GrabarLogFE(ByVal UsuarioBD As String, ByVal conexion As String, ByVal empresa As String, ByVal Usuario As String, ByVal Aplicacion As String, ByVal campo As String, ByVal texto As String, ByVal fecha As Date)
        Dim Rs As SqlDataReader
        Dim OBD As New SQL
        Dim ssql As New StringBuilder
        Dim strSQL As String
        Try
            OBD.Open(conexion)
            OBD.ClearParameter()
            strSQL = " insert into $usuariobd$.aud_logFe (Empresa,usuario, aplicacion, Campo, texto, fechamodif) "
            strSQL &= " values (@empresa,@usuario,@aplicacion,@campo, @texto, @fechamodif )"
            ' Replace puts UsuarioBD in front of the table name, giving UsuarioBD.aud_logFe.
            strSQL = Replace(strSQL, "$usuariobd$", UsuarioBD)
            ssql.Append(strSQL)
            OBD.tSql = ssql.ToString
            OBD.AddParameter("@Empresa", empresa)
            OBD.AddParameter("@usuario", Usuario)
            OBD.AddParameter("@aplicacion", Aplicacion)
            OBD.AddParameter("@texto", texto)
            OBD.AddParameter("@fechamodif", fecha)
            OBD.AddParameter("@campo", campo)
            ' ExecuteSql returns a reader even for this insert. It is closed straight away, before
            ' the connection.
            Rs = OBD.ExecuteSql
            Rs.Close()
            OBD.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Lists document rows whose NUMERO is null or 0. The rows come from the table whose name is
    ''' DOCUMENTO followed by _BDSAPB1, joined to TIPODOCUMENTO on company and type, with the type
    ''' in the COMPRAS or VENTAS system, inside the period filter and with VIGENCIA other than 'A'.
    ''' The result is one text entry per row, each beginning with "###", or "" when no row matches.
    ''' There is no error handling, so exceptions reach the caller.
    ''' </summary>
    Public Shared Function ValidarFoliosCompraSAP(ByVal strconexion As String, ByVal _Empresa As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String, ByVal _TTipoLibro As String, ByVal _DPeriodoTributarioIni As String, ByVal _DPeriodoTributarioFin As String, ByVal BSelecGrilla As Boolean, ByVal ArrSelecGrilla(,) As String) As String
        Dim ssql As New StringBuilder
        Dim OBD As New SQL
        Dim ors As SqlDataReader
        Dim NumeroDocto As String
        Dim Ctactecli As String
        Dim tabla As String
        Dim i As Integer

        Dim ValidarDocto As String = ""
        Dim Encontrodocto As Boolean = False
        ssql.Remove(0, ssql.Length)
        OBD.Open(strconexion)
        OBD.ClearParameter()

        ' Hyphens are removed from both period strings before binding, so text in the form yyyy-MM
        ' is compared as yyyyMM.
        _DPeriodoTributarioIni = Replace(_DPeriodoTributarioIni, "-", "")
        _DPeriodoTributarioFin = Replace(_DPeriodoTributarioFin, "-", "")

        ValidarDocto = _
        "SELECT D.TIPODOCTO,D.CORRELATIVO,D.NUMERO,D.U_FLEX_CALIMP,ctacte,D.U_FLEX_ENCV01,D.U_FLEX_ENCV02,D.U_FLEX_ENCV03,D.U_FLEX_ENCV04,D.U_FLEX_ENCV05,D.U_FLEX_ENCV06,D.U_FLEX_ENCV07,D.U_FLEX_ENCV08,D.U_FLEX_ENCV09,D.U_FLEX_ENCV10,D.U_FLEX_ENCV11,D.U_FLEX_ENCV12,D.U_FLEX_ENCV13,D.U_FLEX_ENCV14,D.U_FLEX_ENCV15,D.U_FLEX_ENCV16,D.U_FLEX_ENCV17,D.U_FLEX_ENCV18,D.U_FLEX_ENCV19,D.U_FLEX_ENCV20,D.docSubtype" & _
        " FROM DOCUMENTO" & _BDSAPB1 & " D, TIPODOCUMENTO TD" & _
        " WHERE D.EMPRESA=@Empresa AND TD.EMPRESA=D.EMPRESA AND TD.TIPODOCTO=D.TIPODOCTO AND TD.SISTEMA='$TTipoOperacion$' "

        ' Any book type other than ESPECIAL tests only the start period, for equality. ESPECIAL
        ' uses the inclusive range from the start period to the end period.
        If _TTipoLibro <> "ESPECIAL" Then
            ValidarDocto += " AND D.PERIODOLIBRO= @DPeriodoTributarioIni "
        Else
            ValidarDocto += " AND D.PERIODOLIBRO >= @DPeriodoTributarioIni  AND D.PERIODOLIBRO <= @DPeriodoTributarioFin  "
        End If

        If _TTipoOperacion = "COMPRA" Then
            ' For COMPRA with a non-empty _BDSAPB1, the query also requires U_Flex_AnulaDocto =
            ' 'N'.
            ValidarDocto += "AND D.VIGENCIA<>'A'" & IIf(_BDSAPB1 <> "", " and d.U_Flex_AnulaDocto='N'", "")
        Else
            ValidarDocto += "AND COALESCE(D.NUMERO,0)<>0 AND D.VIGENCIA<>'A'"
        End If
        ' With ESPECIAL and a grid selection, rows are limited to the chosen pairs. Row 1 of
        ' ArrSelecGrilla holds the tipodocto and row 2 the correlativo, one column per choice. The
        ' loop uses columns 0 to UBound - 1, so an upper bound of 3 writes "and ( (pair 0) or
        ' (pair 1) or (pair 2))", with placeholders such as @tipodocto0 and @correlativo0. An
        ' upper bound of 0 adds no group.
        If _TTipoLibro = "ESPECIAL" Then
            If BSelecGrilla Then
                i = 0
                Do While i < UBound(ArrSelecGrilla, 2)
                    If i = 0 Then ValidarDocto = ValidarDocto & "and ("
                    ValidarDocto = ValidarDocto & " (d.tipodocto=@tipodocto" & i
                    ValidarDocto = ValidarDocto & " and d.correlativo=@correlativo" & i & ")"
                    i += 1
                    If i <> UBound(ArrSelecGrilla, 2) Then
                        ValidarDocto = ValidarDocto & " or "
                    Else
                        ValidarDocto = ValidarDocto & ")"
                    End If
                Loop
            End If
        End If
        ValidarDocto += " and coalesce(d.numero,0)=0 "
        ' The system name goes into the SQL text after assembly: COMPRA maps to COMPRAS and any
        ' other operation to VENTAS.
        ValidarDocto = Replace(ValidarDocto, "$TTipoOperacion$", IIf(_TTipoOperacion = "COMPRA", "COMPRAS", "VENTAS"))
        OBD.tSql = ValidarDocto
        OBD.AddParameter("@Empresa", _Empresa)
        OBD.AddParameter("@DPeriodoTributarioIni", _DPeriodoTributarioIni)
        OBD.AddParameter("@DPeriodoTributarioFin", _DPeriodoTributarioFin)
        If _TTipoLibro = "ESPECIAL" AndAlso BSelecGrilla Then
            ' Binds exactly the placeholders written above, for columns 0 to UBound - 1, so names
            ' and values stay in step.
            For i = 0 To UBound(ArrSelecGrilla, 2) - 1
                OBD.AddParameter("@tipodocto" & i, ArrSelecGrilla(1, i))
                OBD.AddParameter("@correlativo" & i, ArrSelecGrilla(2, i))
            Next
        End If
        ors = OBD.ExecuteSql

        ' ValidarDocto is reused. Once the query has run, it collects the result text.
        ValidarDocto = ""

        Do While ors.Read()
            tabla = ors("Tipodocto")
            NumeroDocto = ors("Correlativo")
            Ctactecli = ors("ctacte")
            If ValidarDocto = "" Then
                ' Entries are joined with no separator other than the "###" that starts each one.
                ' The NUMERO label shows the Correlativo column, and CTACTE shows ctacte.
                ValidarDocto = ValidarDocto & "### DOCUMENTO: " & tabla & "    NUMERO: " & NumeroDocto & "    CTACTE: " & Ctactecli
            Else
                ValidarDocto = ValidarDocto & "### DOCUMENTO: " & tabla & "    NUMERO: " & NumeroDocto & "    CTACTE: " & Ctactecli
            End If
        Loop
        ors.Close()
        OBD.Close()
        Return ValidarDocto
    End Function
    ''' <summary>
    ''' For each chosen document row, either marks its header in the database named by _BDSAPB1 or
    ''' recalculates it. The filters follow ValidarFoliosCompraSAP, without the final NUMERO = 0
    ''' test and with U_FLEX_CALIMP required to be empty or null. When any of the twenty U_FLEX_ENCV
    ''' columns is not "0", UpdateDoctoSAP_1 only sets the mark; otherwise UpdateDoctoSAP_2 computes
    ''' the amounts. There is no return value, so callers get Nothing.
    ''' </summary>
    Public Shared Function ActualizaDoctosSAP(ByVal strconexion As String, ByVal _Empresa As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String, ByVal _TTipoLibro As String, ByVal _DPeriodoTributarioIni As String, ByVal _DPeriodoTributarioFin As String, ByVal BSelecGrilla As Boolean, ByVal ArrSelecGrilla(,) As String)
        Dim ssql As New StringBuilder
        Dim OBD As New SQL
        Dim ors As SqlDataReader
        Dim NumeroDocto As Integer
        Dim NumeroNumero As Integer
        Dim tabla_enc As String
        Dim tabla As String
        Dim i As Integer

        Dim ValidarDocto As String = ""
        Dim Encontrodocto As Boolean = False
        ssql.Remove(0, ssql.Length)
        OBD.Open(strconexion)
        OBD.ClearParameter()

        _DPeriodoTributarioIni = Replace(_DPeriodoTributarioIni, "-", "")
        _DPeriodoTributarioFin = Replace(_DPeriodoTributarioFin, "-", "")

        ValidarDocto = "SELECT D.TIPODOCTO,D.CORRELATIVO,D.NUMERO,D.U_FLEX_CALIMP,D.U_FLEX_ENCV01,D.U_FLEX_ENCV02,D.U_FLEX_ENCV03,D.U_FLEX_ENCV04,D.U_FLEX_ENCV05,D.U_FLEX_ENCV06,D.U_FLEX_ENCV07,D.U_FLEX_ENCV08,D.U_FLEX_ENCV09,D.U_FLEX_ENCV10,D.U_FLEX_ENCV11,D.U_FLEX_ENCV12,D.U_FLEX_ENCV13,D.U_FLEX_ENCV14,D.U_FLEX_ENCV15,D.U_FLEX_ENCV16,D.U_FLEX_ENCV17,D.U_FLEX_ENCV18,D.U_FLEX_ENCV19,D.U_FLEX_ENCV20,D.docSubtype" & _
        " FROM DOCUMENTO" & _BDSAPB1 & " D, TIPODOCUMENTO TD" & _
        " WHERE D.EMPRESA=@Empresa AND TD.EMPRESA=D.EMPRESA AND TD.TIPODOCTO=D.TIPODOCTO AND TD.SISTEMA='$TTipoOperacion$' "

        If _TTipoLibro <> "ESPECIAL" Then
            ValidarDocto += " AND D.PERIODOLIBRO= @DPeriodoTributarioIni "
        Else
            ValidarDocto += " AND D.PERIODOLIBRO >= @DPeriodoTributarioIni  AND D.PERIODOLIBRO <= @DPeriodoTributarioFin  "
        End If

        ' Headers already marked '1' by UpdateDoctoSAP_1 or UpdateDoctoSAP_2 are skipped on later
        ' runs until UpdateDoctoSAP_1TODO clears the mark.
        ValidarDocto += "AND COALESCE(D.U_FLEX_CALIMP,'')='' "

        If _TTipoOperacion = "COMPRA" Then
            ValidarDocto += "AND D.VIGENCIA<>'A'" & IIf(_BDSAPB1 <> "", " and d.U_Flex_AnulaDocto='N'", "")
        Else
            ValidarDocto += "AND COALESCE(D.NUMERO,0)<>0 AND D.VIGENCIA<>'A'"
        End If
        If _TTipoLibro = "ESPECIAL" Then
            If BSelecGrilla Then
                i = 0
                Do While i < UBound(ArrSelecGrilla, 2)
                    If i = 0 Then ValidarDocto = ValidarDocto & "and ("
                    ValidarDocto = ValidarDocto & " (d.tipodocto=@tipodocto" & i
                    ValidarDocto = ValidarDocto & " and d.correlativo=@correlativo" & i & ")"
                    i += 1
                    If i <> UBound(ArrSelecGrilla, 2) Then
                        ValidarDocto = ValidarDocto & " or "
                    Else
                        ValidarDocto = ValidarDocto & ")"
                    End If
                Loop
            End If
        End If
        ValidarDocto = Replace(ValidarDocto, "$TTipoOperacion$", IIf(_TTipoOperacion = "COMPRA", "COMPRAS", "VENTAS"))
        OBD.tSql = ValidarDocto
        OBD.AddParameter("@Empresa", _Empresa)
        OBD.AddParameter("@DPeriodoTributarioIni", _DPeriodoTributarioIni)
        OBD.AddParameter("@DPeriodoTributarioFin", _DPeriodoTributarioFin)
        If _TTipoLibro = "ESPECIAL" AndAlso BSelecGrilla Then
            For i = 0 To UBound(ArrSelecGrilla, 2) - 1
                OBD.AddParameter("@tipodocto" & i, ArrSelecGrilla(1, i))
                OBD.AddParameter("@correlativo" & i, ArrSelecGrilla(2, i))
            Next
        End If
        ors = OBD.ExecuteSql
        Dim TipoDocSubtype As String
        Dim Flex_Dte As String
        Dim tabla_detalle As String
        Dim tabla_impto As String

        ' The update methods create their own SQL objects and connections, so this reader stays
        ' open while each row is written through a separate connection.
        Do While ors.Read()
            TipoDocSubtype = ""
            tabla = ""
            tabla_enc = ""
            Flex_Dte = ""

            ' The inner loop runs once per row. Encontrodocto is set to True at the end of its
            ' body and reset to False after the loop for the next row.
            Do While Not Encontrodocto
                i = 20
                ssql.Remove(0, ssql.Length)
                OBD.ClearParameter()
                tabla = ors("Tipodocto") : TipoDocSubtype = ors("docsubtype")
                NumeroDocto = ors("Correlativo") : NumeroNumero = ors("Numero")

                ' Maps the document type text to a header table name and a Flex_Dte flag: "Y" for
                ' the electronic types and "N" for the others. A type not listed leaves both
                ' empty.
                Select Case tabla
                    Case "FACTURA ELECTRONICA DE VENTA", "FACTURA EXENTA ELECTRONICA DE VENTA", "N.D. ELECTRONICA DE VENTA", "FACTURA RESERVA ELECTRONICA DE VENTA"
                        Flex_Dte = "Y" : tabla_enc = "OINV"
                    Case "FACTURA DE VENTA", "FACTURA EXENTA DE VENTA", "N.D. DE VENTA", "FACTURA RESERVA DE VENTA", "BOLETA DE VENTA"
                        Flex_Dte = "N" : tabla_enc = "OINV"
                    Case "N.C. ELECTRONICA DE VENTA"
                        Flex_Dte = "Y" : tabla_enc = "ORIN"
                    Case "N.C. DE VENTA"
                        Flex_Dte = "N" : tabla_enc = "ORIN"
                    Case "FACTURA ELECTRONICA DE COMPRA", "N.D. ELECTRONICA DE COMPRA", "FACTURA RESERVA ELECTRONICA DE COMPRA"
                        Flex_Dte = "Y" : tabla_enc = "OPCH"
                    Case "FACTURA DE COMPRA", "N.D. DE COMPRA", "FACTURA RESERVA DE COMPRA"
                        Flex_Dte = "N" : tabla_enc = "OPCH"
                    Case "N.C. ELECTRONICA DE COMPRA"
                        Flex_Dte = "Y" : tabla_enc = "ORPC"
                    Case "N.C. DE COMPRA"
                        Flex_Dte = "N" : tabla_enc = "ORPC"
                    Case "GUIA DE DESPACHO ELECTRONICA DE VENTA"
                        Flex_Dte = "Y" : tabla_enc = "ODLN"
                    Case "GUIA DE DESPACHO DE VENTA"
                        Flex_Dte = "N" : tabla_enc = "ODLN"
                End Select
                Dim i1 As Integer
                For i1 = 1 To 20
                    Dim Columna As String
                    ' Right("0" & i1, 2) pads the number to two digits, giving U_FLEX_ENCV01 to
                    ' U_FLEX_ENCV20.
                    Columna = "U_FLEX_ENCV" & Right("0" & i1, 2)
                    ' The column value is compared with the text "0" through late binding, so a
                    ' numeric column holding 0 counts as equal.
                    If ors(Columna) <> "0" Then
                        UpdateDoctoSAP_1(strconexion, tabla, TipoDocSubtype, NumeroDocto, Flex_Dte, tabla_enc, _BDSAPB1, _TTipoOperacion)
                        Encontrodocto = True
                        ' Setting i1 to 21 ends the For after the first nonzero column, so
                        ' UpdateDoctoSAP_1 runs at most once per row.
                        i1 = 21
                    End If
                Next
                ' Once the For is over, i1 is always above 20: 21 when the loop runs to the end
                ' and 22 after the early stop. The choice therefore rests on Encontrodocto alone.
                If Encontrodocto = False And i1 > 20 Then
                    Select Case tabla
                        Case "FACTURA ELECTRONICA DE VENTA", "FACTURA EXENTA ELECTRONICA DE VENTA", "N.D. ELECTRONICA DE VENTA", "FACTURA DE VENTA", "FACTURA EXENTA DE VENTA", "N.D. DE VENTA", "FACTURA RESERVA ELECTRONICA DE VENTA", "FACTURA RESERVA DE VENTA", "BOLETA DE VENTA"
                            tabla_detalle = "inv1" : tabla_impto = "inv4"
                        Case "N.C. ELECTRONICA DE VENTA", "N.C. DE VENTA"
                            tabla_detalle = "RIN1" : tabla_impto = "RIN4"
                        Case "FACTURA ELECTRONICA DE COMPRA", "N.D. ELECTRONICA DE COMPRA", "FACTURA DE COMPRA", "N.D. DE COMPRA", "FACTURA RESERVA ELECTRONICA DE COMPRA", "FACTURA RESERVA DE COMPRA"
                            tabla_detalle = "PCH1" : tabla_impto = "PCH4"
                        Case "N.C. ELECTRONICA DE COMPRA", "N.C. DE COMPRA"
                            tabla_detalle = "RPC1" : tabla_impto = "RPC4"
                        Case "GUIA DE DESPACHO ELECTRONICA DE VENTA", "GUIA DE DESPACHO DE VENTA"
                            tabla_detalle = "DLN1" : tabla_impto = "DLN4"

                    End Select
                    ' UpdateDoctoSAP_2 gets the header table from the first Select and the detail
                    ' and tax table names from the second.
                    UpdateDoctoSAP_2(strconexion, tabla, TipoDocSubtype, NumeroDocto, Flex_Dte, tabla_enc, _BDSAPB1, tabla_detalle, tabla_impto, _Empresa, _TTipoOperacion)
                End If
                Encontrodocto = True
            Loop
            Encontrodocto = False

        Loop
        ors.Close()
        OBD.Close()
    End Function

    ''' <summary>
    ''' Recalculates every chosen document, whether or not it is marked. The selection drops the
    ''' U_FLEX_CALIMP filter and, for COMPRA, the U_Flex_AnulaDocto test; for other operations it
    ''' leaves out rows whose tipodoctodte starts with 033, 034, 056 or 061. For each row,
    ''' UpdateDoctoSAP_1TODO first clears the mark and all twenty columns when any U_FLEX_ENCV
    ''' column is not "0". UpdateDoctoSAP_2 then always writes fresh values and sets the mark again.
    ''' Clearing must come first, or it would wipe the new values. Returns Nothing.
    ''' </summary>
    Public Shared Function ActualizaDoctosSAPTODO(ByVal strconexion As String, ByVal _Empresa As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String, ByVal _TTipoLibro As String, ByVal _DPeriodoTributarioIni As String, ByVal _DPeriodoTributarioFin As String, ByVal BSelecGrilla As Boolean, ByVal ArrSelecGrilla(,) As String)
        Dim ssql As New StringBuilder
        Dim OBD As New SQL
        Dim ors As SqlDataReader
        Dim NumeroDocto As Integer
        Dim NumeroNumero As Integer
        Dim tabla_enc As String
        Dim tabla As String
        Dim i As Integer

        Dim ValidarDocto As String = ""
        Dim Encontrodocto As Boolean = False
        ssql.Remove(0, ssql.Length)
        OBD.Open(strconexion)
        OBD.ClearParameter()

        _DPeriodoTributarioIni = Replace(_DPeriodoTributarioIni, "-", "")
        _DPeriodoTributarioFin = Replace(_DPeriodoTributarioFin, "-", "")
        ValidarDocto = "SELECT D.TIPODOCTO,D.CORRELATIVO,D.NUMERO,D.U_FLEX_CALIMP,D.U_FLEX_ENCV01,D.U_FLEX_ENCV02,D.U_FLEX_ENCV03,D.U_FLEX_ENCV04,D.U_FLEX_ENCV05,D.U_FLEX_ENCV06,D.U_FLEX_ENCV07,D.U_FLEX_ENCV08,D.U_FLEX_ENCV09,D.U_FLEX_ENCV10,D.U_FLEX_ENCV11,D.U_FLEX_ENCV12,D.U_FLEX_ENCV13,D.U_FLEX_ENCV14,D.U_FLEX_ENCV15,D.U_FLEX_ENCV16,D.U_FLEX_ENCV17,D.U_FLEX_ENCV18,D.U_FLEX_ENCV19,D.U_FLEX_ENCV20,D.docSubtype" & _
        " FROM DOCUMENTO" & _BDSAPB1 & " D, TIPODOCUMENTO TD" & _
        " WHERE D.EMPRESA=@Empresa AND TD.EMPRESA=D.EMPRESA AND TD.TIPODOCTO=D.TIPODOCTO AND TD.SISTEMA='$TTipoOperacion$' "

        If _TTipoLibro <> "ESPECIAL" Then
            ValidarDocto += " AND D.PERIODOLIBRO= @DPeriodoTributarioIni "
        Else
            ValidarDocto += " AND D.PERIODOLIBRO >= @DPeriodoTributarioIni  AND D.PERIODOLIBRO <= @DPeriodoTributarioFin  "
        End If

        If _TTipoOperacion = "COMPRA" Then
            ValidarDocto += "AND D.VIGENCIA<>'A'"
        Else
            ValidarDocto += "AND COALESCE(D.NUMERO,0)<>0 AND D.VIGENCIA<>'A'"
            ' left(tipodoctodte, 3) compares the first three characters with the listed codes.
            ValidarDocto += " AND  left(tipodoctodte,3) not in ('033', '034', '056', '061')  "
        End If
        If _TTipoLibro = "ESPECIAL" Then
            If BSelecGrilla Then
                i = 0
                Do While i < UBound(ArrSelecGrilla, 2)
                    If i = 0 Then ValidarDocto = ValidarDocto & "and ("
                    ValidarDocto = ValidarDocto & " (d.tipodocto=@tipodocto" & i
                    ValidarDocto = ValidarDocto & " and d.correlativo=@correlativo" & i & ")"
                    i += 1
                    If i <> UBound(ArrSelecGrilla, 2) Then
                        ValidarDocto = ValidarDocto & " or "
                    Else
                        ValidarDocto = ValidarDocto & ")"
                    End If
                Loop
            End If
        End If
        ValidarDocto = Replace(ValidarDocto, "$TTipoOperacion$", IIf(_TTipoOperacion = "COMPRA", "COMPRAS", "VENTAS"))
        OBD.tSql = ValidarDocto
        OBD.AddParameter("@Empresa", _Empresa)
        OBD.AddParameter("@DPeriodoTributarioIni", _DPeriodoTributarioIni)
        OBD.AddParameter("@DPeriodoTributarioFin", _DPeriodoTributarioFin)
        If _TTipoLibro = "ESPECIAL" AndAlso BSelecGrilla Then
            For i = 0 To UBound(ArrSelecGrilla, 2) - 1
                OBD.AddParameter("@tipodocto" & i, ArrSelecGrilla(1, i))
                OBD.AddParameter("@correlativo" & i, ArrSelecGrilla(2, i))
            Next
        End If
        ors = OBD.ExecuteSql
        Dim TipoDocSubtype As String
        Dim Flex_Dte As String
        Dim tabla_detalle As String
        Dim tabla_impto As String

        Do While ors.Read()
            TipoDocSubtype = ""
            tabla = ""
            tabla_enc = ""
            Flex_Dte = ""

            ssql.Remove(0, ssql.Length)
            OBD.ClearParameter()
            tabla = ors("Tipodocto") : TipoDocSubtype = ors("docsubtype")
            NumeroDocto = ors("Correlativo") : NumeroNumero = ors("Numero")

            Select Case tabla
                Case "FACTURA ELECTRONICA DE VENTA", "FACTURA EXENTA ELECTRONICA DE VENTA", "N.D. ELECTRONICA DE VENTA", "FACTURA RESERVA ELECTRONICA DE VENTA"
                    Flex_Dte = "Y" : tabla_enc = "Oinv"
                Case "FACTURA DE VENTA", "FACTURA EXENTA DE VENTA", "N.D. DE VENTA", "FACTURA RESERVA DE VENTA", "BOLETA DE VENTA"
                    Flex_Dte = "N" : tabla_enc = "Oinv"
                Case "N.C. ELECTRONICA DE VENTA"
                    Flex_Dte = "Y" : tabla_enc = "ORIN"
                Case "N.C. DE VENTA"
                    Flex_Dte = "N" : tabla_enc = "ORIN"
                Case "FACTURA ELECTRONICA DE COMPRA", "N.D. ELECTRONICA DE COMPRA", "FACTURA RESERVA ELECTRONICA DE COMPRA"
                    Flex_Dte = "Y" : tabla_enc = "OPCH"
                Case "FACTURA DE COMPRA", "N.D. DE COMPRA", "FACTURA RESERVA DE COMPRA"
                    Flex_Dte = "N" : tabla_enc = "OPCH"
                Case "N.C. ELECTRONICA DE COMPRA"
                    Flex_Dte = "Y" : tabla_enc = "ORPC"
                Case "N.C. DE COMPRA"
                    Flex_Dte = "N" : tabla_enc = "ORPC"
                Case "GUIA DE DESPACHO ELECTRONICA DE VENTA"
                    Flex_Dte = "Y" : tabla_enc = "ODLN"
                Case "GUIA DE DESPACHO DE VENTA"
                    Flex_Dte = "N" : tabla_enc = "ODLN"
            End Select
            Dim i1 As Integer
            For i1 = 1 To 20
                Dim Columna As String
                Columna = "U_FLEX_ENCV" & Right("0" & i1, 2)
                If ors(Columna) <> "0" Then
                    UpdateDoctoSAP_1TODO(strconexion, tabla, TipoDocSubtype, NumeroDocto, Flex_Dte, tabla_enc, _BDSAPB1, _TTipoOperacion)
                    ' Stops after the first nonzero column, so the clearing update runs once per
                    ' row.
                    i1 = 21
                End If
            Next
            Select Case tabla
                Case "FACTURA ELECTRONICA DE VENTA", "FACTURA EXENTA ELECTRONICA DE VENTA", "N.D. ELECTRONICA DE VENTA", "FACTURA DE VENTA", "FACTURA EXENTA DE VENTA", "N.D. DE VENTA", "FACTURA RESERVA ELECTRONICA DE VENTA", "FACTURA RESERVA DE VENTA", "BOLETA DE VENTA"
                    tabla_detalle = "inv1" : tabla_impto = "inv4"
                Case "N.C. ELECTRONICA DE VENTA", "N.C. DE VENTA"
                    tabla_detalle = "RIN1" : tabla_impto = "RIN4"
                Case "FACTURA ELECTRONICA DE COMPRA", "N.D. ELECTRONICA DE COMPRA", "FACTURA DE COMPRA", "N.D. DE COMPRA", "FACTURA RESERVA ELECTRONICA DE COMPRA", "FACTURA RESERVA DE COMPRA"
                    tabla_detalle = "PCH1" : tabla_impto = "PCH4"
                Case "N.C. ELECTRONICA DE COMPRA", "N.C. DE COMPRA"
                    tabla_detalle = "RPC1" : tabla_impto = "RPC4"
                Case "GUIA DE DESPACHO ELECTRONICA DE VENTA", "GUIA DE DESPACHO DE VENTA"
                    tabla_detalle = "DLN1" : tabla_impto = "DLN4"

            End Select
            ' Runs for every row, after the optional clearing above.
            UpdateDoctoSAP_2(strconexion, tabla, TipoDocSubtype, NumeroDocto, Flex_Dte, tabla_enc, _BDSAPB1, tabla_detalle, tabla_impto, _Empresa, _TTipoOperacion)

        Loop
        ors.Close()
        OBD.Close()
    End Function

    ''' <summary>
    ''' Marks one header row as processed by setting U_FLEX_CALIMP to '1' in _BDSAPB1.dbo.tabla. The
    ''' row is matched on docSubtype and docnum, and its U_Flex_Dte (with null read as 'N') must
    ''' equal Flex_Dte. The method opens and closes its own connection and returns Nothing.
    ''' </summary>
    Private Shared Function UpdateDoctoSAP_1(ByVal strconexion As String, ByVal Tipodocto As String, ByVal docSubtype As String, ByVal docnum As String, ByVal Flex_Dte As String, ByVal tabla As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String)
        Dim OBD As New SQL
        Dim ssqlupdate As String
        Dim BRES As SqlDataReader
        ' coalesce lets headers with a null U_Flex_Dte match the Flex_Dte "N" of the
        ' non-electronic types.
        ssqlupdate = "Update $tabla$ set U_FLEX_CALIMP='1' where docSubtype=@docSubtype and docnum=@docnum and coalesce(U_Flex_Dte,'N')=@U_Flex_Dte"
        ' Database and table names cannot be bound as parameters, so they are written into the
        ' text as a three-part name: database.dbo.table.
        ssqlupdate = Replace(ssqlupdate, "$tabla$", _BDSAPB1 & ".dbo." & tabla)

        OBD.ClearParameter()
        OBD.Open(strconexion)
        OBD.tSql = ssqlupdate
        OBD.AddParameter("@docSubtype", docSubtype)
        OBD.AddParameter("@docnum", docnum)
        OBD.AddParameter("@U_Flex_Dte", Flex_Dte)
        BRES = OBD.ExecuteSql
        BRES.Close()
        OBD.Close()
    End Function

    ''' <summary>
    ''' Clears the mark and amounts of one header. U_FLEX_CALIMP becomes '' and U_FLEX_ENCV01 to
    ''' U_FLEX_ENCV20 become 0, using the same row match as UpdateDoctoSAP_1. Afterwards the header
    ''' passes the empty-CALIMP filter of ActualizaDoctosSAP again. The U_FLEX_ENCP columns are left
    ''' as they were.
    ''' </summary>
    Private Shared Function UpdateDoctoSAP_1TODO(ByVal strconexion As String, ByVal Tipodocto As String, ByVal docSubtype As String, ByVal docnum As String, ByVal Flex_Dte As String, ByVal tabla As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String)
        Dim OBD As New SQL
        Dim ssqlupdate As String
        Dim BRES As SqlDataReader
        ssqlupdate = "Update $tabla$ set U_FLEX_CALIMP='',U_FLEX_ENCV01=0,U_FLEX_ENCV02=0,U_FLEX_ENCV03=0 ,U_FLEX_ENCV04=0,U_FLEX_ENCV05=0,U_FLEX_ENCV06=0,U_FLEX_ENCV07=0,U_FLEX_ENCV08=0,U_FLEX_ENCV09=0,U_FLEX_ENCV10=0,U_FLEX_ENCV11=0,U_FLEX_ENCV12=0,U_FLEX_ENCV13=0,U_FLEX_ENCV14=0,U_FLEX_ENCV15=0,U_FLEX_ENCV16=0,U_FLEX_ENCV17=0,U_FLEX_ENCV18=0,U_FLEX_ENCV19=0,U_FLEX_ENCV20=0 " & " where docSubtype=@docSubtype and docnum=@docnum and coalesce(U_Flex_Dte,'N')=@U_Flex_Dte"
        ssqlupdate = Replace(ssqlupdate, "$tabla$", _BDSAPB1 & ".dbo." & tabla)

        OBD.ClearParameter()
        OBD.Open(strconexion)
        OBD.tSql = ssqlupdate
        OBD.AddParameter("@docSubtype", docSubtype)
        OBD.AddParameter("@docnum", docnum)
        OBD.AddParameter("@U_Flex_Dte", Flex_Dte)
        BRES = OBD.ExecuteSql
        BRES.Close()
        OBD.Close()
    End Function

    ''' <summary>
    ''' Computes amounts and rates for one document and writes them to its header. The steps are:
    ''' sum the detail lines per tax code; read the book configuration from gen_tabcod, where texto1
    ''' names a target column and texto3 a tax code; match detail groups to configuration rows; read
    ''' the header totals and tax lines and add each taxsum to the row with the same code; set the
    ''' named totals; and write one UPDATE that sets the mark and every configured column. The
    ''' arrays use slots 1 to 20.
    ''' </summary>
    Private Shared Function UpdateDoctoSAP_2(ByVal strconexion As String, ByVal Tipodocto As String, ByVal docSubtype As String, ByVal docnum As String, ByVal Flex_Dte As String, ByVal tabla_enc As String, ByVal _BDSAPB1 As String, ByVal tabla_detalle As String, ByVal tabla_impto As String, ByVal _Empresa As String, ByVal _TTipoOperacion As String)
        Dim OBD As New SQL
        Dim ssqlupdate As String
        Dim TblTaxCode_enc() As String
        Dim TblVatSum_enc() As String
        Dim TblVatPrcnt_enc() As String
        Dim TblLineTotal_enc() As String
        Dim TblStaCode_TD() As String
        Dim TblName_TD() As String
        Dim TblValue_TD() As String
        Dim TblValue2_TD() As String
        Dim TblinteLineTotal_TD() As String
        Dim TblintePriceAfVAT_TD() As String
        Dim TablaAux As String
        OBD.Open(strconexion)
        Dim ssql As String
        Dim BRes1 As SqlDataReader
        Dim i As Integer
        ' Groups the detail lines by TaxCode, DocEntry, DocNum, Currency and vatPrcnt, giving one
        ' row per tax code and rate with summed LineTotal, PriceAfVAT, VatSum and GTotal. The
        ' header is matched as in UpdateDoctoSAP_1.
        ssql = "select d.DocEntry,d.DocNum,dd.Currency,sum(dd.LineTotal) LineTotal,dd.vatPrcnt,sum(dd.PriceAfVAT) PriceAfVAT,sum(dd.VatSum) VatSum,dd.TaxCode,sum(dd.GTotal) GTotal" & _
              " from $tabla_enc$ d, $tabla_detalle$ dd" & _
              " where d.docSubtype=@docSubtype and d.docnum=@docnum and coalesce(d.U_Flex_Dte,'N')=@U_Flex_Dte and dd.DocEntry=d.DocEntry "
        ' An ObjType condition is added for each of the five header table names listed. Any other
        ' name adds none.
        Select Case tabla_enc
            Case "OINV"
                ssql += " and d.ObjType=13"
            Case "ORIN"
                ssql += " and d.ObjType=14"
            Case "OPCH"
                ssql += " and d.ObjType=18"
            Case "ORPC"
                ssql += " and d.ObjType=19"
            Case "ODLN"
                ssql += " and d.ObjType=15"
        End Select
        ssql += " group by dd.TaxCode,d.DocEntry,d.DocNum,dd.Currency,dd.vatPrcnt"

        ssql = Replace(ssql, "$tabla_enc$", _BDSAPB1 & ".dbo." & tabla_enc)
        ssql = Replace(ssql, "$tabla_detalle$", _BDSAPB1 & ".dbo." & tabla_detalle)
        OBD.ClearParameter()
        OBD.tSql = ssql
        OBD.AddParameter("@docSubtype", docSubtype)
        OBD.AddParameter("@docnum", docnum)
        OBD.AddParameter("@U_Flex_Dte", Flex_Dte)
        BRes1 = OBD.ExecuteSql
        ' ReDim Preserve on an array that is still Nothing creates it with slots 0 to 20. Reading
        ' starts at slot 1, so slot 0 stays unused and twenty groups fit; a twenty-first row
        ' raises IndexOutOfRangeException.
        ReDim Preserve TblTaxCode_enc(20)
        ReDim Preserve TblVatSum_enc(20)
        ReDim Preserve TblVatPrcnt_enc(20)
        ReDim Preserve TblLineTotal_enc(20)

        i = 1
        Do While BRes1.Read
            TblTaxCode_enc(i) = BRes1("TaxCode")
            TblVatSum_enc(i) = BRes1("VatSum")
            TblVatPrcnt_enc(i) = BRes1("vatPrcnt")
            ' TblLineTotal_enc receives the gross total GTotal, not LineTotal, and the MONTO
            ' EXENTO match below reads it.
            TblLineTotal_enc(i) = BRes1("GTotal")
            i = i + 1
        Loop
        BRes1.Close()

        ' Rows with an empty texto1 have no target column and are left out. A null texto3 becomes
        ' '', and the matching below treats '' as no tax code.
        ssql = "select codigo,valor1,texto1,coalesce(texto3,'') texto3 from gen_tabcod where empresa=@Empresa and texto1<>'' "
        ' For COMPRA every row of the purchase book type is taken; otherwise only the six named
        ' codes of the sales book are taken. Both are ordered by valor1, which fixes the slot
        ' order and therefore the order of the SET items in the final UPDATE.
        If _TTipoOperacion = "COMPRA" Then
            ssql += " and tipo='facelec_librocompras'  order by valor1 "
        Else
            ssql += " and tipo='facelec_libroventas' and codigo in ('MONTO AFECTO','MONTO NETO','RECARGO','DESCUENTO','MONTO IVA','MONTO EXENTO') order by valor1 "
        End If

        OBD.ClearParameter()
        OBD.tSql = ssql
        OBD.AddParameter("@Empresa", _Empresa)
        BRes1 = OBD.ExecuteSql
        ReDim Preserve TblName_TD(20)
        ReDim Preserve TblValue_TD(20)
        ReDim Preserve TblValue2_TD(20)
        ReDim Preserve TblinteLineTotal_TD(20)

        ReDim Preserve TblintePriceAfVAT_TD(20)
        ReDim Preserve TblStaCode_TD(20)
        i = 1
        Do While BRes1.Read
            TblName_TD(i) = BRes1("codigo")
            TblValue_TD(i) = BRes1("valor1")
            TblValue2_TD(i) = BRes1("texto1")
            TblStaCode_TD(i) = BRes1("texto3")
            ' Amount slots start at "0". They are Strings, so later arithmetic converts them to
            ' numbers.
            TblinteLineTotal_TD(i) = 0
            TblintePriceAfVAT_TD(i) = 0
            i = i + 1
        Loop
        BRes1.Close()
        Dim j As Integer
        Dim PriceAfVAT As Integer

        'Ahora sumamos y estimamos las lineas segun el tipo de codigo
        j = 1
        i = 1
        Do While i <= 20
            j = 1
            Do While j <= 20
                ' In Visual Basic a Nothing string equals "", so the <> "" test also skips the
                ' unfilled slots of both tables. Only the first config row whose texto3 equals the
                ' tax code is used, and setting j to 21 ends the search.
                If TblTaxCode_enc(i) = TblStaCode_TD(j) And TblStaCode_TD(j) <> "" Then
                    If TblName_TD(j) = "MONTO EXENTO" Then
                        TblinteLineTotal_TD(j) = 0
                        ' CInt rounds the group's gross total to a whole number, with halves going
                        ' to the even neighbour. Only the local PriceAfVAT keeps this value for
                        ' later use, because the slot it is stored in is reset before the tax
                        ' lines are read. When several groups match a MONTO EXENTO row, the last
                        ' match wins; with no match, PriceAfVAT stays 0.
                        PriceAfVAT = CInt(TblLineTotal_enc(i))
                        TblintePriceAfVAT_TD(j) = PriceAfVAT
                    Else
                        ' These two names get no values here. Their amounts come from the tax-line
                        ' pass below.
                        If TblName_TD(j) = "MONTO IVA" Or TblName_TD(j) = "IVA RECUPERABLE" Then

                        Else
                            ' The rate stored in TblinteLineTotal_TD survives to the final UPDATE
                            ' unless a tax line or the DESCUENTO case replaces it. The VAT sum
                            ' stored next is cleared before the tax-line pass.
                            TblinteLineTotal_TD(j) = TblVatPrcnt_enc(i)
                            TblintePriceAfVAT_TD(j) = TblVatSum_enc(i)
                        End If
                    End If
                    j = 21
                End If
                j += 1
            Loop
            i += 1
        Loop

        Dim TblinteDiscPrcnt As String
        Dim TblinteDiscSum As String
        Dim TblinteVatSum As String
        Dim TblinteDocTotal As String
        Dim TblinteTaxsum As String
        Dim Encontro As Boolean

        'y con esto cargamos el Monto en los detalles del Documento con el @$
        Dim tablaDetalle(20, 1) As String
        ' Returns one row per tax line, joined to its header, so the header columns repeat on
        ' every row. Encontro makes sure they are read only once.
        ssql = "select  E.DocTotal,E.DiscPrcnt,E.DiscSum,E.vatsum,I.staCode,I.taxRate,I.taxsum,I.basesum " & _
        " from $tabla_impto$ I,$tabla_enc$ E where E.Docnum=@docnum and I.Docentry=E.DocEntry and E.DocSubType=@docSubtype"
        Select Case tabla_enc
            Case "OINV"
                ssql = ssql & " and E.ObjType=13"
            Case "ORIN"
                ssql = ssql & " and E.ObjType=14"
            Case "OPCH"
                ssql = ssql & " and E.ObjType=18"
            Case "ORPC"
                ssql = ssql & " and E.ObjType=19"
            Case "ODLN"
                ssql = ssql & " and E.ObjType=15"
        End Select
        ssql = Replace(ssql, "$tabla_enc$", _BDSAPB1 & ".dbo." & tabla_enc)
        ssql = Replace(ssql, "$tabla_impto$", _BDSAPB1 & ".dbo." & tabla_impto)
        OBD.ClearParameter()
        OBD.tSql = ssql
        OBD.AddParameter("@docnum", docnum)
        OBD.AddParameter("@docSubtype", docSubtype)
        BRes1 = OBD.ExecuteSql
        Encontro = False
        i = 1
        ' All amount slots go back to 0 so the tax-line sums start clean. Rates already stored are
        ' kept.
        Do While i <= UBound(TblintePriceAfVAT_TD)
            TblintePriceAfVAT_TD(i) = 0
            i += 1
        Loop
        i = 1
        ' If the document has no tax lines, the loop body never runs and the header total
        ' variables stay Nothing.
        Do While BRes1.Read()
            If Not Encontro Then

                TblinteDocTotal = BRes1("DocTotal")
                TblinteDiscPrcnt = BRes1("DiscPrcnt")
                TblinteDiscSum = BRes1("DiscSum")
                TblinteTaxsum = BRes1("baseSum") ' Inafecto
                TblinteVatSum = BRes1("vatSum")
                Encontro = True
            End If

            i = 1
            ' The first configuration slot whose texto3 equals the tax line's staCode takes the
            ' line's taxRate as its rate and adds its taxsum. Setting i past UBound ends the scan,
            ' so each tax line feeds one slot only.
            Do While i <= UBound(TblStaCode_TD)
                If TblStaCode_TD(i) = BRes1("staCode") Then
                    TblinteLineTotal_TD(i) = BRes1("taxRate")
                    ' The slot is a String and taxsum is a number, so + adds them as numbers and
                    ' the sum is stored back as text. "0" plus 190 gives "190", and a second line
                    ' with the same code and taxsum 10 then gives "200".
                    TblintePriceAfVAT_TD(i) = TblintePriceAfVAT_TD(i) + BRes1("taxsum")
                    i = UBound(TblStaCode_TD) + 1
                End If
                i += 1
            Loop
        Loop
        'Ahora con las observaciones, las que hay que validar

        'Me traslado a traer todos las Tabla del Detalle_D y pescar su @$
        For i = 1 To UBound(TblValue2_TD)
            'Validamos campo por campo 
            ' Rows not named in this Select, such as MONTO IVA, keep the taxsum summed above.
            Select Case TblName_TD(i)
                Case "MONTO NETO"
                    ' MONTO NETO takes the header DocTotal as it is.
                    TblintePriceAfVAT_TD(i) = TblinteDocTotal
                ' MONTO AFECTO is total minus VAT minus the exempt part. With no discount, total
                ' 1390, vatsum 190 and exempt 200 give 1000. With a discount the exempt part used
                ' is PriceAfVAT less DiscPrcnt percent, so at 10% total 1251, vatsum 171 and exempt
                ' 200 give 1251 - 171 - 180 = 900.
                Case "MONTO AFECTO"
                    ' The DiscPrcnt text is compared with 0 as a number. When PriceAfVAT is 0,
                    ' both branches give DocTotal minus vatsum.
                    If TblinteDiscPrcnt = 0 And PriceAfVAT <> 0 Then
                        TblintePriceAfVAT_TD(i) = CDbl(TblinteDocTotal) - CDbl(TblinteVatSum) - PriceAfVAT
                    Else
                        TblintePriceAfVAT_TD(i) = CDbl(TblinteDocTotal) - CDbl(TblinteVatSum) - PriceAfVAT * (1 - CDbl(TblinteDiscPrcnt) / 100)
                    End If
                Case "DESCUENTO"
                    ' DESCUENTO writes the header discount amount and puts the discount percentage
                    ' in the rate slot, so the percentage also reaches the paired U_FLEX_ENCP
                    ' column.
                    TblintePriceAfVAT_TD(i) = TblinteDiscSum
                    TblinteLineTotal_TD(i) = TblinteDiscPrcnt
                Case "RECARGO"
                    'Recargo de Totales y Detalles
                    TblintePriceAfVAT_TD(i) = "0"
                ' MONTO EXENTO follows the same rule: the exempt total when there is no discount,
                ' and PriceAfVAT less DiscPrcnt percent when there is one.
                Case "MONTO EXENTO"
                    If TblinteDiscPrcnt = 0 And PriceAfVAT <> 0 Then
                        TblintePriceAfVAT_TD(i) = PriceAfVAT
                    Else
                        TblintePriceAfVAT_TD(i) = PriceAfVAT * (1 - CDbl(TblinteDiscPrcnt) / 100)
                    End If
            End Select

        Next
        BRes1.Close()

        ' The mark '1' is what makes ActualizaDoctosSAP skip this header on later runs.
        ssqlupdate = "Update $tabla$ set U_FLEX_CALIMP='1' "
        For i = 1 To UBound(TblValue2_TD)
            ' Only configuration rows whose texto1 contains U_FLEX_ENCV become SET items. Other
            ' rows are computed but not written.
            If TblValue2_TD(i) <> "" And InStr(TblValue2_TD(i), "U_FLEX_ENCV") > 0 Then
                ' Values go into the statement text rather than being bound. The amount passes
                ' through CLng and the rate through CInt, both rounding to whole numbers. With
                ' texto1 "U_FLEX_ENCV03", amount "1000" and rate "12", the text gains
                ' ",U_FLEX_ENCV03=1000,U_FLEX_ENCP03=12".
                ssqlupdate = ssqlupdate & "," & TblValue2_TD(i) & "=" & CLng(TblintePriceAfVAT_TD(i))
                ' Right(..., 2) takes the two-digit suffix, so each amount column U_FLEX_ENCVnn is
                ' paired with the rate column U_FLEX_ENCPnn.
                TablaAux = "U_FLEX_ENCP" & Right(TblValue2_TD(i), 2)
                ssqlupdate = ssqlupdate & "," & TablaAux & "=" & CInt(TblinteLineTotal_TD(i))
            End If
        Next
        ' Uses the same header match as the first query and as UpdateDoctoSAP_1.
        ssqlupdate = ssqlupdate & " where docSubtype=@docSubtype and docnum=@docnum and coalesce(U_Flex_Dte,'N')=@U_Flex_Dte"
        ssqlupdate = Replace(ssqlupdate, "$tabla$", _BDSAPB1 & ".dbo." & tabla_enc)
        OBD.ClearParameter()
        OBD.tSql = ssqlupdate
        OBD.AddParameter("@docSubtype", docSubtype)
        OBD.AddParameter("@docnum", docnum)
        OBD.AddParameter("@U_Flex_Dte", Flex_Dte)
        BRes1 = OBD.ExecuteSql
        BRes1.Close()
        OBD.Close()
    End Function

    ''' <summary>
    ''' Returns the company's FE_TipoProdServ setting from gen_tabcod: True only when texto1 is "S",
    ''' and False when there is no row or the value is null. The function is declared As String, so
    ''' callers receive the Boolean as the text "True" or "False".
    ''' </summary>
    Public Shared Function ValidaTipoProdServ(ByVal strconexion As String, ByVal _Empresa As String) As String
        Dim ssql As New StringBuilder
        Dim Resultado As Boolean = False
        Dim OBD As New SQL
        ssql.Remove(0, ssql.Length)
        OBD.Open(strconexion)
        OBD.ClearParameter()
        ssql.Append("SELECT texto1 ")
        ssql.Append(" FROM gen_tabcod ")
        ssql.Append(" WHERE empresa=@Empresa AND tipo='CONFIG.FE' AND codigo='FE_TipoProdServ'")
        OBD.tSql = ssql.ToString
        OBD.AddParameter("@Empresa", _Empresa)
        Dim ors As SqlDataReader
        ors = OBD.ExecuteSql()

        If ors.Read() Then
            ' Sql2Vb with Boolean turns a null into False and otherwise compares the value with
            ' "S".
            Resultado = Sql2Vb(ors("texto1"), VariantType.Boolean)
        Else
            Resultado = False
        End If

        ors.Close()
        OBD.Close()
        Return Resultado
    End Function
    ''' <summary>
    ''' List item that pairs a whole-number Id with a display name. ToString returns the name, so
    ''' controls that display items through ToString show Nombre.
    ''' </summary>
    Public Class LlenadorCombos
        Private _Id As Integer
        Private _Nombre As String


        ''' <summary>
        ''' The property is typed Object but stores into an Integer, so assigned values are
        ''' converted: "5" stores 5, and text that is not a number raises InvalidCastException.
        ''' </summary>
        Public Property Id() As Object
            Get
                Return _Id
            End Get
            Set(ByVal Value As Object)
                _Id = Value
            End Set
        End Property

        ''' <summary>
        ''' Typed Object over a String field, so an assigned number is stored as its text.
        ''' </summary>
        Public Property Nombre() As Object
            Get
                Return _Nombre
            End Get
            Set(ByVal Value As Object)
                _Nombre = Value
            End Set
        End Property


        Public Sub New(ByVal IId As Integer, ByVal TNombre As String)
            _Id = IId
            _Nombre = TNombre
        End Sub

        Public Overrides Function ToString() As String
            Return _Nombre
        End Function

    End Class
End Class
