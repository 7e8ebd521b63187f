' Manages one Windows scheduled task that runs a backup program every day at the time picked in
' dtpIni. The load handler finds the Program Files folder and checks whether the task exists. The
' create and delete buttons change the task through TaskService, then refresh the status label
' with Verificar_TareaProg. Each change that succeeds is logged with Registra_seguridad.
Imports Microsoft.Win32.TaskScheduler

Public Class frmRbd_ProgBak
    Dim strPf As String
    Dim strMsg As String
    Dim strDirRbd As String = "\Soluciones Vertice\Respaldos BD\"
    Dim strTareaProg As String = "Respaldar Bases de datos Vertice"
    Dim strHor As String
    Dim strMin As String

    Private Sub frmRbd_ProgBak_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' On a 64-bit processor the executable is looked for under the 32-bit Program Files
        ' folder; strPf is later joined with strDirRbd to build the program path.
        strPf = Environment.GetEnvironmentVariable("processor_architecture")
        If strPf = "AMD64" Then
            '64 bits
            strPf = Environment.GetEnvironmentVariable("programfiles(x86)")
        Else
            '32 bits
            strPf = Environment.GetEnvironmentVariable("programfiles")
        End If

        dtpIni.CustomFormat = "HH:mm"
        dtpIni.Format = DateTimePickerFormat.Custom
        dtpIni.ShowUpDown = True
        ' The picker only shows hours and minutes, so it defaults to 07:00 on today's date.
        dtpIni.Value = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 7, 0, 0)

        Verificar_TareaProg()

    End Sub

    Private Sub btnTareaProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTareaProg.Click

        Crear_TareaProgramada()

    End Sub

    Private Sub btnBorTareaProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBorTareaProg.Click

        Dim svc As TaskService = Nothing

        Try
            svc = New TaskService
            svc.RootFolder.DeleteTask(strTareaProg)
            Beep()
            Verificar_TareaProg()
            MessageBox.Show("Tarea Eliminada...", "Fin de proceso...", MessageBoxButtons.OK)
        Catch err As Exception
            ' Returning here skips the security log, so only a successful delete is recorded;
            ' Finally still disposes the service.
            Beep()
            Return
        Finally
            If svc IsNot Nothing Then svc.Dispose()
        End Try

        Call Asignar_Hora()
        strTipo = "B"
        strActividad = "Se borró tarea programada: " & strTareaProg & "  " & strHor & ":" & strMin
        Call Registra_seguridad()

    End Sub

    Public Sub Crear_TareaProgramada()

        Dim tareaDiaria As DailyTrigger
        Dim nvaTarea As TaskDefinition
        Dim svc As TaskService = Nothing

        Try
            svc = New TaskService
            nvaTarea = svc.NewTask
            nvaTarea.RegistrationInfo.Description = ""
            '-- Configuracion del disparador
            tareaDiaria = New DailyTrigger(1)
            tareaDiaria.DaysInterval = 1
            ' The date part of the picker is today, so the first run is today at the chosen time.
            tareaDiaria.StartBoundary = dtpIni.Value

            ' Repeat every 24 hours
            tareaDiaria.Repetition.Interval = TimeSpan.FromHours(24)

            nvaTarea.Triggers.Add(tareaDiaria)

            ' Accion para ejecutar tarea
            nvaTarea.Actions.Add(New ExecAction(strPf & strDirRbd & "Tp_RbdBak.exe", "1", strPf & strDirRbd))

            nvaTarea.Settings.Enabled = True
            nvaTarea.Settings.WakeToRun = True

            ' Turn off time limit
            nvaTarea.Settings.ExecutionTimeLimit = Nothing

            ' Run task as soon as possible after a scheduled start is missed
            nvaTarea.Settings.StartWhenAvailable = True

            ' Allow the task to be run on demand
            nvaTarea.Settings.AllowDemandStart = True

            nvaTarea.Principal.RunLevel = TaskRunLevel.Highest

            ' The task is registered under strTareaProg, the same fixed name that
            ' Verificar_TareaProg searches for and the delete button removes.
            svc.RootFolder.RegisterTaskDefinition(strTareaProg, nvaTarea)

            Beep()
            Verificar_TareaProg()

            MessageBox.Show("Tarea Creada Exitosamente", "Fin de proceso...", MessageBoxButtons.OK)

        Catch err As Exception
            MsgBox(err.Message)
            ' Leaving here skips the security log, so only a successful creation is recorded.
            Exit Sub
        Finally
            If svc IsNot Nothing Then svc.Dispose()
        End Try

        Call Asignar_Hora()
        strTipo = "A"
        strActividad = "Alta de tarea programada: " & strTareaProg & "  " & strHor & ":" & strMin
        Call Registra_seguridad()

    End Sub

    Private Sub Verificar_TareaProg()
        ' Get the service on the local machine
        Dim ts As New TaskService
        ' Get the directory
        Dim tf As TaskFolder = ts.GetFolder("\")

        strMsg = ""

        For Each tarea As Task In tf.Tasks
            If tarea.Name = strTareaProg Then
                ' Five characters starting at position 4 of the first trigger's text are taken as
                ' the scheduled time shown in the label. If no task matches, strMsg stays empty.
                strMsg = Mid(tarea.Definition.Triggers(0).ToString, 4, 5)
            End If
        Next
        ts.Dispose()

        Select Case strMsg
            Case ""
                lblMsg.Text = "NO  PROGRAMADOS"
                lblMsg.BackColor = Color.Red
            Case Else
                lblMsg.Text = "PROGRAMADOS  A  LAS  " & strMsg
                lblMsg.BackColor = Color.Green
        End Select

    End Sub

    Private Sub Asignar_Hora()

        strHor = dtpIni.Value.Hour.ToString.Trim()
        ' Pads to two digits with zeros; for example, hour 7 gives "7", which has length 1, so
        ' StrDup(1, "0") makes "07". Minute 0 becomes "00" the same way.
        strHor = StrDup(2 - Len(strHor), "0") & strHor
        strMin = dtpIni.Value.Minute.ToString.Trim()
        strMin = StrDup(2 - Len(strMin), "0") & strMin

    End Sub

    ''' <summary>
    ''' Copies the current user and the strTipo/strActividad values set by the caller into claRegSeg
    ''' before it records the entry. The create path sets strTipo to "A" and the delete path sets it
    ''' to "B".
    ''' </summary>
    Public Sub Registra_seguridad()

        claRegSeg.NumeroUsuario = modClaveUsuarioAcceso
        claRegSeg.NombreUsuario = modNombreUsuarioAcceso.Trim
        claRegSeg.Tipo = strTipo
        claRegSeg.Actividad = strActividad.Trim
        claRegSeg.Registra_Seguridad()

    End Sub


End Class
