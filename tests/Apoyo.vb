Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the stand-ins and the programs the way the README does.</summary>
Public Module Apoyo
    Public ReadOnly strRaiz As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    Public Function Puerto_Libre() As Integer
        ' Port 0 makes the system pick an unused loopback port. The listener is stopped again at
        ' once, so only the number is returned, and the caller binds it later.
        Dim oyente As New TcpListener(IPAddress.Loopback, 0)
        oyente.Start()
        Dim intPuerto As Integer = CType(oyente.LocalEndpoint, IPEndPoint).Port
        oyente.Stop()
        Return intPuerto
    End Function

    Public Function Iniciar(ByVal strPrograma As String, ByVal strArgs As String, Optional ByVal strCarpeta As String = "") As Process
        ' Both streams are redirected so Iniciar_SqlServer can read the server's first line and
        ' Ejecutar_TpRbdBak can read stderr on failure. With the default empty folder, the child
        ' starts in the current directory.
        Return Process.Start(New ProcessStartInfo(strPrograma, strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = strCarpeta})
    End Function

    ''' <summary>The SQL Server stand-in with sa password "secreto", running each "DB=SQL" given.</summary>
    Public Function Iniciar_SqlServer(ByVal intPuerto As Integer, ByVal ParamArray scripts As String()) As Process
        ' Each port gets its own data folder, deleted and recreated first so every server starts
        ' with no databases left from a previous run.
        Dim strDatos As String = Path.Combine(Path.GetTempPath(), "sqldatos" & intPuerto)
        If Directory.Exists(strDatos) Then Directory.Delete(strDatos, True)
        Directory.CreateDirectory(strDatos)
        Dim strArgs As String = strRaiz & "/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll " & intPuerto & " " & strDatos & " secreto"
        For i As Integer = 0 To scripts.Length - 1
            ' The split is at the first "=" only, so SQL that itself contains "=" stays whole.
            ' Inline SQL is saved as "<index>.sql" in the data folder and replaced by that path,
            ' e.g. the third script becomes strDatos/2.sql; a value already ending in .sql is
            ' passed as is.
            Dim par As String() = scripts(i).Split(New Char() {"="c}, 2)
            If Not par(1).EndsWith(".sql") Then
                File.WriteAllText(strDatos & "/" & i & ".sql", par(1))
                par(1) = strDatos & "/" & i & ".sql"
            End If
            strArgs &= " " & par(0) & "=" & par(1)
        Next
        Dim svr As Process = Iniciar("dotnet", strArgs)
        ' Blocks until the server prints its first line, which serves as the ready signal before
        ' any test connects.
        svr.StandardOutput.ReadLine()
        Return svr
    End Function

    Public Sub Detener(ByVal p As Process)
        ' Kill only runs if the process is still running. WaitForExit runs either way, so a caller
        ' can read the full redirected output afterwards, as Respaldo does with the SMTP server.
        If Not p.HasExited Then p.Kill()
        p.WaitForExit()
    End Sub

    ''' <summary>Empties the drive's folders, leaving \SierraDocs and a folder to start in.</summary>
    Public Sub Preparar_Unidad(ByVal strUnidad As String)
        For Each strCarpeta As String In {"SierraBDRbd", "SierraDocs", "WinLic", "BDrive", "Soluciones"}
            ' Each folder is deleted with all its contents.
            If Directory.Exists(strUnidad & "/" & strCarpeta) Then Directory.Delete(strUnidad & "/" & strCarpeta, True)
        Next
        Directory.CreateDirectory(strUnidad & "/SierraDocs")
        Directory.CreateDirectory(strUnidad & "/Soluciones")
    End Sub

    ''' <summary>\WinLic\LicSvr.key as the installer writes it: server in 1-50, sa password in 51-58.</summary>
    Public Sub Escribir_Llave(ByVal strUnidad As String, ByVal intPuerto As Integer, ByVal strClave As String)
        Directory.CreateDirectory(strUnidad & "/WinLic")
        File.WriteAllText(strUnidad & "/WinLic/LicSvr.key", New LorvoRix.EncDecMD5().EncryptPassword(("127.0.0.1," & intPuerto).PadRight(50) & strClave.PadRight(8)))
    End Sub

    ''' <summary>Runs Tp_RbdBak.exe 1 as the scheduled task does, from a folder on the drive.</summary>
    Public Sub Ejecutar_TpRbdBak(ByVal strUnidad As String)
        Dim p As Process = Iniciar("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tp_RbdBak.exe") & " 1", strUnidad & "/Soluciones")
        ' 240000 ms is four minutes. On timeout the process is killed before the exception is
        ' raised.
        If Not p.WaitForExit(240000) Then
            p.Kill()
            Throw New TimeoutException("Tp_RbdBak.exe did not close")
        End If
        ' A nonzero exit code becomes an exception carrying whatever the program wrote to stderr.
        If p.ExitCode <> 0 Then Throw New Exception("Tp_RbdBak.exe: " & p.StandardError.ReadToEnd())
    End Sub

    Public Function Lineas_Bitacora(ByVal strUnidad As String, ByVal strTexto As String) As Integer
        Dim strBitacora As String = strUnidad & "/SierraDocs/Bitacora_Rbd.log"
        If Not File.Exists(strBitacora) Then Return 0
        ' A match is any line containing the text, so an empty text counts every line. A missing
        ' log counts as 0.
        Return File.ReadAllLines(strBitacora).Count(Function(l) l.Contains(strTexto))
    End Function

    Public Function Consultar(ByVal intPuerto As Integer, ByVal strBd As String, ByVal strSql As String) As DataTable
        Dim datTabla As New DataTable
        ' Uses sa with the "secreto" password that Iniciar_SqlServer gives the server, against the
        ' named database.
        Using dap As New SqlDataAdapter(strSql, "Data Source=127.0.0.1," & intPuerto & ";User ID=sa;Password=secreto;Initial Catalog=" & strBd)
            dap.Fill(datTabla)
        End Using
        Return datTabla
    End Function
End Module
