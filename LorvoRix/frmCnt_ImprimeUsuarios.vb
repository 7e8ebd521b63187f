' Shows a user report in a Crystal Reports viewer when the form loads. ExhibeReporte copies the
' visible rows of modDataView into a new table, binds it and the company-name parameter to the
' report, and assigns the report to the viewer. The report is closed with the form.
Imports System.Data.SqlClient
Public Class frmCnt_ImprimeUsuarios

    Dim cyrReporte As New cyrRepUsuarios
    Dim davCdx As New DataView
    Dim datTabla As DataTable
    Dim intI As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub frmCnt_ImprimeUsuarios_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Cursor.Current = Cursors.WaitCursor
        ExhibeReporte()
        Cursor.Current = Cursors.Default
    End Sub
    Private Sub frmCnt_ImprimeUsuarios_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        cyrReporte.Close()
    End Sub

    Private Sub ExhibeReporte()
        Cursor.Current = Cursors.WaitCursor
        Try
            davCdx = modDataView
            Convierte_DataView_en_Tabla()
            cyrReporte.SetDataSource(datTabla)
            cyrReporte.SetParameterValue("NombreEmpresa", modNombreEmpresa)
            ' This is assigned last, so any earlier failure leaves the viewer empty.
            CrystalReportViewer1.ReportSource = cyrReporte
        Catch ex As Exception
            MessageBox.Show("Error al exhibir reporte:" & Err().Number & " " & Err().Description, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub Convierte_DataView_en_Tabla()
        ' ---------------------------------------------------------------------------------------
        ' Convierte el contenido de un DataView en una DataTable ya que CR solo soporta DataTables
        ' ---------------------------------------------------------------------------------------
        datTabla = davCdx.Table.Clone
        ' Copies each row the view exposes, in its sort order, into the clone that holds only the
        ' columns. With three of ten rows passing the filter, the table gets three rows.
        For intI = 0 To davCdx.Count - 1
            datTabla.ImportRow(davCdx(intI).Row)
        Next intI
    End Sub


End Class
