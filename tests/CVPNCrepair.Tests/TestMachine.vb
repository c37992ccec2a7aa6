Imports System.IO
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32

' The sample machine of the form tests: a registry store of their own, seeded like stubs/registry,
' and a new work folder for each test. The store is named before the first registry access.
Module TestMachine

    Public Const CVirtAKey As String = "SYSTEM\CurrentControlSet\services\CVirtA"
    Public Const CVPNDKey As String = "SYSTEM\CurrentControlSet\services\CVPND"
    Public Const VpnAdapterKey As String = "SYSTEM\CurrentControlSet\Control\Class\{4D36E972-E325-11CE-BFC1-08002BE10318}\0007"

    ''' <summary>
    ''' CallerFilePath fills in this source file's path at compile time. Two levels up from
    ''' tests/CVPNCrepair.Tests is the folder that holds stubs.
    ''' </summary>
    Public ReadOnly Stubs As String = StubsFolder()
    Private ReadOnly Store As String = NewStore()

    Private Function StubsFolder(<CallerFilePath> Optional source As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(source), "..", "..", "stubs"))
    End Function

    Private Function NewStore() As String
        Dim folder = NewFolder()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", folder)
        Return folder
    End Function

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Public Sub Seed()
        ' Deleting the whole store and copying stubs/registry again throws away every change an
        ' earlier test made. A new current folder means relative files such as msiexec.log start
        ' out absent.
        Directory.Delete(Store, True)
        My.Computer.FileSystem.CopyDirectory(Path.Combine(Stubs, "registry"), Store)
        Directory.SetCurrentDirectory(NewFolder())
    End Sub

    ''' <summary>
    ''' A missing value gives Nothing. A missing key leaves opened as Nothing, so the call throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function GetValue(key As String, name As String) As Object
        Using opened = Registry.LocalMachine.OpenSubKey(key)
            Return opened.GetValue(name)
        End Using
    End Function

    ''' <summary>
    ''' Show only makes the form visible, so callers must pump its messages themselves.
    ''' </summary>
    Public Function ShowForm() As CVPNC_repair.Form1
        Dim form As New CVPNC_repair.Form1()
        form.Show()
        Return form
    End Function

End Module
