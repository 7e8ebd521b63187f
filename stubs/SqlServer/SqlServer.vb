' Stand-in for Microsoft SQL Server, which can't be had here: a small TDS server on 127.0.0.1
' that the programs' own System.Data.SqlClient talks to. Each database is a SQLite file (its data
' file) beside a log file; tables and queries are handed to SQLite (Microsoft.Data.Sqlite). The
' server statements the suite sends (BACKUP, RESTORE, ALTER DATABASE, sp_detach_db, the logical
' file rename batch, CREATE DATABASE, USE) do their work on files and on the catalog.
' Start: SqlServer PORT DATAFOLDER SAPASSWORD [DB=SCRIPT.sql ...] [key=KEYFILE]
Imports System.Globalization
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module SqlServer
    Private strCarpeta As String
    Private strClave As String
    ' Name, data file, log file, data logical name, log logical name.
    Private ReadOnly dicCatalogo As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly bytColacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly datBase As New Date(1900, 1, 1)

    Class ErrorSql
        Inherits Exception
        Public Numero As Integer
        Sub New(ByVal intNumero As Integer, ByVal strMensaje As String)
            MyBase.New(strMensaje)
            Numero = intNumero
        End Sub
    End Class

    Class Sesion
        Public Bd As String = "master"
    End Class

    ''' <summary>Builds the tokens of one answer.</summary>
    Class Tds
        Public ReadOnly ms As New MemoryStream
        Public ReadOnly w As New BinaryWriter(ms)
        Public EnProc As Boolean
        Public Fallo As Boolean
        Public Mensaje As String
        Public Total As Long = -1

        Sub BVar(ByVal s As String)
            w.Write(CByte(s.Length))
            w.Write(Encoding.Unicode.GetBytes(s))
        End Sub

        Sub UsVar(ByVal s As String)
            w.Write(CUShort(s.Length))
            w.Write(Encoding.Unicode.GetBytes(s))
        End Sub

        Sub Token(ByVal bytTipo As Byte, ByVal cuerpo As Action(Of Tds))
            Dim t As New Tds
            cuerpo(t)
            w.Write(bytTipo)
            w.Write(CUShort(t.ms.Length))
            w.Write(t.ms.ToArray())
        End Sub

        Sub Done(ByVal bytTipo As Byte, ByVal intEstado As Integer, ByVal intCmd As Integer, ByVal lngFilas As Long)
            w.Write(bytTipo)
            w.Write(CUShort(intEstado))
            w.Write(CUShort(intCmd))
            w.Write(lngFilas)
        End Sub

        Sub Fin()
            Dim intEstado As Integer = If(Fallo, 2, 0) Or If(Total >= 0, &H10, 0)
            If EnProc Then
                w.Write(CByte(&H79))
                w.Write(0)
                Done(&HFE, intEstado, 0, Math.Max(Total, 0))
            Else
                Done(&HFD, intEstado, 0, Math.Max(Total, 0))
            End If
        End Sub

        Sub ErrorSql(ByVal intNumero As Integer, ByVal strMensaje As String, Optional ByVal bytClase As Byte = 16)
            Token(&HAA, Sub(t)
                            t.w.Write(intNumero)
                            t.w.Write(CByte(1))
                            t.w.Write(bytClase)
                            t.UsVar(strMensaje)
                            t.BVar("SQLSERVER")
                            t.BVar("")
                            t.w.Write(1)
                        End Sub)
            Fallo = True
            Mensaje = strMensaje
        End Sub

        ''' <summary>Column types: I int, D datetime, S nvarchar.</summary>
        Sub Resultado(ByVal nombres As List(Of String), ByVal tipos As List(Of Char), ByVal filas As List(Of Object()))
            w.Write(CByte(&H81))
            w.Write(CUShort(nombres.Count))
            For i As Integer = 0 To nombres.Count - 1
                w.Write(0)
                w.Write(CUShort(1))
                Select Case tipos(i)
                    Case "I"c : w.Write(New Byte() {&H26, 4})
                    Case "D"c : w.Write(New Byte() {&H6F, 8})
                    Case Else
                        w.Write(CByte(&HE7))
                        w.Write(CUShort(8000))
                        w.Write(bytColacion)
                End Select
                BVar(nombres(i))
            Next
            For Each fila As Object() In filas
                w.Write(CByte(&HD1))
                For i As Integer = 0 To fila.Length - 1
                    Dim v As Object = fila(i)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then
                        If tipos(i) = "S"c Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    ElseIf tipos(i) = "I"c Then
                        w.Write(CByte(4))
                        w.Write(Convert.ToInt32(v))
                    ElseIf tipos(i) = "D"c Then
                        Dim d As Date = Date.Parse(CStr(v), CultureInfo.InvariantCulture)
                        w.Write(CByte(8))
                        w.Write((d.Date - datBase).Days)
                        w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    Else
                        Dim b As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                        w.Write(CUShort(b.Length))
                        w.Write(b)
                    End If
                Next
            Next
            Done(If(EnProc, CByte(&HFF), CByte(&HFD)), &H11, &HC1, filas.Count)
        End Sub
    End Class

    Sub Main(ByVal args As String())
        Dim intPuerto As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        strCarpeta = Path.GetFullPath(If(args.Length > 1, args(1), "SqlDatos"))
        strClave = If(args.Length > 2, args(2), "")
        Directory.CreateDirectory(strCarpeta)
        If File.Exists(Catalogo()) Then
            For Each strLinea As String In File.ReadAllLines(Catalogo())
                Dim campos As String() = strLinea.Split(ControlChars.Tab)
                dicCatalogo(campos(0)) = campos
            Next
        End If
        If Not dicCatalogo.ContainsKey("master") Then Lote(New Sesion, "CREATE DATABASE master", Nothing, New Tds)
        For i As Integer = 3 To args.Length - 1
            Dim par As String() = args(i).Split("="c, 2)
            If par(0) = "key" Then
                ' The suite's installer step: server in characters 1-50, sa password in 51-58.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(par(1))))
                File.WriteAllText(par(1), New EncDecMD5().EncryptPassword(("127.0.0.1," & intPuerto).PadRight(50) & strClave.PadRight(8)) & vbCrLf)
                Continue For
            End If
            If Not dicCatalogo.ContainsKey(par(0)) Then Lote(New Sesion, "CREATE DATABASE " & par(0), Nothing, New Tds)
            For Each strParte As String In Regex.Split(File.ReadAllText(par(1)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If strParte.Trim = "" Then Continue For
                Dim t As New Tds
                Lote(New Sesion With {.Bd = par(0)}, strParte, Nothing, t)
                If t.Fallo Then Console.Error.WriteLine(par(1) & ": " & t.Mensaje)
            Next
        Next
        Dim oyente As New TcpListener(IPAddress.Loopback, intPuerto)
        oyente.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & intPuerto)
        Do
            Dim cliente As TcpClient = oyente.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Atender(cliente)) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    Private Function Catalogo() As String
        Return Path.Combine(strCarpeta, "catalog.txt")
    End Function

    Private Sub Guardar_Catalogo()
        Dim lineas As New List(Of String)
        For Each campos As String() In dicCatalogo.Values
            lineas.Add(String.Join(ControlChars.Tab, campos))
        Next
        File.WriteAllLines(Catalogo(), lineas)
    End Sub

    Private Function Buscar(ByVal strBd As String) As String()
        If Not dicCatalogo.ContainsKey(strBd) Then Throw New ErrorSql(911, "Database '" & strBd & "' does not exist. Make sure that the name is entered correctly.")
        Return dicCatalogo(strBd)
    End Function

    ''' <summary>A catalog entry whose files lie in the data folder.</summary>
    Private Function Entrada(ByVal strBd As String, ByVal strLogicoDatos As String, ByVal strLogicoLog As String) As String()
        Return {strBd, Path.Combine(strCarpeta, strBd & ".mdf"), Path.Combine(strCarpeta, strBd & "_log.ldf"), strLogicoDatos, strLogicoLog}
    End Function

    Private Function Ruta(ByVal strRuta As String) As String
        Return strRuta.Replace("\", "/")
    End Function

    Private Function Leer(ByVal ns As Stream, ByVal intLargo As Integer) As Byte()
        Dim b(intLargo - 1) As Byte
        Dim intLeidos As Integer = 0
        While intLeidos < intLargo
            Dim n As Integer = ns.Read(b, intLeidos, intLargo - intLeidos)
            If n = 0 Then Return Nothing
            intLeidos += n
        End While
        Return b
    End Function

    Private Function Leer_Mensaje(ByVal ns As Stream, ByRef bytTipo As Byte) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim h As Byte() = Leer(ns, 8)
            If h Is Nothing Then Return Nothing
            bytTipo = h(0)
            Dim d As Byte() = Leer(ns, h(2) * 256 + h(3) - 8)
            If d Is Nothing Then Return Nothing
            ms.Write(d, 0, d.Length)
            If (h(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Sub Enviar(ByVal ns As Stream, ByVal datos As Byte())
        Dim intPos As Integer = 0
        Dim bytNumero As Byte = 1
        Do
            Dim n As Integer = Math.Min(4088, datos.Length - intPos)
            Dim bytFin As Byte = If(intPos + n >= datos.Length, CByte(1), CByte(0))
            ns.Write(New Byte() {4, bytFin, CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, bytNumero, 0}, 0, 8)
            ns.Write(datos, intPos, n)
            intPos += n
            bytNumero = CByte((bytNumero + 1) Mod 256)
        Loop While intPos < datos.Length
    End Sub

    Private Sub Atender(ByVal cliente As TcpClient)
        Using cliente
            Dim ns As NetworkStream = cliente.GetStream()
            Dim s As New Sesion
            Try
                Do
                    Dim bytTipo As Byte
                    Dim d As Byte() = Leer_Mensaje(ns, bytTipo)
                    If d Is Nothing Then Exit Do
                    Dim t As New Tds
                    Select Case bytTipo
                        Case 18
                            ' PRELOGIN: version, encryption not supported, instance, MARS off.
                            t.w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                  15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case 16
                            If Not Login(d, s, t) Then
                                Enviar(ns, t.ms.ToArray())
                                Exit Do
                            End If
                        Case 1
                            Dim intInicio As Integer = BitConverter.ToInt32(d, 0)
                            Lote(s, Encoding.Unicode.GetString(d, intInicio, d.Length - intInicio), Nothing, t)
                            t.Fin()
                        Case 3
                            t.EnProc = True
                            Rpc(d, s, t)
                            t.Fin()
                        Case 6
                            t.Done(&HFD, &H20, 0, 0)
                    End Select
                    Enviar(ns, t.ms.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function Cadena(ByVal d As Byte(), ByVal intCampo As Integer) As String
        Return Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, intCampo), BitConverter.ToUInt16(d, intCampo + 2) * 2)
    End Function

    ''' <summary>
    ''' Only the sa login is accepted, checked against the password given at start; any other user
    ''' fails with 18456, unlike SQL Server, which also has other SQL and Windows logins.
    ''' </summary>
    Private Function Login(ByVal d As Byte(), ByVal s As Sesion, ByVal t As Tds) As Boolean
        Dim strUsuario As String = Cadena(d, 40)
        Dim bytClave As Byte() = Encoding.Unicode.GetBytes(Cadena(d, 44))
        For i As Integer = 0 To bytClave.Length - 1
            Dim b As Integer = bytClave(i) Xor &HA5
            bytClave(i) = CByte(((b << 4) Or (b >> 4)) And 255)
        Next
        Dim strBd As String = Cadena(d, 68)
        If strBd = "" Then strBd = "master"
        If Not strUsuario.Equals("sa", StringComparison.OrdinalIgnoreCase) OrElse Encoding.Unicode.GetString(bytClave) <> strClave Then
            t.ErrorSql(18456, "Login failed for user '" & strUsuario & "'.", 14)
        ElseIf Not dicCatalogo.ContainsKey(strBd) Then
            t.ErrorSql(4060, "Cannot open database """ & strBd & """ requested by the login. The login failed.", 11)
        Else
            s.Bd = dicCatalogo(strBd)(0)
            t.Token(&HE3, Sub(c)
                              c.w.Write(CByte(1))
                              c.BVar(s.Bd)
                              c.BVar("master")
                          End Sub)
            t.Token(&HE3, Sub(c)
                              c.w.Write(New Byte() {7, 5})
                              c.w.Write(bytColacion)
                              c.w.Write(CByte(0))
                          End Sub)
            t.Token(&HAD, Sub(c)
                              c.w.Write(New Byte() {1, &H74, 0, 0, 4})
                              c.BVar("Microsoft SQL Server")
                              c.w.Write(New Byte() {15, 0, 7, &HD0})
                          End Sub)
            t.Token(&HE3, Sub(c)
                              c.w.Write(CByte(4))
                              c.BVar("4096")
                              c.BVar("4096")
                          End Sub)
        End If
        t.Done(&HFD, If(t.Fallo, 2, 0), 0, 0)
        Return Not t.Fallo
    End Function

    ''' <summary>sp_executesql: the statement, its declarations, then the named values.</summary>
    Private Sub Rpc(ByVal d As Byte(), ByVal s As Sesion, ByVal t As Tds)
        ' The procedure name or id is skipped, never checked, so every RPC is run as
        ' sp_executesql; SQL Server would run whichever procedure the request names.
        Dim p As Integer = BitConverter.ToInt32(d, 0)
        Dim intNombre As Integer = BitConverter.ToUInt16(d, p)
        p += 2 + If(intNombre = &HFFFF, 2, intNombre * 2) + 2
        Dim valores As New List(Of KeyValuePair(Of String, Object))
        While p < d.Length
            Dim strNombre As String = Encoding.Unicode.GetString(d, p + 1, d(p) * 2)
            p += 1 + d(p) * 2 + 1
            Dim bytTipo As Byte = d(p)
            Dim v As Object = DBNull.Value
            ' Only character, integer, bit and datetime values are read; any other parameter type
            ' throws NotSupportedException, where SQL Server accepts every type.
            Select Case bytTipo
                Case &HE7, &HEF
                    Dim intMax As Integer = BitConverter.ToUInt16(d, p + 1)
                    p += 8
                    If intMax = &HFFFF Then
                        Dim lngTotal As Long = BitConverter.ToInt64(d, p)
                        p += 8
                        Dim ms As New MemoryStream
                        If lngTotal <> -1 Then
                            Do
                                Dim n As Integer = BitConverter.ToInt32(d, p)
                                ms.Write(d, p + 4, n)
                                p += 4 + n
                                If n = 0 Then Exit Do
                            Loop
                            v = Encoding.Unicode.GetString(ms.ToArray())
                        End If
                    Else
                        Dim n As Integer = BitConverter.ToUInt16(d, p)
                        If n <> &HFFFF Then v = Encoding.Unicode.GetString(d, p + 2, n)
                        p += 2 + If(n = &HFFFF, 0, n)
                    End If
                Case &H26, &H6F, &H68
                    Dim n As Integer = d(p + 2)
                    If n = 8 AndAlso bytTipo = &H6F Then
                        ' Stored as text that sorts as the dates do.
                        Dim f As Date = datBase.AddDays(BitConverter.ToInt32(d, p + 3)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, p + 7) / 0.3))
                        v = f.ToString(If(f.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"))
                    ElseIf n > 0 Then
                        v = If(n = 8, BitConverter.ToInt64(d, p + 3), If(n = 4, BitConverter.ToInt32(d, p + 3), If(n = 2, BitConverter.ToInt16(d, p + 3), CLng(d(p + 3)))))
                    End If
                    p += 3 + n
                Case Else
                    Throw New NotSupportedException("RPC parameter type " & bytTipo)
            End Select
            valores.Add(New KeyValuePair(Of String, Object)(strNombre, v))
        End While
        Dim prm As New Dictionary(Of String, Object)
        ' The declaration string at index 1 is not read: values are bound by name with no check
        ' against their declared types, as sp_executesql would make.
        For i As Integer = 2 To valores.Count - 1
            prm(valores(i).Key) = valores(i).Value
        Next
        Lote(s, CStr(valores(0).Value), prm, t)
    End Sub

    ''' <summary>Runs one batch: a server statement on files and the catalog, else SQLite.</summary>
    Private Sub Lote(ByVal s As Sesion, ByVal strSql As String, ByVal prm As Dictionary(Of String, Object), ByVal t As Tds)
        Try
            ' All batches from all connections run one at a time under this lock, unlike SQL
            ' Server, where sessions run concurrently.
            SyncLock dicCatalogo
                Dim m As Match = Regex.Match(strSql, "^\s*USE\s+(\w+)\s*", RegexOptions.IgnoreCase)
                If m.Success Then
                    s.Bd = Buscar(m.Groups(1).Value)(0)
                    strSql = strSql.Substring(m.Length)
                End If
                ' Text after the disk path is matched but ignored, so WITH options do nothing
                ' here, while SQL Server applies them; the file written is a zip rather than a SQL
                ' Server backup.
                m = Regex.Match(strSql, "^BACKUP DATABASE (\w+) TO DISK = '([^']*)'.*?(;\s*RESTORE FILELISTONLY FROM DISK = '([^']*)')?$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Respaldar(Buscar(m.Groups(1).Value), Ruta(m.Groups(2).Value))
                    If m.Groups(3).Success Then
                        Dim filas As New List(Of Object())
                        Using zip As ZipArchive = ZipFile.OpenRead(Ruta(m.Groups(4).Value))
                            For i As Integer = 0 To zip.Entries.Count - 1
                                filas.Add(New Object() {zip.Entries(i).Name, If(i = 0, "D", "L")})
                            Next
                        End Using
                        ' Only LogicalName and Type are returned, with the first zip entry as data
                        ' and the second as log; SQL Server's FILELISTONLY returns many more
                        ' columns.
                        t.Resultado(New List(Of String) From {"LogicalName", "Type"}, New List(Of Char) From {"S"c, "S"c}, filas)
                    End If
                    Exit Sub
                End If
                ' Only the WITH REPLACE form is recognized; a RESTORE without it goes on to SQLite
                ' and fails there instead of being restored.
                m = Regex.Match(strSql, "^RESTORE DATABASE (\w+) FROM DISK = '([^']*)' WITH REPLACE", RegexOptions.IgnoreCase)
                If m.Success Then
                    Restaurar(m.Groups(1).Value, Ruta(m.Groups(2).Value), Regex.Matches(strSql, "MOVE '([^']*)' TO '([^']*)'", RegexOptions.IgnoreCase))
                    Exit Sub
                End If
                m = Regex.Match(strSql, "^ALTER DATABASE (\w+) SET MULTI_USER", RegexOptions.IgnoreCase)
                ' Only checks that the database exists; no user-access mode is stored or enforced,
                ' unlike SQL Server.
                If m.Success Then
                    Buscar(m.Groups(1).Value)
                    Exit Sub
                End If
                m = Regex.Match(strSql, "^\s*EXEC sp_detach_db '(\w+)'", RegexOptions.IgnoreCase)
                If m.Success Then
                    If Not dicCatalogo.Remove(m.Groups(1).Value) Then Throw New ErrorSql(15010, "The database '" & m.Groups(1).Value & "' does not exist. Supply a valid database name.")
                    Guardar_Catalogo()
                    Exit Sub
                End If
                If strSql.StartsWith("DECLARE @vDat", StringComparison.OrdinalIgnoreCase) Then
                    ' The logical-file rename batch: the current database's data and log names
                    ' become the new names in the database that ALTER DATABASE names.
                    Dim cambios As MatchCollection = Regex.Matches(strSql, "ALTER DATABASE (\w+) MODIFY FILE \(NAME = \[.*?\], NEWNAME = \[(\w+)\]\)", RegexOptions.IgnoreCase)
                    ' The NAME in brackets is not read: the first match renames the data file and
                    ' the second the log file, each only if the target's current name equals the
                    ' current database's, whereas SQL Server renames the file NAME designates.
                    Dim actual As String() = Buscar(s.Bd)
                    For i As Integer = 0 To cambios.Count - 1
                        Dim bd As String() = Buscar(cambios(i).Groups(1).Value)
                        If bd(3 + i) <> actual(3 + i) Then Throw New ErrorSql(5041, "MODIFY FILE failed. File '" & actual(3 + i) & "' does not exist.")
                        bd(3 + i) = cambios(i).Groups(2).Value
                    Next
                    Guardar_Catalogo()
                    Exit Sub
                End If
                m = Regex.Match(strSql, "^\s*CREATE DATABASE (\w+)\s*;?\s*$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Dim strBd As String = m.Groups(1).Value
                    If dicCatalogo.ContainsKey(strBd) Then Throw New ErrorSql(1801, "Database '" & strBd & "' already exists. Choose a different database name.")
                    Dim campos As String() = Entrada(strBd, strBd, strBd & "_log")
                    ' No ON or LOG clause is accepted, since the pattern takes the name alone,
                    ' whereas SQL Server accepts them.
                    File.WriteAllBytes(campos(1), New Byte() {})
                    File.WriteAllBytes(campos(2), New Byte() {})
                    dicCatalogo(strBd) = campos
                    Guardar_Catalogo()
                    Exit Sub
                End If
                ' Any other batch is run as SQLite SQL on the data file, so T-SQL that SQLite does
                ' not parse fails rather than running as on SQL Server.
                Consultar(Buscar(s.Bd)(1), strSql, prm, t)
            End SyncLock
        Catch ex As ErrorSql
            t.ErrorSql(ex.Numero, ex.Message)
        Catch ex As SqliteException
            ' Any SQLite failure other than a missing table is reported as 102, whatever its
            ' cause, where SQL Server gives the number of the real fault.
            t.ErrorSql(If(ex.Message.Contains("no such table"), 208, 102), ex.Message)
        Catch ex As IOException
            t.ErrorSql(3201, "Cannot open backup device. Operating system error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The backup file is a zip of the data and log files under their logical names.</summary>
    Private Sub Respaldar(ByVal bd As String(), ByVal strDestino As String)
        If File.Exists(strDestino) Then File.Delete(strDestino)
        Using zip As ZipArchive = ZipFile.Open(strDestino, ZipArchiveMode.Create)
            zip.CreateEntryFromFile(bd(1), bd(3))
            zip.CreateEntryFromFile(bd(2), bd(4))
        End Using
    End Sub

    Private Sub Restaurar(ByVal strBd As String, ByVal strOrigen As String, ByVal movidos As MatchCollection)
        If Not File.Exists(strOrigen) Then Throw New ErrorSql(3201, "Cannot open backup device '" & strOrigen & "'. Operating system error 2(The system cannot find the file specified.).")
        Using zip As ZipArchive = ZipFile.OpenRead(strOrigen)
            Dim campos As String() = Entrada(strBd, zip.Entries(0).Name, zip.Entries(1).Name)
            For Each mov As Match In movidos
                Dim i As Integer = Array.IndexOf(campos, mov.Groups(1).Value, 3)
                If i < 0 Then Throw New ErrorSql(3234, "Logical file '" & mov.Groups(1).Value & "' is not part of database '" & strBd & "'. Use RESTORE FILELISTONLY to list the logical file names.")
                campos(i - 2) = Ruta(mov.Groups(2).Value)
            Next
            zip.Entries(0).ExtractToFile(campos(1), True)
            zip.Entries(1).ExtractToFile(campos(2), True)
            dicCatalogo(strBd) = campos
        End Using
        Guardar_Catalogo()
    End Sub

    Private Sub Consultar(ByVal strArchivo As String, ByVal strSql As String, ByVal prm As Dictionary(Of String, Object), ByVal t As Tds)
        Using cnn As New SqliteConnection("Data Source=" & strArchivo & ";Pooling=False")
            cnn.Open()
            Using cmd As SqliteCommand = cnn.CreateCommand()
                cmd.CommandText = strSql
                If prm IsNot Nothing Then
                    For Each par As KeyValuePair(Of String, Object) In prm
                        cmd.Parameters.AddWithValue(par.Key, par.Value)
                    Next
                End If
                Using rdr As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If rdr.FieldCount > 0 Then
                            Dim nombres As New List(Of String)
                            Dim tipos As New List(Of Char)
                            For i As Integer = 0 To rdr.FieldCount - 1
                                Dim strTipo As String = rdr.GetDataTypeName(i).ToUpperInvariant()
                                nombres.Add(rdr.GetName(i))
                                ' Columns go out only as int, datetime or nvarchar, chosen from
                                ' the declared type name, while SQL Server sends each column's
                                ' real type.
                                tipos.Add(If(strTipo.Contains("INT"), "I"c, If(strTipo.Contains("DATE"), "D"c, "S"c)))
                            Next
                            Dim filas As New List(Of Object())
                            While rdr.Read()
                                Dim fila(rdr.FieldCount - 1) As Object
                                rdr.GetValues(fila)
                                filas.Add(fila)
                            End While
                            t.Resultado(nombres, tipos, filas)
                        End If
                    Loop While rdr.NextResult()
                    If rdr.RecordsAffected >= 0 Then t.Total = rdr.RecordsAffected
                End Using
            End Using
        End Using
    End Sub
End Module
