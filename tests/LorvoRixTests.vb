Imports System.Drawing
Imports LorvoRix
Imports Microsoft.Win32.TaskScheduler

''' <summary>The schedule screen and both reports, through the forms LorvoRix.exe opens.</summary>
Public Class LorvoRixTests
    Implements IDisposable
    ''' <summary>
    ''' Each test class works on its own root folder (/l here, /u and /t in the backup tests). The
    ''' assembly attribute in Apoyo runs the classes one at a time.
    ''' </summary>
    Private Const Unidad As String = "/l"
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets a fresh port, drive and
    ''' server, and Dispose stops that server.
    ''' </summary>
    Private ReadOnly intPuerto As Integer = Puerto_Libre()
    Private ReadOnly svr As Process

    Public Sub New()
        Preparar_Unidad(Unidad)
        ' BakPrm supplies the company name shown in the reports. Two SegReg rows fall just outside
        ' January 2020 (23:59 on the 31st of December and 00:00 on the 1st of February) so the
        ' range bounds can be checked.
        svr = Iniciar_SqlServer(intPuerto, "BDSeg=" & strRaiz & "/LorvoRix/BDSeg.sql", "BDBak=" & strRaiz & "/Tp_RbdBak/BDBak.sql",
            "BDBak=INSERT INTO BakPrm (BakPrm_Cve, BakPrm_Emp) VALUES ('0001', 'Empresa Prueba');",
            "BDSeg=INSERT INTO SegUsu VALUES ('1', 'Ana'); INSERT INTO SegUsu VALUES ('2', 'Luis');" &
            "INSERT INTO SegReg VALUES ('1', 'Ana', 'A', 'Antes', '2019-12-31 23:59:00'); INSERT INTO SegReg VALUES ('1', 'Ana', 'A', 'Inicio', '2020-01-01 00:00:00');" &
            "INSERT INTO SegReg VALUES ('2', 'Luis', 'B', 'Fin', '2020-01-31 18:00:00'); INSERT INTO SegReg VALUES ('2', 'Luis', 'B', 'Despues', '2020-02-01 00:00:00');")
        Escribir_Llave(Unidad, intPuerto, "secreto")
        ' Sets the process working directory to the drive's Soluciones folder, the same folder
        ' Ejecutar_TpRbdBak starts the backup program in.
        ChDir(Unidad & "/Soluciones")
        Try
            ' The stub keeps the task file under LocalApplicationData, outside the drive that
            ' Preparar_Unidad empties, so a task left by an earlier test would survive. When no
            ' task exists the stub throws FileNotFoundException, which is ignored here.
            Call New TaskService().RootFolder.DeleteTask("Respaldar Bases de datos Vertice")
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Detener(svr)
    End Sub

    Private Function Control(ByVal frm As Control, ByVal strNombre As String) As Control
        ' Searches all nested controls. If no control has the name, indexing the empty result
        ' throws.
        Return frm.Controls.Find(strNombre, True)(0)
    End Function

    ''' <summary>Clicks a button and closes any message box it opens.</summary>
    Private Sub Clic(ByVal frm As Form, ByVal strBoton As String)
        ' A WinForms timer only ticks while messages are pumped, which means inside the modal loop
        ' the click opens. Each tick closes every open form except frm.
        Dim tmr As New Timer With {.Interval = 300}
        AddHandler tmr.Tick, Sub()
                                 ' ToList copies the collection first, because closing a form
                                 ' removes it from OpenForms while the loop runs.
                                 For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                     If f IsNot frm Then f.Close()
                                 Next
                             End Sub
        tmr.Start()
        CType(Control(frm, strBoton), Button).PerformClick()
        ' Disposing after PerformClick returns stops the timer from closing forms opened later in
        ' the test.
        tmr.Dispose()
    End Sub

    Private Function Columna(ByVal frm As Form, ByVal strColumna As String) As IEnumerable(Of String)
        Return CType(Control(frm, "grdDatos"), DataGridView).Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(strColumna).Value))
    End Function

    Private Function Auditoria() As DataRow()
        ' Only user '7', the id the tests pass to Crear_Forma, is read. The seeded rows for users
        ' 1 and 2 are left out.
        Return Consultar(intPuerto, "BDSeg", "SELECT SegReg_Usu, SegReg_Nom, SegReg_Tip, SegReg_Act FROM SegReg WHERE SegReg_Usu = '7'").Select()
    End Function

    <Fact>
    Public Sub Sin_tarea_muestra_no_programados()
        Using frm As Form = Crear_Forma({"7", "Prueba"})
            frm.Show()
            Assert.Equal("NO  PROGRAMADOS", Control(frm, "lblMsg").Text)
            Assert.Equal(Color.Red, Control(frm, "lblMsg").BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub Grabar_y_eliminar_la_tarea_con_auditoria()
        Using frm As Form = Crear_Forma({"7", "Prueba"})
            frm.Show()
            Clic(frm, "btnTareaProg")
            Assert.Equal("PROGRAMADOS  A  LAS  07:00", Control(frm, "lblMsg").Text)
            Assert.Equal(Color.Green, Control(frm, "lblMsg").BackColor)
            ' Reads the task back through the stub's file. Single also checks that exactly one
            ' task file exists.
            Dim accion As ExecAction = New TaskService().GetFolder("\").Tasks.Single().Definition.Actions(0)
            Assert.EndsWith("\Soluciones Vertice\Respaldos BD\Tp_RbdBak.exe", accion.Path)
            Assert.Equal("1", accion.Arguments)
            ' A second form, opened after saving, shows the same time. This shows the screen reads
            ' its state from the stored task rather than from the first form.
            Using frmOtra As Form = Crear_Forma({"7", "Prueba"})
                frmOtra.Show()
                Assert.Equal("PROGRAMADOS  A  LAS  07:00", Control(frmOtra, "lblMsg").Text)
            End Using
            Clic(frm, "btnBorTareaProg")
            Assert.Equal("NO  PROGRAMADOS", Control(frm, "lblMsg").Text)
        End Using
        Dim filas As DataRow() = Auditoria()
        Assert.Equal(2, filas.Length)
        ' "A" marks the add and "B" the delete. Both texts end with the task name and time
        ' separated by two spaces.
        Assert.Equal({"7", "Prueba", "A", "Alta de tarea programada: Respaldar Bases de datos Vertice  07:00"}, filas(0).ItemArray)
        Assert.Equal({"7", "Prueba", "B", "Se borró tarea programada: Respaldar Bases de datos Vertice  07:00"}, filas(1).ItemArray)
    End Sub

    <Fact>
    Public Sub Eliminar_sin_tarea_no_registra()
        Using frm As Form = Crear_Forma({"7", "Prueba"})
            frm.Show()
            Clic(frm, "btnBorTareaProg")
            Assert.Equal("NO  PROGRAMADOS", Control(frm, "lblMsg").Text)
        End Using
        Assert.Empty(Auditoria())
    End Sub

    <Fact>
    Public Sub Reporte_de_seguridad_del_rango_de_fechas()
        ' Extra arguments choose the security report and the date range. "Inicio" at 00:00 on the
        ' first day and "Fin" at 18:00 on the last day are listed, while the two seeded rows just
        ' outside the range are not. So the end date covers its whole day.
        Using frm As Form = Crear_Forma({"7", "Prueba", "seguridad", "2020-01-01", "2020-01-31"})
            frm.Show()
            Assert.Equal({"Inicio", "Fin"}, Columna(frm, "SegReg_Act"))
            Assert.Contains("NombreEmpresa: Empresa Prueba", Control(frm, "lblParametros").Text)
            Assert.Contains("RangoFechas: Del 01/01/2020 al 31/01/2020", Control(frm, "lblParametros").Text)
        End Using
    End Sub

    <Fact>
    Public Sub Reporte_de_usuarios()
        Using frm As Form = Crear_Forma({"7", "Prueba", "usuarios"})
            frm.Show()
            ' Both seeded users come back in the order Ana, Luis.
            Assert.Equal({"Ana", "Luis"}, Columna(frm, "SegUsu_Nom"))
            Assert.Contains("NombreEmpresa: Empresa Prueba", Control(frm, "lblParametros").Text)
        End Using
    End Sub
End Class
