Imports System.Data.SqlClient

''' <summary>
''' Writes one row of the security log in BDSeg: user number and name, type ("A" creation, "B"
''' deletion), activity, and the date and time.
''' </summary>
Public Class clsRegistroSeguridad
    Public NumeroUsuario As String
    Public NombreUsuario As String
    Public Tipo As String
    Public Actividad As String

    Public Sub Registra_Seguridad()
        Try
            Using cnnBDSeg As New SqlConnection(Cadena_Conexion("BDSeg"))
                cnnBDSeg.Open()
                Dim cmdSeg As New SqlCommand("INSERT INTO SegReg (SegReg_Usu, SegReg_Nom, SegReg_Tip, SegReg_Act, SegReg_Fec) VALUES (@Usu, @Nom, @Tip, @Act, @Fec)", cnnBDSeg)
                cmdSeg.Parameters.AddWithValue("@Usu", NumeroUsuario)
                cmdSeg.Parameters.AddWithValue("@Nom", NombreUsuario)
                cmdSeg.Parameters.AddWithValue("@Tip", Tipo)
                cmdSeg.Parameters.AddWithValue("@Act", Actividad)
                cmdSeg.Parameters.AddWithValue("@Fec", Now)
                cmdSeg.ExecuteNonQuery()
            End Using
        Catch excep As Exception
            MessageBox.Show(excep.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
