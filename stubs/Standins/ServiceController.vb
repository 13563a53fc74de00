' Stand-in for the Windows service control manager behind System.ServiceProcess.ServiceController,
' which Mono does not reach (every call of its ServiceController throws NotImplementedException).
' Only the members that Pantalla calls. The services of this machine and their states are kept in
' one text file, one "Name=State" line a service (State: Stopped or Running), so that a service can
' be registered for a try or a test and its state outlives the program.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController
        ''' <summary>The file that keeps the services: services.txt in the user's local data folder.</summary>
        Public Shared ReadOnly Property Fichero As String =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "services.txt")

        Public ReadOnly Property ServiceName As String
        Public ReadOnly Property Status As ServiceControllerStatus

        Private Sub New(aNombre As String, aEstado As ServiceControllerStatus)
            ServiceName = aNombre
            Status = aEstado
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Return LeeServicios().Select(Function(s) New ServiceController(s.Key, s.Value)).ToArray()
        End Function

        ''' <summary>Answers for this machine only; any other one cannot be reached.</summary>
        Public Shared Function GetServices(machineName As String) As ServiceController()
            If Not {".", "localhost", Environment.MachineName}.Contains(machineName, StringComparer.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Cannot open Service Control Manager on computer '" & machineName & "'.")
            End If
            Return GetServices()
        End Function

        ''' <summary>As the service control manager, refuses to start a service that is already running.</summary>
        Public Sub Start()
            If LeeServicios()(ServiceName) = ServiceControllerStatus.Running Then Throw New InvalidOperationException("Cannot start service " & ServiceName & " on computer '.'.")
            GuardaEstado(ServiceControllerStatus.Running)
        End Sub

        ''' <summary>As the service control manager, refuses to stop a service that is not started.</summary>
        Public Sub [Stop]()
            If LeeServicios()(ServiceName) = ServiceControllerStatus.Stopped Then Throw New InvalidOperationException("Cannot stop " & ServiceName & " service on computer '.'.")
            GuardaEstado(ServiceControllerStatus.Stopped)
        End Sub

        Public Sub Refresh()
            _Status = LeeServicios()(ServiceName)
        End Sub

        Private Sub GuardaEstado(aEstado As ServiceControllerStatus)
            Dim lServicios = LeeServicios()
            lServicios(ServiceName) = aEstado
            File.WriteAllLines(Fichero, lServicios.Select(Function(s) s.Key & "=" & s.Value.ToString()))
        End Sub

        Private Shared Function LeeServicios() As Dictionary(Of String, ServiceControllerStatus)
            Dim lServicios As New Dictionary(Of String, ServiceControllerStatus)
            If File.Exists(Fichero) Then
                For Each sLinea As String In File.ReadAllLines(Fichero)
                    Dim lPartes() As String = sLinea.Split("="c)
                    If lPartes.Length = 2 Then lServicios(lPartes(0).Trim()) = CType([Enum].Parse(GetType(ServiceControllerStatus), lPartes(1).Trim()), ServiceControllerStatus)
                Next
            End If
            Return lServicios
        End Function
    End Class
End Namespace
