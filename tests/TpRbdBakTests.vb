Imports System.IO.Compression

''' <summary>The connection test that Form1_Load runs before any backup.</summary>
Public Class TpRbdBakConexionTests
    Implements IDisposable
    Private Const Unidad As String = "/u"
    Private ReadOnly intPuerto As Integer = Puerto_Libre()
    Private ReadOnly svr As Process

    Public Sub New()
        Preparar_Unidad(Unidad)
        ' No BakBak rows are inserted, so after a successful connection there is nothing to back
        ' up.
        svr = Iniciar_SqlServer(intPuerto, "BDBak=" & strRaiz & "/Tp_RbdBak/BDBak.sql",
                                "BDBak=INSERT INTO BakPrm (BakPrm_Cve, BakPrm_DiasBak) VALUES ('0001', 7);")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Detener(svr)
    End Sub

    <Fact>
    Public Sub Con_la_llave_conecta_y_no_registra_nada()
        Escribir_Llave(Unidad, intPuerto, "secreto")
        Ejecutar_TpRbdBak(Unidad)
        ' The empty search text counts every line, so 0 means the log is absent or empty.
        Assert.Equal(0, Lineas_Bitacora(Unidad, ""))
    End Sub

    <Fact>
    Public Sub Clave_erronea_registra_el_fallo_y_no_respalda()
        ' The key holds the password "otra" while the server expects "secreto", so the connection
        ' test must fail.
        Escribir_Llave(Unidad, intPuerto, "otra")
        Ejecutar_TpRbdBak(Unidad)
        Assert.Equal(1, Lineas_Bitacora(Unidad, "PruebaConexion_BDBak - "))
        ' Directory.GetFiles throws if SierraBDRbd is absent. Preparar_Unidad deleted it, so this
        ' check also needs the program to have created that folder.
        Assert.Empty(Directory.GetFiles(Unidad & "/SierraBDRbd", "*.zip", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub Sin_llave_registra_el_fallo()
        ' No Escribir_Llave call here, and Preparar_Unidad removed WinLic, so LicSvr.key does not
        ' exist.
        Ejecutar_TpRbdBak(Unidad)
        Assert.Equal(1, Lineas_Bitacora(Unidad, "PruebaConexion_BDBak - "))
    End Sub
End Class

''' <summary>
''' One run of Tp_RbdBak.exe 1 over five vwBak rows: 028 first, a yearly row (013) with a share
''' and a mail address, a row whose database the server lacks (004), a fixed row (001), and a row
''' (017) whose license names no database, so the logical-file rename fails.
''' </summary>
Public Class Respaldo
    Implements IDisposable
    Public Const Unidad As String = "/t"
    Public ReadOnly intPuerto As Integer = Puerto_Libre()
    ''' <summary>
    ''' Today's zip name uses year-month-day order.
    ''' </summary>
    Public ReadOnly strHoy As String = "BK" & Format(Today, "yyyyMMdd") & ".zip"
    ''' <summary>
    ''' Yesterday's name uses month-day-year order instead. This file is placed in BDrive/ZBack
    ''' holding the text "028", so its copy can be recognised later.
    ''' </summary>
    Public ReadOnly strAyer As String = "BK" & Format(Today.AddDays(-1), "MMddyyyy") & ".zip"
    ''' <summary>
    ''' The yearly database for row 013 is named after the current year, and a table is created in
    ''' it below.
    ''' </summary>
    Public ReadOnly strBdAnual As String = "BDCnt_L_" & Today.Year
    Public ReadOnly strCorreo As String
    Public ReadOnly datBak As DataTable
    Private ReadOnly svr As Process

    Public Sub New()
        Preparar_Unidad(Unidad)
        ' /TESTPC lies outside the drive, so Preparar_Unidad does not clear it. The shares
        ' \\TESTPC and \\TESTPC\Suc end up as files under /TESTPC/c/SierraBDRbd, as the last tests
        ' check.
        If Directory.Exists("/TESTPC") Then Directory.Delete("/TESTPC", True)
        Directory.CreateDirectory(Unidad & "/BDrive/ZBack")
        File.WriteAllText(Unidad & "/BDrive/ZBack/" & strAyer, "028")
        For Each strViejo As String In {Unidad & "/SierraBDRbd/Cnt/BK7.zip", Unidad & "/SierraBDRbd/Cnt/BK8.zip", "/TESTPC/c/SierraBDRbd/Suc/Cnt/BK8.zip"}
            Directory.CreateDirectory(Path.GetDirectoryName(strViejo))
            File.WriteAllText(strViejo, "")
            ' The age comes from the digit before ".zip": "BK7.zip" ends in "7.zip", so it is
            ' dated 7 days back, and BK8 is dated 8 days back. With BakPrm_DiasBak 7, the test at
            ' the end expects the first kept and the second deleted.
            File.SetLastWriteTime(strViejo, Now.AddDays(-CInt(strViejo.Substring(strViejo.Length - 5, 1))))
        Next
        Dim intSmtp As Integer = Puerto_Libre()
        ' Python's smtpd DebuggingServer prints each mail it receives to stdout. -u keeps the
        ' output unbuffered and -W ignore silences warnings.
        Dim smtp As Process = Iniciar("python3", "-u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:" & intSmtp)
        Dim strSvr As String = "'127.0.0.1," & intPuerto & "'"
        ' BakPrm points mail at the debugging server's port and adds a copy address. Each trailing
        ' "<database>=<SQL>" creates one table in that database so it exists. No script creates
        ' BDAut.
        svr = Iniciar_SqlServer(intPuerto, "BDBak=" & strRaiz & "/Tp_RbdBak/BDBak.sql",
            "BDBak=INSERT INTO BakPrm (BakPrm_Cve, BakPrm_DiasBak, BakPrm_SvrSmtp, BakPrm_SegSmtp, BakPrm_PtoSmtp, BakPrm_DeEmi, BakPrm_PswEmi, BakPrm_AsuEmi, BakPrm_MsgEmi, BakPrm_Copia)" &
            " VALUES ('0001', 7, '127.0.0.1', '1', '" & intSmtp & "', 'bak@example.com', 'x', 'Asunto', 'Mensaje', 'copia@example.com');" &
            "INSERT INTO BakBak VALUES ('028', 'L', NULL, 'Pdv', NULL, NULL, '\\TESTPC', 'admin@example.com', NULL);" &
            "INSERT INTO BakBak VALUES ('013', 'L', NULL, 'Contabilidad', '" & strBdAnual & "', " & strSvr & ", '\\TESTPC\Suc', 'admin@example.com', NULL);" &
            "INSERT INTO BakBak VALUES ('004', 'L', NULL, 'Autos', 'BDAut', " & strSvr & ", NULL, NULL, NULL);" &
            "INSERT INTO BakBak VALUES ('001', 'L', NULL, 'Activos', 'BDAct_L', " & strSvr & ", NULL, NULL, NULL);" &
            "INSERT INTO BakBak VALUES ('017', 'M', NULL, 'Dotacion', 'BDDot_L', " & strSvr & ", NULL, NULL, NULL);",
            strBdAnual & "=CREATE TABLE Poliza (Poliza_Cve int);", "BDAct_L=CREATE TABLE Activo (Activo_Cve int);", "BDDot_L=CREATE TABLE Dotacion (Dotacion_Cve int);")
        Escribir_Llave(Unidad, intPuerto, "secreto")
        ' The whole run happens once here. As an IClassFixture, one Respaldo is shared by every
        ' test in TpRbdBakRespaldoTests, which then only inspect the results.
        Ejecutar_TpRbdBak(Unidad)
        ' BakBak_StaRes is captured while the server is still up, because Dispose stops it.
        datBak = Consultar(intPuerto, "BDBak", "SELECT BakBak_Cve, BakBak_StaRes FROM BakBak")
        ' The SMTP server is stopped first, so ReadToEnd can reach the end of its output.
        Detener(smtp)
        strCorreo = smtp.StandardOutput.ReadToEnd()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Detener(svr)
    End Sub

    Public Function Contenido(ByVal strZip As String) As String()
        Using zip As ZipArchive = ZipFile.OpenRead(strZip)
            ' Entry names are sorted, so comparisons do not depend on the order in which entries
            ' were added to the zip.
            Return zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n).ToArray()
        End Using
    End Function
End Class

Public Class TpRbdBakRespaldoTests
    Implements IClassFixture(Of Respaldo)
    Private ReadOnly r As Respaldo

    Public Sub New(ByVal fixture As Respaldo)
        r = fixture
    End Sub

    <Fact>
    Public Sub Respalda_filas_anual_y_fija_con_el_nombre_de_hoy()
        ' Each zip holds the database's data and log files, named "<database>_Data.MDF" and
        ' "<database>_Log.LDF".
        Assert.Equal({r.strBdAnual & "_Data.MDF", r.strBdAnual & "_Log.LDF"}, r.Contenido(Respaldo.Unidad & "/SierraBDRbd/Cnt/" & r.strHoy))
        Assert.Equal({"BDAct_L_Data.MDF", "BDAct_L_Log.LDF"}, r.Contenido(Respaldo.Unidad & "/SierraBDRbd/Act/" & r.strHoy))
        ' GetFiles throws if Zzz is absent, so Zzz must exist and be empty.
        Assert.Empty(Directory.GetFiles(Respaldo.Unidad & "/SierraBDRbd/Zzz"))
        ' "1" in BakBak_StaRes marks a row that was backed up.
        Assert.Equal({"1", "1"}, r.datBak.Select("BakBak_Cve IN ('013', '001')").Select(Function(f) CStr(f("BakBak_StaRes"))))
    End Sub

    <Fact>
    Public Sub Fila_sin_base_registra_el_error_no_deja_zip_y_sigue_la_siguiente()
        ' Row 004 leaves exactly one "Iniciar" log line and no Aut folder. The Act zip from row
        ' 001, which comes after it, shows the run went on.
        Assert.Equal(1, Lineas_Bitacora(Respaldo.Unidad, "Iniciar - 004 BDAut - "))
        Assert.False(Directory.Exists(Respaldo.Unidad & "/SierraBDRbd/Aut"))
        Assert.True(File.Exists(Respaldo.Unidad & "/SierraBDRbd/Act/" & r.strHoy))
    End Sub

    <Fact>
    Public Sub Si_falla_el_renombre_la_fila_no_queda_marcada()
        ' Row 017 must not end with BakBak_StaRes "1".
        Assert.Empty(r.datBak.Select("BakBak_Cve = '017' AND BakBak_StaRes = '1'"))
    End Sub

    <Fact>
    Public Sub Copia_a_la_carpeta_de_red_y_depura_alli()
        ' Only today's zip remains in the share folder, so the BK8.zip placed there 8 days back
        ' was purged.
        Assert.Equal({r.strHoy}, Directory.GetFiles("/TESTPC/c/SierraBDRbd/Suc/Cnt").Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub Envia_el_zip_por_correo()
        ' The debugging server prints each header as a Python bytes literal on its own line. The
        ' match starts at the quote of the first one, and the subject joins the row's description
        ' with BakPrm_AsuEmi.
        Assert.Contains("'To: admin@example.com'" & vbLf & "b'Cc: copia@example.com'" & vbLf & "b'Subject: RP - Respaldo BD Contabilidad - Asunto'", r.strCorreo)
        Assert.Contains("filename=" & r.strHoy, r.strCorreo)
    End Sub

    <Fact>
    Public Sub Conserva_el_zip_de_7_dias_y_borra_el_de_8()
        Assert.True(File.Exists(Respaldo.Unidad & "/SierraBDRbd/Cnt/BK7.zip"))
        Assert.False(File.Exists(Respaldo.Unidad & "/SierraBDRbd/Cnt/BK8.zip"))
    End Sub

    <Fact>
    Public Sub Fila_028_copia_y_envia_el_zip_de_ayer()
        ' Yesterday's file reaches the Pdv share folder with its content unchanged, and the mail
        ' attaches it under its own name.
        Assert.Equal("028", File.ReadAllText("/TESTPC/c/SierraBDRbd/Pdv/" & r.strAyer))
        Assert.Contains("b'Subject: RP - Respaldo BD Pdv - Asunto'", r.strCorreo)
        Assert.Contains("filename=" & r.strAyer, r.strCorreo)
    End Sub
End Class
