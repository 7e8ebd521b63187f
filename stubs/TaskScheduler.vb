' Stand-in for the Windows Task Scheduler (Microsoft.Win32.TaskScheduler), which this machine
' lacks: only the members frmRbd_ProgBak calls. Each registered task is kept as one file in a
' folder under the user's local application data.
Namespace Microsoft.Win32.TaskScheduler
    Public Enum TaskRunLevel
        LUA
        Highest
    End Enum

    Public Class TaskService
        Implements IDisposable

        ''' <summary>Files hold the tasks, so there is no service connection to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public ReadOnly Property RootFolder As TaskFolder
            Get
                Return New TaskFolder()
            End Get
        End Property

        ''' <summary>
        ''' Unlike the library, which opens the folder at the given path, this stub ignores the path
        ''' and returns the root folder for any name.
        ''' </summary>
        Public Function GetFolder(ByVal strRuta As String) As TaskFolder
            Return RootFolder
        End Function

        Public Function NewTask() As TaskDefinition
            Return New TaskDefinition()
        End Function
    End Class

    Public Class TaskFolder
        Private ReadOnly strCarpeta As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TaskScheduler")

        Public ReadOnly Property Tasks As List(Of Task)
            Get
                Dim lista As New List(Of Task)
                If Directory.Exists(strCarpeta) Then
                    For Each strArchivo As String In Directory.GetFiles(strCarpeta, "*.task")
                        lista.Add(New Task(Path.GetFileNameWithoutExtension(strArchivo), TaskDefinition.Leer(File.ReadAllLines(strArchivo))))
                    Next
                End If
                Return lista
            End Get
        End Property

        Public Function RegisterTaskDefinition(ByVal strNombre As String, ByVal definicion As TaskDefinition) As Task
            Directory.CreateDirectory(strCarpeta)
            ' Only the triggers and actions are written to the file. Description, settings,
            ' principal and repetition interval are therefore lost, and a task read back through
            ' Tasks has defaults there, whereas the library keeps the whole definition.
            File.WriteAllLines(Path.Combine(strCarpeta, strNombre & ".task"), definicion.Escribir())
            Return New Task(strNombre, definicion)
        End Function

        Public Sub DeleteTask(ByVal strNombre As String)
            Dim strArchivo As String = Path.Combine(strCarpeta, strNombre & ".task")
            If Not File.Exists(strArchivo) Then Throw New FileNotFoundException("The task does not exist.", strNombre)
            File.Delete(strArchivo)
        End Sub
    End Class

    Public Class Task
        Public ReadOnly Property Name As String
        Public ReadOnly Property Definition As TaskDefinition

        Public Sub New(ByVal strNombre As String, ByVal definicion As TaskDefinition)
            Name = strNombre
            Definition = definicion
        End Sub
    End Class

    Public Class TaskDefinition
        Public ReadOnly Property RegistrationInfo As New TaskRegistrationInfo
        Public ReadOnly Property Triggers As New List(Of DailyTrigger)
        Public ReadOnly Property Actions As New List(Of ExecAction)
        Public ReadOnly Property Settings As New TaskSettings
        Public ReadOnly Property Principal As New TaskPrincipal

        ' One line a trigger (start and days interval) or an action (path, arguments, folder).
        Friend Function Escribir() As List(Of String)
            Dim lineas As New List(Of String)
            For Each disparador As DailyTrigger In Triggers
                lineas.Add("T" & vbTab & disparador.StartBoundary.ToString("o") & vbTab & disparador.DaysInterval)
            Next
            For Each accion As ExecAction In Actions
                lineas.Add("A" & vbTab & accion.Path & vbTab & accion.Arguments & vbTab & accion.WorkingDirectory)
            Next
            Return lineas
        End Function

        Friend Shared Function Leer(ByVal lineas As String()) As TaskDefinition
            Dim definicion As New TaskDefinition
            For Each strLinea As String In lineas
                Dim campos As String() = strLinea.Split(CChar(vbTab))
                If campos(0) = "T" Then
                    definicion.Triggers.Add(New DailyTrigger(CShort(campos(2))) With {.StartBoundary = Date.Parse(campos(1), Nothing, Globalization.DateTimeStyles.RoundtripKind)})
                ElseIf campos(0) = "A" Then
                    definicion.Actions.Add(New ExecAction(campos(1), campos(2), campos(3)))
                End If
            Next
            Return definicion
        End Function
    End Class

    Public Class TaskRegistrationInfo
        Public Property Description As String
    End Class

    Public Class TaskSettings
        Public Property Enabled As Boolean
        Public Property WakeToRun As Boolean
        Public Property ExecutionTimeLimit As TimeSpan
        Public Property StartWhenAvailable As Boolean
        Public Property AllowDemandStart As Boolean
    End Class

    Public Class TaskPrincipal
        Public Property RunLevel As TaskRunLevel
    End Class

    Public Class RepetitionPattern
        Public Property Interval As TimeSpan
    End Class

    Public Class DailyTrigger
        Public Property DaysInterval As Short
        Public Property StartBoundary As Date
        Public ReadOnly Property Repetition As New RepetitionPattern

        Public Sub New(ByVal intDias As Short)
            DaysInterval = intDias
        End Sub

        Public Overrides Function ToString() As String
            Return "At " & StartBoundary.ToString("HH:mm") & If(DaysInterval = 1, " every day", " every " & DaysInterval & " days")
        End Function
    End Class

    Public Class ExecAction
        Public Property Path As String
        Public Property Arguments As String
        Public Property WorkingDirectory As String

        Public Sub New(ByVal strRuta As String, ByVal strArgumentos As String, ByVal strCarpeta As String)
            Path = strRuta
            Arguments = strArgumentos
            WorkingDirectory = strCarpeta
        End Sub
    End Class
End Namespace
