' Stand-in for the Crystal Reports runtime and viewer (a renderer, not served): the report keeps
' its data table and parameter values, and the viewer shows them as a grid and a line of text.
Imports System.Data

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Public ReadOnly Property Parametros As New Dictionary(Of String, Object)
        Public Property Tabla As DataTable

        Public Sub SetDataSource(ByVal datTabla As DataTable)
            Tabla = datTabla
        End Sub

        Public Sub SetParameterValue(ByVal strNombre As String, ByVal objValor As Object)
            Parametros(strNombre) = objValor
        End Sub

        Public Sub Close()
            Tabla = Nothing
            Parametros.Clear()
        End Sub
    End Class

    Public Class ReportClass
        Inherits ReportDocument
    End Class
End Namespace

Namespace CrystalDecisions.Windows.Forms
    Public Class CrystalReportViewer
        Inherits UserControl
        Private ReadOnly lblParametros As New Label With {.Dock = DockStyle.Top, .Name = "lblParametros"}
        Private ReadOnly grdDatos As New DataGridView With {.Dock = DockStyle.Fill, .Name = "grdDatos", .ReadOnly = True, .AllowUserToAddRows = False}
        Private objReporte As Object

        Public Property ActiveViewIndex As Integer
        Public Property DisplayGroupTree As Boolean
        ''' <summary>
        ''' Kept but never applied here, unlike the Crystal viewer, which filters records by this
        ''' formula.
        ''' </summary>
        Public Property SelectionFormula As String
        Public Property ShowCloseButton As Boolean
        Public Property ShowGroupTreeButton As Boolean
        Public Property ShowRefreshButton As Boolean
        Public Property ViewTimeSelectionFormula As String

        Public Sub New()
            Controls.Add(grdDatos)
            Controls.Add(lblParametros)
        End Sub

        Public Property ReportSource As Object
            Get
                Return objReporte
            End Get
            Set(ByVal value As Object)
                objReporte = value
                Dim reporte As CrystalDecisions.CrystalReports.Engine.ReportDocument = TryCast(value, CrystalDecisions.CrystalReports.Engine.ReportDocument)
                If reporte Is Nothing Then Exit Property
                ' Lists parameters as name: value text and shows the raw table, rather than
                ' rendering the report layout.
                Dim partes As New List(Of String)
                For Each par As KeyValuePair(Of String, Object) In reporte.Parametros
                    partes.Add(par.Key & ": " & Convert.ToString(par.Value))
                Next
                lblParametros.Text = String.Join("   ", partes)
                grdDatos.DataSource = reporte.Tabla
            End Set
        End Property
    End Class
End Namespace
