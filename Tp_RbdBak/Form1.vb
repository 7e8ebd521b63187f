' Runs unattended as a minimized form that backs up each SQL Server database listed in the vwBak
' view of BDBak, zips the resulting files and spreads the zip to a local folder, an optional
' network share and optional mail. Form1_Load reads the server name and sa password from an
' encrypted key file, tests BDBak, loads mail settings with Leer_Prm and hands over to Iniciar,
' which walks the view's rows. Nearly all state lives in shared fields: Iniciar sets the per-row
' key, names and paths, Proceso_respaldar picks folder and database names by key, and
' Crear_respaldo chains backup, restore, detach, rename, zip, copy, mail and pruning. Errors are
' mostly written to Bitacora_Rbd.log or swallowed so the loop moves on to the next row, and the
' form closes itself when done.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.IO
Imports ComponentAce.Compression.Archiver
Imports ComponentAce.Compression.ZipForge
Imports System.Net
Imports System.Net.Mail
Imports System.Threading

Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Four connections are reused across methods: cnnBDBak serves BDBak at startup and the row's
    ''' own database during a backup, cnnBDBds loads the view, cnnBD detaches through master, and
    ''' cnnBDPrm runs the BakBak updates.
    ''' </summary>
    Private cnnBDBak As New SqlConnection
    Private cnnBDBds As New SqlConnection
    Private cnnBD As New SqlConnection
    Private cnnBDPrm As New SqlConnection
    Private strDatos As String
    Private cmdDatos As New SqlCommand
    Private dapDatos As New SqlDataAdapter
    Private davBds As New DataView
    Private dapBds As New SqlDataAdapter
    Private dasBds As New DataSet
    Private datBds As New DataTable
    Private strBds As String
    Private cmdBds As New SqlCommand
    Private darBds As SqlDataReader
    Private dapBak As New SqlDataAdapter
    Private dasBak As New DataSet
    Private darBak As SqlDataReader
    Private cmdBak As New SqlCommand
    Private davBak As New DataView
    Private strBak As String
    Private strPrm As String
    Private dapPrm As New SqlDataAdapter
    Private darPrm As SqlDataReader
    Private cmdPrm As New SqlCommand
    Private strPrmReg As String = "0001"
    Private strPF As String
    Private strMsgLog As String
    ''' <summary>
    ''' One archive object serves every row; Crear_respaldo opens it for each zip and closes it in a
    ''' Finally block.
    ''' </summary>
    Dim ZipForge As New ComponentAce.Compression.ZipForge.ZipForge
    Private strPswSql As String
    Private strSvrSql As String
    ''' <summary>
    ''' Mid(CurDir(), 1, 2) keeps the drive letter and colon of the working directory, so with
    ''' working directory C:\App the scratch folder is C:\SierraBDRbd\Zzz\; every local path in the
    ''' class is built on that same drive.
    ''' </summary>
    Private strCarpZzz As String = Mid(CurDir(), 1, 2) & "\SierraBDRbd\Zzz\"
    Private strCarpRbd As String = Mid(CurDir(), 1, 2) & "\SierraBDRbd\"
    ''' <summary>
    ''' Pause in milliseconds between the steps of Crear_respaldo; with six pauses per row, each
    ''' backup spends at least 30 seconds asleep.
    ''' </summary>
    Private intSleep As Integer = 5000
    Private strFecBak As String
    Private strFechaBk As String
    Private strError As String
    Private strRuta As String
    Private strBKaaaammdd As String
    Private strArch As String
    Private strcnnBD As String
    Private strcnnBDBak As String
    Private strCnnBDm As String
    Private strDesconecBD As String
    Private strBDFec As String
    Private strBd As String
    Private strSvr As String
    Private strRed As String
    Private strInt As String
    Private strCve As String
    Private strPath As String
    Private strCarpSis As String
    Private strSis As String
    Private strSft As String
    Private strCveLic As String
    ''' <summary>
    ''' Set True or False by each SQL step after it runs; only Verifica_BdSql reads it, to decide
    ''' whether to record that the rename succeeded.
    ''' </summary>
    Private bolCierreDia As Boolean
    Private bolInter As Boolean
    ''' <summary>
    ''' Although declared Boolean, it receives CInt(mSegSmtp): zero becomes False and any other
    ''' number True, and the Select Case blocks compare it against 0 and True.
    ''' </summary>
    Private intSsl As Boolean
    Private bolSsl As Boolean
    Private bolEmail As Boolean
    Private intI As Integer
    Private intDias As Integer
    ''' <summary>
    ''' Retention in days for old zips, read from BakPrm column 5 with a default of 7.
    ''' </summary>
    Private intDiasBak As Integer
    Private modNombreEmpresa As String
    Private strEmail1 As String
    Private strPath1 As String
    Private mSegSmtp As String
    Private mSvrSmtp As String
    Private mPtoSmtp As String
    Private mDeEmi As String
    Private mPswEmi As String
    Private mMsgEmi As String
    Private mAsuEmi As String
    Private mCveSmtp As String
    Private mCopia As String
    Private strBasDat As String
    Private strBasDatNew As String
    Private strSvrPos As String
    Private modSvrSql As String
    Private mServerPos As String
    Private mrepPos As String
    Private strStaAct As String
    Private strCarp As String
    Private strPc As String
    Private strSisX As String
    Private strRut As String
    Private datFec As Date
    Private FuncCls As EncDecMD5 = New EncDecMD5

    Dim strLinea As String
    Dim objStreamReader As StreamReader
    Dim objDesencriptado
    Dim objStreamWriter As StreamWriter
    Dim objEncriptado

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.WindowState = FormWindowState.Minimized
        ' Picks the 32-bit Program Files folder on 64-bit Windows and the plain one otherwise.
        strPF = System.Environment.GetEnvironmentVariable("processor_architecture")
        If strPF = "AMD64" Then
            strPF = System.Environment.GetEnvironmentVariable("programfiles(x86)")
        Else
            strPF = System.Environment.GetEnvironmentVariable("programfiles")
        End If

        ' Leer_Servidor must run first, because it fills strSvrSql and strPswSql, from which the
        ' BDBak connection string is built.
        Leer_Servidor()
        strcnnBDBak = "Data Source=" & strSvrSql & ";User ID=sa;Password=" & strPswSql & ";Initial Catalog=BDBak"
        Verifica_CarpetaZzz()

        Dim strResult As String

        ' A non-empty result is the connection error, already logged by PruebaConexion_BDBak; the
        ' program then closes without touching any database.
        strResult = PruebaConexion_BDBak()
        If strResult <> "" Then
            Me.Close()
            Exit Sub
        End If

        ' Mail settings must be loaded before Iniciar, since every row that sends mail reads them.
        Leer_Prm()
        Iniciar()
        Me.Close()

    End Sub

    Private Sub Iniciar()
        ' Exhibe_Bds fills davBds; each row describes one database to back up, and every step
        ' below works through shared fields rather than parameters.
        Exhibe_Bds()
        For intI = 0 To davBds.Count - 1
            ' Built for each row as "BK" plus the year, two-digit month and two-digit day, since a
            ' 028 row overwrites strFechaBk and strBKaaaammdd with yesterday's name.
            strFechaBk = Today.Year & Format(Today.Month, "00") & Format(Today.Day, "00")
            strBKaaaammdd = "BK" & strFechaBk & ".zip"
            Try
                ' Each field read is wrapped so that a DBNull, on which the late-bound Trim
                ' throws, falls back to a default; an empty aStaRes becomes "0" so the
                ' logical-file rename runs, and an empty server becomes (Local).
                strCve = davBds.Item(intI).Item("aCve").Trim()
            Catch excep As Exception
                strCve = ""
            End Try
            Try
                strCveLic = davBds.Item(intI).Item("aLic").Trim()
            Catch excep As Exception
                strCveLic = ""
            End Try

            Try
                strStaAct = davBds.Item(intI).Item("aStaRes").Trim()
            Catch excep As Exception
                strStaAct = "0"
            End Try
            Try
                strSis = davBds.Item(intI).Item("aSis").Trim()
            Catch excep As Exception
                strSis = ""
            End Try
            Try
                strBd = davBds.Item(intI).Item("aBd").Trim()
            Catch excep As Exception
                strBd = ""
            End Try
            Try
                strSvr = davBds.Item(intI).Item("aSvr").Trim()
            Catch excep As Exception
                strSvr = "(Local)"
            End Try
            Try
                strRed = davBds.Item(intI).Item("aRed").Trim()
            Catch excep As Exception
                strRed = ""
            End Try
            strPc = strRed
            Try
                ' aRed is a UNC path: "\\pc\carp" splits into "", "", "pc", "carp", giving strPc
                ' "pc" and strCarp "carp". For "\\pc" the index 3 throws after strPc is already
                ' set, so only strCarp is blanked; an empty aRed leaves strPc empty as well.
                Dim words As String() = Split(strRed, "\")
                strPc = words(2).Trim()
                strCarp = words(3).Trim()
            Catch excep As Exception
                strCarp = ""
            End Try
            Try
                strInt = davBds.Item(intI).Item("aInt").Trim()
            Catch excep As Exception
                strInt = ""
            End Try
            ' aInt holds the mail recipient; when it is empty no mail is sent for the row.
            strEmail1 = strInt
            ' Key 028 opens no database: it only distributes a zip that already exists in the
            ' BDrive\ZBack folder.
            If strCve = "028" Then
                ' The mail attaches yesterday's zip from where it lies.
                strCarpSis = Mid(CurDir(), 1, 2) & "\BDrive\ZBack\"
                strRuta = Mid(CurDir(), 1, 2) & "\Bdrive\Zback\"
                datFec = Today.Date.AddDays(-1)
                ' Month, day and year all come from yesterday, giving MMddyyyy instead of the
                ' yyyyMMdd used elsewhere.
                strFechaBk = Format(datFec.Month, "00") & Format(datFec.Day, "00") & datFec.Year
                strBKaaaammdd = "BK" & strFechaBk & ".zip"
                Proceso_respaldar()
            Else
                ' strCnnBDm targets master and is used by Separar_BD for the detach; strcnnBD
                ' targets the row's database for the SQL steps.
                strCnnBDm = "Data Source=" & strSvr & ";User ID=sa;Password=" & strPswSql & ";Initial Catalog=master"
                ' POOLING=FALSE makes Close end the server session instead of returning it to a
                ' pool.
                strcnnBD = "Data Source=" & strSvr & ";User ID=sa;Password=" & strPswSql & ";Initial Catalog=" & strBd & ";POOLING=FALSE"
                Try
                    ' All of Crear_respaldo's SQL steps run on this connection, switching to
                    ' master with USE MASTER inside each statement.
                    cnnBDBak.ConnectionString = strcnnBD
                    cnnBDBak.Open()
                    Proceso_respaldar()
                    cnnBDBak.Close()
                    cnnBDBak.Dispose()
                Catch excep As Exception
                    ' A failure to open or back up is logged with the row's key and database, and
                    ' the loop continues with the next row.
                    strMsgLog = "Iniciar - " & strCve & " " & strBd & " - " & excep.Message
                    Grabar_RbdLog()
                Finally
                    cnnBDBak.Close()
                    cnnBDBak.Dispose()
                End Try

            End If
            Beep()
        Next

    End Sub

    Private Sub Proceso_respaldar()
        ' Zzz is emptied first so the zip holds only this row's files; 028 skips this because it
        ' builds no zip.
        If strCve <> "028" Then Borrar_Zzz()
        ' Maps the key to its software subfolder (strSft), the database's current name (strBasDat)
        ' and the logical file name the restore expects (strBasDatNew); keys calling Verifica_Ano
        ' derive strBasDat from the year, and a key with no Case does nothing beyond the clearing
        ' above.
        Select Case strCve
            Case "001"
                strSft = "Act\"
                ' Keys 001 and 017 name the database after the license value, giving BDAct_ or
                ' BDDot_ followed by aLic.
                strBasDat = "BDAct_" & strCveLic
                strBasDatNew = "BDAct"
                Crear_respaldo()
            Case "002"
                strSft = "Anv\"
                strBasDatNew = "BDAnv"
                Verifica_Ano()
                Crear_respaldo()

            Case "003"
                strSft = "Avt\"
                strBasDat = "BDAvt"
                strBasDatNew = "BDAnv"
                Crear_respaldo()
            Case "004"
                strSft = "Aut\"
                strBasDat = "BDAut"
                strBasDatNew = "BDAut"
                Crear_respaldo()
            Case "005"
                strSft = "Bra\"
                strBasDatNew = "BDBra"
                Verifica_Ano()
                Crear_respaldo()
            Case "006"
                strSft = "Cer\"
                strBasDatNew = "BDCer"
                Verifica_Ano()
                Crear_respaldo()
            Case "007"
                strSft = "Crt\"
                strBasDat = "BDCer"
                strBasDatNew = "BDCer"
                Crear_respaldo()
            Case "008"
                strSft = "Vip\"
                strBasDatNew = "BDVip"
                Verifica_Ano()
                Crear_respaldo()
            Case "009"
                strSft = "Rec\"
                strBasDat = "BDVip"
                strBasDatNew = "BDVip"
                Crear_respaldo()
            Case "010"
                strSft = "Csd\"
                strBasDatNew = "BDCsd"
                Verifica_Ano()
                Crear_respaldo()
            Case "011"
                strSft = "Cnr\"
                strBasDat = "BDCnr"
                strBasDatNew = "BDCnr"
                Crear_respaldo()
            Case "012"
                strSft = "Cba\"
                strBasDatNew = "BDCba"
                Verifica_Ano()
                Crear_respaldo()
            Case "013"
                strSft = "Cnt\"
                strBasDatNew = "BDCnt"
                Verifica_Ano()
                Crear_respaldo()
            Case "014"
                strSft = "Pol\"
                strBasDat = "BDPol"
                strBasDatNew = "BDPol"
                Crear_respaldo()
            Case "015"
                strSft = "Cxc\"
                strBasDatNew = "BDCxc"
                Verifica_Ano()
                Crear_respaldo()
            Case "016"
                strSft = "Cxp\"
                strBasDatNew = "BDCxp"
                Verifica_Ano()
                Crear_respaldo()
            Case "017"
                strSft = "Dot\"
                strBasDatNew = "BDDot"
                strBasDat = "BDDot_" & strCveLic
                Crear_respaldo()
            Case "018"
                strSft = "Rfc\"
                strBasDatNew = "BDRfc"
                Verifica_Ano()
                Crear_respaldo()
            Case "019"
                strSft = "Web\"
                strBasDat = "BDWeb"
                strBasDatNew = "BDWeb"
                Crear_respaldo()
            Case "021"
                strSft = "Loc\"
                strBasDat = "BDLoc"
                strBasDatNew = "BDLoc"
                Crear_respaldo()
            Case "022"
                strSft = "Nom\"
                strBasDatNew = "BDNom"
                Verifica_Ano()
                Crear_respaldo()
            Case "023"
                strSft = "Ope\"
                strBasDatNew = "BDOpe"
                Verifica_Ano()
                Crear_respaldo()
            Case "024"
                strSft = "Pdv\"
                strBasDat = "BDPdv"
                strBasDatNew = "BDPdv"
                Crear_respaldo()
            Case "025"
                strSft = "Bak\"
                strBasDat = "BDBak"
                strBasDatNew = "BDBak"
                Crear_respaldo()
            Case "026"
                strSft = "Seg\"
                strBasDat = "BDSeg"
                strBasDatNew = "BDSeg"
                Crear_respaldo()
            Case "027"
                strSft = "Xml\"
                strBasDat = "BDXml"
                strBasDatNew = "BDXml"
                Crear_respaldo()

            Case "028"
                ' With a share configured, yesterday's zip is copied into the share's Pdv folder;
                ' overwrite is False, so an existing copy is kept and the error swallowed.
                If strRed <> "" Then
                    strSisX = "Pdv"
                    If strCarp = "" Then
                        strRut = "\\" & strPc & "\c\SierraBDRbd\" & strSisX
                    Else
                        strRut = "\\" & strPc & "\c\SierraBDRbd\" & strCarp & "\" & strSisX
                    End If

                    Try
                        Directory.CreateDirectory(strRut)
                    Catch excep As Exception
                    End Try

                    strRut = strRut & "\"

                    Try
                        File.Copy(Mid(CurDir(), 1, 2) & "\BDrive\ZBack\" & strBKaaaammdd, strRut & strBKaaaammdd, False)
                    Catch excep As Exception
                    End Try
                End If
                If strInt <> "" Then
                    Enviar_Email()
                End If
                If strRed <> "" Then
                    ' Borrar_BakAntRed builds its path from strSisX, which the branch above set to
                    ' Pdv.
                    strSft = "Pdv\"
                    Borrar_BakAntRed()
                End If

        End Select

    End Sub
    ''' <summary>
    ''' Builds the yearly database name from strBasDatNew, the license value and the year. With
    ''' BDCxc and license A1, a run in year Y targets BDCxc_A1_Y, but on the first day of the year
    ''' it still targets BDCxc_A1_ plus the previous year.
    ''' </summary>
    Private Sub Verifica_Ano()
        If Today.Month = 1 And Today.Day = 1 Then
            strBasDat = strBasDatNew & "_" & strCveLic & "_" & Today.AddYears(-1).Year
        Else
            strBasDat = strBasDatNew & "_" & strCveLic & "_" & Today.Year
        End If
        ' On the second day of the year the BakBak row is pointed at the new year's name and year
        ' through Actualizar_Bak.
        If Today.Month = 1 And Today.Day = 2 Then
            strPrm = "UPDATE BakBak SET BakBak_Ano = " & PreparaStr(Today.Year.ToString) & " ,BakBak_Bd = " & PreparaStr(strBasDat) & " WHERE BakBak_Cve = " & PreparaStr(strCve)
            Actualizar_Bak()
        End If
    End Sub
    ''' <summary>
    ''' Produces the zip for one database. For database X and stamp D it writes Zzz\XD.bak, restores
    ''' it as database XD with files XD_Data.MDF and XD_Log.LDF in Zzz, detaches XD, renames the
    ''' files to X_Data.MDF and X_Log.LDF, and zips Zzz into BKD.zip. A failing step is logged and
    ''' the next one still runs.
    ''' </summary>
    Private Sub Crear_respaldo()
        ' Unless aStaRes is 1, the logical files are first renamed to strBasDatNew and
        ' strBasDatNew_log, the names the MOVE clauses of the restore below refer to.
        If strStaAct <> "1" Then Verifica_BdSql()
        strFecBak = strBd & strFechaBk & ".bak"
        strBDFec = strBd & strFechaBk
        strCarpSis = strCarpRbd & strSft
        ' COPY_ONLY takes a full backup without affecting the database's regular backup sequence;
        ' the appended RESTORE FILELISTONLY reads the file list back from the new .bak.
        strDatos = "USE MASTER BACKUP DATABASE " & strBd & " TO DISK = '" & strCarpZzz & strFecBak & "' WITH COPY_ONLY; RESTORE FILELISTONLY FROM DISK = '" & strCarpZzz & strFecBak & "'"
        strError = "ERROR 01 - " & strCve & " " & strBd & " - "
        Ejecutar_Comando()
        Thread.Sleep(intSleep)

        ' REPLACE lets a leftover database of the same dated name be overwritten, and MOVE places
        ' both restored files in Zzz instead of their original locations.
        strDatos = "USE MASTER RESTORE DATABASE " & strBd & strFechaBk & " FROM DISK = '" & strCarpZzz & strFecBak & "' WITH REPLACE, MOVE '" & strBasDatNew & "' TO '" & strCarpZzz & strBd & strFechaBk & "_Data.MDF', MOVE '" & strBasDatNew & "_log' TO '" & strCarpZzz & strBd & strFechaBk & "_Log.LDF'"
        strError = "ERROR 02 - " & strCve & " " & strBd & " - "
        Ejecutar_Comando()
        Thread.Sleep(intSleep)

        strDatos = "USE MASTER ALTER DATABASE " & strBd & strFechaBk & " SET MULTI_USER WITH ROLLBACK IMMEDIATE;"
        strError = "ERROR 03 - " & strCve & " " & strBd & " - "
        Ejecutar_Comando()
        Thread.Sleep(intSleep)

        ' Detaching releases the restored .MDF and .LDF so they can be renamed and zipped as plain
        ' files.
        strDesconecBD = "EXEC sp_detach_db '" & strBDFec & "', 'true'"
        Separar_BD()

        ' Renombra Data y Log
        Thread.Sleep(intSleep)
        Try
            ' Dropping the stamp from the file names gives the zip the same entry names on every
            ' run; a rename failure is ignored and the dated names are zipped instead.
            Rename(strCarpZzz & strBd & strFechaBk & "_Data.MDF", strCarpZzz & strBd & "_Data.MDF")
        Catch excep As Exception
        End Try
        Try
            Rename(strCarpZzz & strBd & strFechaBk & "_Log.LDF", strCarpZzz & strBd & "_Log.LDF")
        Catch excep As Exception
        End Try
        Try
            Kill(strCarpZzz & strFecBak)
        Catch excep As Exception
        End Try
        Thread.Sleep(intSleep)
        strRuta = strCarpZzz
        ' Making Zzz the current directory lets the relative archive name in FileName resolve
        ' inside Zzz.
        ChDir(strRuta)
        Try
            ZipForge.FileName = strBKaaaammdd
            ' FileMode.Create starts a new archive, and each file is added on its own so a failure
            ' skips only that file.
            ZipForge.OpenArchive(FileMode.Create)
            ZipForge.BaseDir = strRuta
            For Each strArch In My.Computer.FileSystem.GetFiles(strRuta)
                Try
                    ZipForge.AddFiles(strArch)
                Catch excep As Exception

                End Try
            Next

        Catch excep As Exception
        Finally
            ZipForge.CloseArchive()
        End Try
        Try
            Directory.CreateDirectory(strCarpSis)
        Catch excep As Exception
        End Try
        Try
            ' The zip is copied to SierraBDRbd\<software>\; overwrite is False, so a second run on
            ' the same day keeps the earlier zip.
            File.Copy(strRuta & strBKaaaammdd, strCarpSis & strBKaaaammdd, False)
        Catch excep As Exception
        End Try

        Thread.Sleep(intSleep)
        ' Old zips in the local software folder are pruned, then Zzz is emptied, removing the
        ' .MDF, .LDF and zip now that the copy exists.
        Borrar_BakAnt()
        Borrar_Zzz()
        If strRed <> "" Then
            ' strSft "Cxc\" becomes "Cxc", so with strPc pc and strCarp carp the share folder is
            ' \\pc\c\SierraBDRbd\carp\Cxc.
            strSisX = Replace(strSft, "\", "")
            If strCarp = "" Then
                strPath = "\\" & strPc & "\c\SierraBDRbd\" & strSisX
            Else
                strPath = "\\" & strPc & "\c\SierraBDRbd\" & strCarp & "\" & strSisX
            End If
            Try
                Directory.CreateDirectory(strPath)
            Catch excep As Exception
            End Try

            Try
                File.Copy(strCarpSis & strBKaaaammdd, strPath & "\" & strBKaaaammdd, False)
            Catch excep As Exception
            End Try
        End If
        If strInt <> "" Then Enviar_Email()
        If strRed <> "" Then Borrar_BakAntRed()


    End Sub
    Private Sub Verifica_BdSql()
        ' Runs on the row's own database, where sys.database_files lists the data file as type 0
        ' and the log as type 1; their logical names are read into variables and renamed through
        ' dynamic ALTER DATABASE statements naming strBasDat, which must be the database cnnBDBak
        ' is connected to.
        strDatos = "DECLARE @vDat varchar(50) DECLARE @vLog varchar(50) DECLARE @SQLString nvarchar(1024) SET @vDat = (SELECT name as [Logical_name] from sys.database_files where type = 0) SET @vLog = (SELECT name as [Logical_name] from sys.database_files where type = 1) SET @SQLString = 'ALTER DATABASE " & strBasDat & " MODIFY FILE (NAME = ['+ @vDat + '], NEWNAME = [" & strBasDatNew & "])' EXECUTE (@SQLString) SET @SQLString = 'ALTER DATABASE " & strBasDat & " MODIFY FILE (NAME = ['+ @vLog + '], NEWNAME = [" & strBasDatNew & "_log])' EXECUTE (@SQLString)"
        Try
            cmdDatos = New SqlCommand(strDatos, cnnBDBak)
            cmdDatos.ExecuteNonQuery()

            bolCierreDia = True
        Catch excep As Exception
            strMsgLog = "Verifica_BdSql - " & strError & excep.Message
            Grabar_RbdLog()
            bolCierreDia = False
        Finally
            cmdDatos.Dispose()
        End Try
        ' The flag is set to 1 only when the rename succeeded, so a failed rename is retried on
        ' the next run.
        strPrm = "UPDATE BakBak SET BakBak_StaRes = " & PreparaStr("1") & " WHERE BakBak_Cve = " & PreparaStr(strCve)
        If bolCierreDia Then Actualizar_Bak()

    End Sub
    ''' <summary>
    ''' Copies strPrm into strDatos, which Actualiza_datos executes; failures appear in a message
    ''' box, which halts the unattended run until dismissed.
    ''' </summary>
    Private Sub Actualizar_Bak()
        Try
            dapPrm.UpdateCommand = New SqlCommand(strDatos, cnnBDPrm)
            strDatos = strPrm
            Actualiza_datos()
        Catch excep As Exception
            MessageBox.Show(excep.Message, "Status", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            dapPrm.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Opens cnnBDPrm on BDBak for each call and closes it afterwards, so updates do not depend on
    ''' cnnBDBak, which is then connected to the row's database.
    ''' </summary>
    Private Sub Actualiza_datos()
        Try
            cnnBDPrm.ConnectionString = strcnnBDBak
            cnnBDPrm.Open()
            cmdDatos = New SqlCommand(strDatos, cnnBDPrm)
            cmdDatos.ExecuteNonQuery()
        Catch excep As Exception
            MessageBox.Show(excep.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cmdDatos.Dispose()
            cnnBDPrm.Close()
            cnnBDPrm.Dispose()
        End Try


    End Sub
    ''' <summary>
    ''' Mails the zip at strCarpSis plus the zip name to strEmail1, copying mCopia when set, using
    ''' the SMTP settings loaded by Leer_Prm. Each layer of Try logs its failure with its own prefix
    ''' to Bitacora_Rbd.log.
    ''' </summary>
    Private Sub Enviar_Email()
        Dim NoAutentica As Boolean
        NoAutentica = True
        Cursor.Current = Cursors.WaitCursor

        Try
            bolInter = False
            bolEmail = False
            ' mSegSmtp "0" gives intSsl False, which matches Case 0 and enables SSL; "1" gives
            ' True, which matches NoAutentica and disables it. A non-numeric value throws here and
            ' is logged under the mSegSmtp prefix.
            intSsl = CInt(mSegSmtp)

            Select Case intSsl
                Case 0
                    bolSsl = True
                Case NoAutentica
                    bolSsl = False
                Case Else
                    bolSsl = True
            End Select

            Try
                Dim SmtpServer As New SmtpClient()
                Dim mail As New MailMessage()
                Dim sAttachment As Attachment

                SmtpServer.Credentials = New Net.NetworkCredential(mDeEmi, mPswEmi)

                ' A non-numeric port throws here and lands in the catch logged as Attachments.Add.
                SmtpServer.Port = CInt(mPtoSmtp)

                SmtpServer.Host = mSvrSmtp
                SmtpServer.EnableSsl = bolSsl


                mail = New MailMessage
                With mail
                    .From = New MailAddress(mDeEmi)
                    .To.Add(strEmail1)
                    If Len(mCopia) > 0 Then
                        .CC.Add(mCopia)
                    End If
                    .Subject = "RP - Respaldo BD " & strSis & " - " & mAsuEmi
                    .Body = "RP - Respaldo BD " & strSis & " - " & mMsgEmi
                    ' For normal rows strCarpSis is the local software folder; for 028 it is the
                    ' ZBack folder.
                    strPath1 = strCarpSis & strBKaaaammdd
                    Try
                        sAttachment = New Attachment(strPath1)
                        .Attachments.Add(sAttachment)
                        bolEmail = True
                    Catch excep As Exception
                    End Try
                End With
                ' Mail is sent only when the attachment was added, so a missing zip sends nothing
                ' and logs nothing.
                If bolEmail = True Then
                    Try
                        SmtpServer.Send(mail)
                        ' Disposing the attachments releases the open zip file.
                        mail.Attachments.Dispose()
                        bolInter = True
                    Catch excep As Exception
                        strMsgLog = "Enviar_Email - SmtpServer.Send(mail) - " & strPath1 & " - " & excep.ToString
                        Grabar_RbdLog()
                    End Try
                End If
                mail.Dispose()
                SmtpServer.Dispose()
            Catch excep As Exception
                strMsgLog = "Enviar_Email - Attachments.Add(strAdj) - " & excep.ToString
                Grabar_RbdLog()
            End Try

        Catch excep As Exception
            strMsgLog = "Enviar_Email - mSegSmtp - " & excep.ToString
            Grabar_RbdLog()
        End Try
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub Separar_BD()
        ' Desconecta Data y Log
        cnnBD.ConnectionString = strCnnBDm
        Try
            cnnBD.Open()
            cmdDatos.Connection = cnnBD
            cmdDatos.CommandText = strDesconecBD
            cmdDatos.ExecuteNonQuery()

            bolCierreDia = True
        Catch excep As Exception
            strMsgLog = "Separar_BD - " & strCve & " " & strBd & " - " & excep.Message
            Grabar_RbdLog()
            bolCierreDia = False
        Finally
            cmdDatos.Dispose()
        End Try
        cmdDatos.Dispose()
        cnnBD.Close()
        cnnBD.Dispose()
    End Sub
    ''' <summary>
    ''' Executes strDatos on cnnBDBak, which must already be open; on error it logs strError plus
    ''' the message and sets bolCierreDia False, but never rethrows.
    ''' </summary>
    Private Sub Ejecutar_Comando()
        Try
            cmdDatos = New SqlCommand(strDatos, cnnBDBak)
            cmdDatos.ExecuteNonQuery()

            bolCierreDia = True
        Catch excep As Exception
            strMsgLog = "Ejecutar_Comando - " & strError & excep.Message
            Grabar_RbdLog()
            bolCierreDia = False
        Finally
            cmdDatos.Dispose()
        End Try
    End Sub
    Private Sub Grabar_RbdLog()
        Dim ArcSal As System.IO.StreamWriter
        Try
            ' Appends to SierraDocs\Bitacora_Rbd.log on the working drive, prefixing a
            ' day-month-year, 24-hour timestamp upper-cased so the month abbreviation is in
            ' capitals; any write failure is ignored so logging never stops a run.
            ArcSal = My.Computer.FileSystem.OpenTextFileWriter(Mid(CurDir(), 1, 2) & "\SierraDocs\Bitacora_Rbd.log", True)
            ArcSal.WriteLine(Format(Now, "dd-MMM-yyyy  HH:mm:ss  ").ToUpper & strMsgLog)
            ArcSal.Close()
        Catch excep As Exception
        End Try

    End Sub
    Private Sub Borrar_Zzz()
        Try
            Directory.CreateDirectory(strCarpZzz)
        Catch excep As Exception
        End Try
        Try
            ' Kill throws when nothing matches, as in an already-empty folder, hence the empty
            ' catch.
            Kill(strCarpZzz & "*.*")
        Catch excep As Exception
        End Try

    End Sub
    Private Sub Exhibe_Bds()
        ' Despliega empresas a respaldar ::::::::::::::::::::::::::
        Try
            cnnBDBds.ConnectionString = strcnnBDBak
            cnnBDBds.Open()
            ' Loads every row of vwBak into davBds; on failure a message box is shown and davBds
            ' is not replaced.
            strBds = "SELECT * FROM vwBak"
            dapBds.SelectCommand = New SqlCommand(strBds, cnnBDBds)
            dasBds = New DataSet
            dapBds.Fill(dasBds, "tabBds")
            datBds = dasBds.Tables("tabBds")
            If Not dasBds Is Nothing Then
                davBds = New DataView
                davBds = dasBds.Tables("tabBds").DefaultView
            End If
        Catch excep As Exception
            MessageBox.Show(excep.Message)
        Finally
            dapBds.Dispose()
            dasBds.Dispose()
            cnnBDBds.Close()
            cnnBDBds.Dispose()
        End Try

    End Sub
    Private Sub Leer_Prm()
        Dim NoAutentica As Boolean
        NoAutentica = True
        ' Lee parametros ::::::::::::::::::::::::::
        Try
            cnnBDBak.ConnectionString = strcnnBDBak
            cnnBDBak.Open()
            ' Columns are read by ordinal (5 and 11 to 19), so their order in BakPrm matters; each
            ' read falls back to a default when the value is null or of another type, such as 7
            ' days or port 587.
            strPrm = "SELECT * FROM BakPrm WHERE BakPrm_Cve = '0001'"
            cmdBak = New SqlCommand(strPrm, cnnBDBak)
            dapBak.SelectCommand = New SqlCommand(strPrm, cnnBDBak)
            darBak = cmdBak.ExecuteReader
            If darBak.HasRows Then
                If darBak.Read Then
                    Try
                        intDiasBak = darBak.GetInt32(5)
                    Catch excep As Exception
                        intDiasBak = 7
                    End Try
                    Try
                        mCveSmtp = darBak.GetString(12).Trim
                    Catch excep As Exception
                        mCveSmtp = "0"
                    End Try

                    Try
                        mSvrSmtp = darBak.GetString(11).Trim
                    Catch excep As Exception
                        mSvrSmtp = "smtp.live.com"
                    End Try
                    Try
                        mSegSmtp = darBak.GetString(13).Trim
                    Catch excep As Exception
                        mSegSmtp = "0"
                    End Try

                    ' The SSL flag is set here and again by Asigna_intSsl, and Enviar_Email
                    ' recomputes it before sending.
                    intSsl = CInt(mSegSmtp)

                    Call Asigna_intSsl()
                    Select Case intSsl
                        Case 0
                            bolSsl = True
                        Case NoAutentica
                            bolSsl = False
                        Case Else
                            bolSsl = True
                    End Select

                    Try
                        mPtoSmtp = darBak.GetString(14).Trim
                    Catch excep As Exception
                        mPtoSmtp = "587"
                    End Try
                    Try
                        mDeEmi = darBak.GetString(15).Trim
                    Catch excep As Exception
                        mDeEmi = ""
                    End Try
                    Try
                        mPswEmi = darBak.GetString(16).Trim
                    Catch excep As Exception
                        mPswEmi = ""
                    End Try
                    Try
                        mAsuEmi = darBak.GetString(17).Trim
                    Catch excep As Exception
                        mAsuEmi = ""
                    End Try
                    Try
                        mMsgEmi = darBak.GetString(18).Trim
                    Catch excep As Exception
                        mMsgEmi = ""
                    End Try
                    Try
                        mCopia = darBak.GetString(19).Trim
                    Catch excep As Exception
                        mCopia = ""
                    End Try

                End If
            End If
        Catch excep As Exception
            MessageBox.Show(excep.Message, "Status", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cmdBak.Dispose()
            dapBak.Dispose()
            darBak.Close()
            cnnBDBak.Close()
            cnnBDBak.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Same mapping as in Enviar_Email: a zero mSegSmtp gives bolSsl True, any other number False.
    ''' </summary>
    Private Sub Asigna_intSsl()
        Dim NoAutentica As Boolean
        NoAutentica = True
        Select Case intSsl
            Case 0
                bolSsl = True
            Case NoAutentica
                bolSsl = False
            Case Else
                bolSsl = True
        End Select
    End Sub
    Sub Leer_servidor()
        ' strSvr briefly holds the key file's path on the working drive; Iniciar later reuses it
        ' for each row's server.
        strSvr = Mid(CurDir(), 1, 2) & "\WinLic\LicSvr.key"
        strSvrSql = ""
        strPswSql = ""
        Try
            objStreamReader = New StreamReader(strSvr)
            strLinea = objStreamReader.ReadLine
            ' The first line is decrypted and read as fixed-width fields: characters 1 to 50 hold
            ' the padded server name and 51 to 58 the password. On any failure both stay empty, so
            ' the connection test fails and the form closes.
            objDesencriptado = FuncCls.DecryptPassword(strLinea)
            strLinea = objDesencriptado.ToString()
            strSvrSql = Mid(strLinea, 1, 50).Trim
            strPswSql = Mid(strLinea, 51, 8).Trim
            objStreamReader.Close()
        Catch excep As Exception
            If objStreamReader IsNot Nothing Then objStreamReader.Close()
        End Try
    End Sub
    Public Function PruebaConexion_BDBak _
                 (Optional ByVal UserName As String = "", _
                  Optional ByVal Password As String = "", _
                  Optional ByVal DataSource As String = "") As String

        ' Returns an empty string when the connection opens or is already open, and otherwise the
        ' exception message after logging it. The connection is closed and disposed in either
        ' case, so later callers set its string and open it again.
        If cnnBDBak.State <> ConnectionState.Open Then
            Try
                cnnBDBak.ConnectionString = strcnnBDBak
                cnnBDBak.Open()

                Return ""
            Catch ex As Exception
                strMsgLog = "PruebaConexion_BDBak - " & strSvrSql & " " & ex.Message
                Grabar_RbdLog()
                Return ex.Message

            Finally
                cnnBDBak.Close()
                cnnBDBak.Dispose()

            End Try

        End If
        Return ""
    End Function
    ''' <summary>
    ''' Deletes zips in the software folder whose last-write time is more than intDiasBak days old.
    ''' DateDiff counts day boundaries, so with 7 a zip from eight days back is removed and one from
    ''' seven days back stays.
    ''' </summary>
    Private Sub Borrar_BakAnt()
        Dim datFecha As Date
        Try
            Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Mid(CurDir(), 1, 2) & "\SierraBDRbd\" & strSft, FileIO.SearchOption.SearchTopLevelOnly, "*.zip")
            For Each strFile As String In files
                datFecha = FileDateTime(strFile)
                intDias = DateDiff(DateInterval.Day, datFecha, Now)
                If intDias > intDiasBak Then
                    Try
                        File.Delete(strFile)
                    Catch excep As Exception
                    End Try
                End If
            Next
        Catch excep As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same pruning on the share folder built from strPc, strCarp and strSisX; an unreachable share
    ''' makes GetFiles throw, which is swallowed.
    ''' </summary>
    Private Sub Borrar_BakAntRed()
        Dim datFecha As Date
        If strCarp = "" Then
            strRut = "\\" & strPc & "\c\SierraBDRbd\" & strSisX & "\"
        Else
            strRut = "\\" & strPc & "\c\SierraBDRbd\" & strCarp & "\" & strSisX & "\"
        End If
        Try
            Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(strRut, FileIO.SearchOption.SearchTopLevelOnly, "*.zip")
            For Each strFile As String In files
                datFecha = FileDateTime(strFile)
                intDias = DateDiff(DateInterval.Day, datFecha, Now)
                If intDias > intDiasBak Then
                    Try
                        File.Delete(strFile)
                    Catch excep As Exception
                    End Try
                End If
            Next
        Catch excep As Exception
        End Try
    End Sub
    ''' <summary>
    ''' A blank value becomes unquoted NULL; otherwise single quotes are doubled and the trimmed
    ''' value wrapped, so a'b becomes 'a''b'.
    ''' </summary>
    Private Function PreparaStr(ByVal strValor As String) As String
        If strValor.Trim = "" Then
            Return "NULL"
        End If
        strValor = Replace(strValor, "'", "''")
        Return "'" & strValor.Trim & "'"
    End Function
    Private Sub Verifica_CarpetaZzz()
        strPath = Mid(CurDir(), 1, 2) & "\SierraBDRbd\Zzz"
        Try
            ' CreateDirectory does nothing when the folder exists, so this only matters on the
            ' first run or after the folder was removed.
            Directory.CreateDirectory(strPath)
        Catch excep As Exception
        End Try

    End Sub


End Class
