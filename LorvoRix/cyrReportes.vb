''' <summary>The security-log report: its rows and the parameters NombreEmpresa and RangoFechas.</summary>
Public Class cyrRepSeguridad
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass
End Class

''' <summary>The users report: its rows and the parameter NombreEmpresa.</summary>
Public Class cyrRepUsuarios
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass
End Class
