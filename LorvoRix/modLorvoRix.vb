Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' The values the forms share. The suite's menu starts LorvoRix.exe with the logged-in user's
''' number and name; "seguridad" [from to] (yyyy-MM-dd) or "usuarios" after them opens that report
''' instead of the schedule screen.
''' </summary>
Public Module modLorvoRix
    Public modClaveUsuarioAcceso As String
    Public modNombreUsuarioAcceso As String
    Public modDataView As DataView
    Public modNombreEmpresa As String
    Public modFechas As String
    Public strTipo As String
    Public strActividad As String
    Public claRegSeg As New clsRegistroSeguridad

    Sub Main(ByVal args As String())
        Application.Run(Crear_Forma(args))
    End Sub

    Public Function Crear_Forma(ByVal args As String()) As Form
        modClaveUsuarioAcceso = args(0)
        modNombreUsuarioAcceso = args(1)
        Select Case If(args.Length > 2, args(2), "")
            Case "seguridad"
                modFechas = ""
                If args.Length > 4 Then
                    Dim datIni As Date = Date.Parse(args(3))
                    Dim datFin As Date = Date.Parse(args(4))
                    modFechas = "Del " & Format(datIni, "dd/MM/yyyy") & " al " & Format(datFin, "dd/MM/yyyy")
                    Leer_Reporte("SELECT * FROM SegReg WHERE SegReg_Fec >= @Ini AND SegReg_Fec < @Fin ORDER BY SegReg_Fec", datIni, datFin.AddDays(1))
                Else
                    Leer_Reporte("SELECT * FROM SegReg ORDER BY SegReg_Fec")
                End If
                Return New frmCnt_ImprimeSeguridad
            Case "usuarios"
                Leer_Reporte("SELECT * FROM SegUsu ORDER BY SegUsu_Cve")
                Return New frmCnt_ImprimeUsuarios
        End Select
        Return New frmRbd_ProgBak
    End Function

    ''' <summary>Server and sa password from the first line of \WinLic\LicSvr.key, as Tp_RbdBak reads them.</summary>
    Public Function Cadena_Conexion(ByVal strBd As String) As String
        Dim strLinea As String = New EncDecMD5().DecryptPassword(File.ReadAllLines(Mid(CurDir(), 1, 2) & "\WinLic\LicSvr.key")(0))
        Return "Data Source=" & Mid(strLinea, 1, 50).Trim & ";User ID=sa;Password=" & Mid(strLinea, 51, 8).Trim & ";Initial Catalog=" & strBd
    End Function

    ''' <summary>Fills modDataView from BDSeg (@Ini and @Fin take the dates given) and modNombreEmpresa from BakPrm.</summary>
    Public Sub Leer_Reporte(ByVal strSql As String, ByVal ParamArray datFechas As Date())
        Try
            Dim datTabla As New DataTable
            Dim dapSeg As New SqlDataAdapter(strSql, Cadena_Conexion("BDSeg"))
            If datFechas.Length = 2 Then
                dapSeg.SelectCommand.Parameters.AddWithValue("@Ini", datFechas(0))
                dapSeg.SelectCommand.Parameters.AddWithValue("@Fin", datFechas(1))
            End If
            dapSeg.Fill(datTabla)
            modDataView = datTabla.DefaultView
            Using cnnBDBak As New SqlConnection(Cadena_Conexion("BDBak"))
                cnnBDBak.Open()
                Dim cmdPrm As New SqlCommand("SELECT BakPrm_Emp FROM BakPrm WHERE BakPrm_Cve = @Cve", cnnBDBak)
                cmdPrm.Parameters.AddWithValue("@Cve", "0001")
                modNombreEmpresa = Convert.ToString(cmdPrm.ExecuteScalar())
            End Using
        Catch excep As Exception
            MessageBox.Show(excep.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Module
