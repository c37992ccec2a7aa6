' Stand-in for Windows' service control manager, for machines without one (Mono's
' System.ServiceProcess throws NotImplementedException). A service exists when its key
' HKLM\SYSTEM\CurrentControlSet\services\<name> exists; its state is kept there as the
' DWORD value Status (no value: Stopped), read and written through Microsoft.Win32.Registry.
Imports Microsoft.Win32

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

    Public Class TimeoutException
        Inherits SystemException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ServiceController
        Implements IDisposable

        Private ReadOnly keyName As String

        Public Sub New(name As String)
            keyName = "SYSTEM\CurrentControlSet\services\" & name
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Using key = OpenKey(False)
                    Return CType(key.GetValue("Status", ServiceControllerStatus.Stopped), ServiceControllerStatus)
                End Using
            End Get
        End Property

        Public Sub Start()
            Using key = OpenKey(True)
                key.SetValue("Status", ServiceControllerStatus.Running, RegistryValueKind.DWord)
            End Using
        End Sub

        Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
            Dim deadline = DateTime.UtcNow + timeout
            Do While Status <> desiredStatus
                If DateTime.UtcNow > deadline Then
                    Throw New TimeoutException("The service did not reach the status " & desiredStatus.ToString() & " in time.")
                End If
                Threading.Thread.Sleep(250)
            Loop
        End Sub

        ' Each call opens and closes its own key: there is no handle to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function OpenKey(writable As Boolean) As RegistryKey
            Dim key = Registry.LocalMachine.OpenSubKey(keyName, writable)
            If key Is Nothing Then
                Throw New InvalidOperationException("Service was not found on computer: " & keyName)
            End If
            Return key
        End Function

    End Class

End Namespace
