' Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1 (port from
' SQLSERVER_PORT, 1433 by default), speaks TDS 7.4 to System.Data.SqlClient and hands every
' statement to PostgreSQL (connection string from SQLSERVER_PG), which does the real work. Each SQL
' Server database is a PostgreSQL schema of its name. Only what LanreVan's calls need is spoken:
' PRELOGIN without encryption, LOGIN7, SQL batches and sp_executesql with their parameters.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Module Program
    ' SQL_Latin1_General_CP1_CI_AS
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Dim PgConexion As String

    Sub Main()
        PgConexion = If(Environment.GetEnvironmentVariable("SQLSERVER_PG"), "Host=127.0.0.1;Username=postgres;Password=postgres;Database=postgres")
        Dim oyente As New TcpListener(IPAddress.Loopback, CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")))
        oyente.Start()
        Console.WriteLine("SQL Server stand-in listening on " & oyente.LocalEndpoint.ToString)
        Do
            Dim cliente = oyente.AcceptTcpClient()
            Dim hilo As New Threading.Thread(Sub() Call New Sesion(cliente).Atender()) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    Class Sesion
        ReadOnly Cliente As TcpClient
        ReadOnly Canal As NetworkStream
        Dim TamanoPaquete As Integer = 4096
        Dim Pg As NpgsqlConnection

        Sub New(ByVal c As TcpClient)
            Cliente = c
            Canal = c.GetStream()
        End Sub

        Sub Atender()
            Try
                Dim tipo As Byte
                Dim datos = Leer(tipo)
                Do While datos IsNot Nothing
                    ' Only PRELOGIN, LOGIN7, SQL batch, RPC and attention packets are answered.
                    ' Any other type, such as the transaction manager requests that SQL Server
                    ' answers, gets no reply, and the client waits.
                    Select Case tipo
                        Case &H12 : Enviar(PreLogin())
                        Case &H10 : Enviar(Login(datos))
                        Case &H1 : Enviar(Lote(datos))
                        Case &H3 : Enviar(Rpc(datos))
                        Case &H6 : Enviar(Done(&HFD, &H20, 0))
                    End Select
                    datos = Leer(tipo)
                Loop
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            Finally
                If Pg IsNot Nothing Then Pg.Dispose()
                Cliente.Close()
            End Try
        End Sub

        ' A message is one or more packets; the last has the EOM bit in its status.
        Function Leer(ByRef tipo As Byte) As Byte()
            Dim mensaje As New MemoryStream
            Do
                Dim cabecera = LeerExacto(8)
                If cabecera Is Nothing Then Return Nothing
                tipo = cabecera(0)
                mensaje.Write(LeerExacto(cabecera(2) * 256 + cabecera(3) - 8))
                If (cabecera(1) And 1) = 1 Then Return mensaje.ToArray
            Loop
        End Function

        Function LeerExacto(ByVal n As Integer) As Byte()
            Dim b(n - 1) As Byte
            Dim leido = 0
            Do While leido < n
                Dim r = Canal.Read(b, leido, n - leido)
                If r = 0 Then Return Nothing
                leido += r
            Loop
            Return b
        End Function

        Sub Enviar(ByVal datos As Byte())
            Dim pos = 0, id As Byte = 1
            Do
                Dim n = Math.Min(TamanoPaquete - 8, datos.Length - pos)
                Dim ultimo = pos + n = datos.Length
                Canal.Write({4, CByte(If(ultimo, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, id, 0})
                Canal.Write(datos, pos, n)
                pos += n : id = CByte((id + 1) And 255)
                If ultimo Then Exit Do
            Loop
        End Sub

        Function PreLogin() As Byte()
            ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, then the terminator.
            Return {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                    16, 0, 0, 0, 0, 0, 2, 0, 0}
        End Function

        Function Login(ByVal d As Byte()) As Byte()
            ' Any login name and password are accepted, unlike SQL Server, which checks them. A
            ' database that does not exist still logs in, because PostgreSQL accepts a missing
            ' schema in the search path, whereas SQL Server refuses the login.
            TamanoPaquete = BitConverter.ToInt32(d, 8)
            Dim base = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2).ToLowerInvariant
            Pg = New NpgsqlConnection(PgConexion & ";Search Path=" & base & ",public")
            Pg.Open()
            Dim w As New Escritor
            Dim nombre = "SQL Server stand-in"
            w.Token(&HAD, 10 + nombre.Length * 2)
            w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4}) : w.BVarChar(nombre) : w.Write(New Byte() {16, 0, 0, 0})
            CambioEntorno(w, 1, base, "master")
            w.Token(&HE3, 8) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
            CambioEntorno(w, 4, CStr(TamanoPaquete), CStr(TamanoPaquete))
            w.Write(Done(&HFD, 0, 0))
            Return w.Bytes
        End Function

        Sub CambioEntorno(ByVal w As Escritor, ByVal tipo As Byte, ByVal nuevo As String, ByVal viejo As String)
            w.Token(&HE3, 3 + (nuevo.Length + viejo.Length) * 2)
            w.Write(tipo) : w.BVarChar(nuevo) : w.BVarChar(viejo)
        End Sub

        Function Lote(ByVal d As Byte()) As Byte()
            Dim inicio = BitConverter.ToInt32(d, 0)
            Return Ejecutar(Encoding.Unicode.GetString(d, inicio, d.Length - inicio), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), &HFD)
        End Function

        ' sp_executesql: the statement, the declarations (not needed here), then the parameters.
        Function Rpc(ByVal d As Byte()) As Byte()
            Dim r As New BinaryReader(New MemoryStream(d))
            r.ReadBytes(r.ReadInt32() - 4)
            ' Whatever procedure the RPC names, by name or by number, it is run as sp_executesql,
            ' whereas SQL Server runs the procedure named.
            Dim largo = r.ReadUInt16()
            If largo = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(largo * 2)
            r.ReadUInt16()
            Dim sentencia As String = Nothing
            Dim valores As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim n = 0
            Do While r.BaseStream.Position < d.Length
                Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
                r.ReadByte()
                Dim valor = LeerValor(r)
                ' The declarations, which are the second parameter, are skipped, so declared types
                ' are never checked as SQL Server checks them. PostgreSQL infers each type from
                ' the statement instead.
                If n = 0 Then sentencia = valor Else If n > 1 Then valores(nombre) = valor
                n += 1
            Loop
            Return Ejecutar(sentencia, valores, &HFE)
        End Function

        Function LeerValor(ByVal r As BinaryReader) As Object
            Dim tipo = r.ReadByte()
            Select Case tipo
                Case &HE7, &HEF, &HA7, &HAF
                    Dim maximo = r.ReadUInt16()
                    r.ReadBytes(5)
                    Dim b As Byte()
                    If maximo = &HFFFF Then
                        ' PLP: total length, then chunks until one of length 0.
                        If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                        Dim ms As New MemoryStream
                        Dim trozo = r.ReadInt32()
                        Do While trozo > 0
                            ms.Write(r.ReadBytes(trozo)) : trozo = r.ReadInt32()
                        Loop
                        b = ms.ToArray
                    Else
                        Dim largo = r.ReadUInt16()
                        If largo = &HFFFF Then Return DBNull.Value
                        b = r.ReadBytes(largo)
                    End If
                    Return If(tipo = &HE7 OrElse tipo = &HEF, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
                Case &H63
                    r.ReadInt32() : r.ReadBytes(5)
                    Dim largo = r.ReadInt32()
                    If largo = -1 Then Return DBNull.Value
                    Return Encoding.Unicode.GetString(r.ReadBytes(largo))
                Case &H6A, &H6C
                    r.ReadByte() : r.ReadByte()
                    Dim escala = r.ReadByte()
                    Dim largo = r.ReadByte()
                    If largo = 0 Then Return DBNull.Value
                    Dim signo = r.ReadByte()
                    Dim m(15) As Byte
                    r.ReadBytes(largo - 1).CopyTo(m, 0)
                    Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), signo = 0, escala)
                Case Else
                    ' INTN, BITN, FLTN and DATETIMN: maximum length, then length and value.
                    r.ReadByte()
                    Select Case r.ReadByte()
                        Case 0 : Return DBNull.Value
                        Case 1 : Return r.ReadByte()
                        Case 2 : Return r.ReadInt16()
                        Case 4 : Return If(tipo = &H26, CObj(r.ReadInt32()), r.ReadSingle())
                        Case Else
                            If tipo = &H26 Then Return r.ReadInt64()
                            If tipo = &H6D Then Return r.ReadDouble()
                            Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10 / 3.0)
                    End Select
            End Select
        End Function

        ' The T-SQL that PostgreSQL does not take: Exec, a column alias written as a string, and
        ' owner names. Parameters become positional, matched by name without regard to case.
        Function Ejecutar(ByVal sentencia As String, ByVal valores As Dictionary(Of String, Object), ByVal fin As Byte) As Byte()
            Dim w As New Escritor
            Try
                Dim texto = Regex.Replace(sentencia, "^\s*exec\s+([\w.]+)\s*(.*?)\s*$", "select * from $1($2)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                texto = Regex.Replace(texto, "\)\s*'(\w+)'", ") ""$1""")
                texto = Regex.Replace(texto, "\b(\w+\.)?dbo\.", "$1", RegexOptions.IgnoreCase)
                Dim nombres As New List(Of String)
                texto = Regex.Replace(texto, "@(\w+)", Function(m)
                                                          Dim i = nombres.FindIndex(Function(x) String.Equals(x, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase))
                                                          If i < 0 Then nombres.Add(m.Groups(1).Value) : i = nombres.Count - 1
                                                          Return "$" & (i + 1)
                                                      End Function)
                ' The collation sent to the client is case-insensitive, but comparisons and
                ' sorting happen in PostgreSQL, which compares text case-sensitively by default,
                ' unlike SQL Server under that collation.
                Using cmd As New NpgsqlCommand(texto, Pg)
                    For Each nombre In nombres
                        If Not valores.ContainsKey(nombre) Then Throw New Exception("Must declare the scalar variable ""@" & nombre & """.")
                        cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = ComoTexto(valores(nombre))})
                    Next
                    Using lector = cmd.ExecuteReader()
                        If lector.FieldCount > 0 Then Resultado(w, lector)
                        w.Write(Done(fin, &H10, Math.Max(lector.RecordsAffected, 0)))
                    End Using
                End Using
            Catch ex As Exception
                Dim mensaje = If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message)
                ' Every failure is reported as error 50000, state 1, severity 16, carrying
                ' PostgreSQL's message text, whereas SQL Server sends its own error number and
                ' wording.
                w.Token(&HAA, 14 + mensaje.Length * 2)
                w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                w.Write(CUShort(mensaje.Length)) : w.Write(Encoding.Unicode.GetBytes(mensaje))
                w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(1)
                w.Write(Done(fin, 2, 0))
            End Try
            Return w.Bytes
        End Function

        Function ComoTexto(ByVal v As Object) As Object
            If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
            If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
            If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Return v
        End Function

        ' COLMETADATA with the SQL Server type of each PostgreSQL column, then a ROW token a row.
        Sub Resultado(ByVal w As Escritor, ByVal lector As NpgsqlDataReader)
            Dim filas As New List(Of Object())
            Do While lector.Read()
                Dim fila(lector.FieldCount - 1) As Object
                lector.GetValues(fila)
                filas.Add(fila)
            Loop
            Dim esquema = lector.GetColumnSchema()
            Dim tipos(lector.FieldCount - 1) As Type
            Dim escalas(lector.FieldCount - 1) As Integer
            w.Write(CByte(&H81)) : w.Write(CUShort(lector.FieldCount))
            For i = 0 To lector.FieldCount - 1
                tipos(i) = lector.GetFieldType(i)
                w.Write(0) : w.Write(CUShort(1))
                Select Case Type.GetTypeCode(tipos(i))
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                        w.Write(CByte(&H26)) : w.Write(CByte(Runtime.InteropServices.Marshal.SizeOf(tipos(i))))
                    Case TypeCode.Decimal
                        escalas(i) = If(esquema(i).NumericScale, filas.Select(Function(f) If(TypeOf f(i) Is Decimal, (Decimal.GetBits(f(i))(3) >> 16) And 255, 0)).DefaultIfEmpty(0).Max())
                        w.Write(New Byte() {&H6A, 17, CByte(If(esquema(i).NumericPrecision, 38)), CByte(escalas(i))})
                    Case TypeCode.DateTime
                        w.Write(New Byte() {&H6F, 8})
                    Case TypeCode.Boolean
                        w.Write(New Byte() {&H68, 1})
                    Case TypeCode.Double, TypeCode.Single
                        w.Write(New Byte() {&H6D, 8})
                    Case Else
                        ' Every column type not listed above goes out as nvarchar(8000) of its
                        ' text form. SQL Server would instead describe the column by its own type.
                        tipos(i) = GetType(String)
                        w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                End Select
                w.BVarChar(lector.GetName(i))
            Next
            For Each fila In filas
                w.Write(CByte(&HD1))
                For i = 0 To fila.Length - 1
                    Dim v = fila(i)
                    Dim nulo = v Is DBNull.Value
                    Select Case Type.GetTypeCode(tipos(i))
                        Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                            w.Write(CByte(If(nulo, 0, Runtime.InteropServices.Marshal.SizeOf(tipos(i)))))
                            If Not nulo Then w.Write(v)
                        Case TypeCode.Decimal
                            w.Write(CByte(If(nulo, 0, 17)))
                            If Not nulo Then
                                Dim m = Decimal.Truncate(Math.Abs(CDec(v)) * CDec(10 ^ escalas(i)))
                                Dim bits = Decimal.GetBits(m)
                                w.Write(CByte(If(CDec(v) < 0, 0, 1))) : w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                            End If
                        Case TypeCode.DateTime
                            w.Write(CByte(If(nulo, 0, 8)))
                            If Not nulo Then
                                Dim f = CDate(v)
                                w.Write(CInt((f.Date - New DateTime(1900, 1, 1)).TotalDays)) : w.Write(CUInt(Math.Round(f.TimeOfDay.TotalMilliseconds * 0.3)))
                            End If
                        Case TypeCode.Boolean
                            w.Write(CByte(If(nulo, 0, 1)))
                            If Not nulo Then w.Write(CBool(v))
                        Case TypeCode.Double, TypeCode.Single
                            w.Write(CByte(If(nulo, 0, 8)))
                            If Not nulo Then w.Write(CDbl(v))
                        Case Else
                            If nulo Then
                                w.Write(CUShort(&HFFFF))
                            Else
                                Dim b = Encoding.Unicode.GetBytes(Convert.ToString(ComoTexto(v)))
                                w.Write(CUShort(b.Length)) : w.Write(b)
                            End If
                    End Select
                Next
            Next
        End Sub

        Function Done(ByVal token As Byte, ByVal estado As UShort, ByVal filas As Long) As Byte()
            Dim w As New Escritor
            w.Write(token) : w.Write(estado) : w.Write(CUShort(0)) : w.Write(filas)
            Return w.Bytes
        End Function
    End Class

    Class Escritor
        Inherits BinaryWriter
        Sub New()
            MyBase.New(New MemoryStream, Encoding.Unicode)
        End Sub
        Sub Token(ByVal token As Byte, ByVal largo As Integer)
            Write(token) : Write(CUShort(largo))
        End Sub
        Sub BVarChar(ByVal s As String)
            Write(CByte(s.Length)) : Write(Encoding.Unicode.GetBytes(s))
        End Sub
        Function Bytes() As Byte()
            Flush()
            Return CType(BaseStream, MemoryStream).ToArray
        End Function
    End Class
End Module
