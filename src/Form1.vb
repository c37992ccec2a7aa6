Imports System.Net
Imports System.IO
Imports Microsoft.Win32.Registry


''' <summary>
''' Checks and repairs a VPN client installation on this machine, showing OS bitness, whether the
''' installer folder exists, a registry DisplayName, the service status and the VPN network adapter
''' in five labels. On load it picks the installer folder for the OS bitness and sets DirFound and
''' MsiDir, which the button handler reads. The button starts a worker thread running Get_files,
''' which downloads the installer files, detects the folder again and then runs Call_Repairs.
''' Call_Repairs runs, in order, an msiexec repair, a trim of the registry DisplayName, a service
''' start and an adapter enable. Control updates from the worker thread go through AddTbx1 or
''' Me.Invoke.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Set from Environment.Is64BitOperatingSystem on load and again after downloading; it chooses
    ''' which folder, URLs and file set are used.
    ''' </summary>
    Dim is64 As Boolean = False
    ''' <summary>
    ''' True only when the installer folder for the current bitness exists; Button1_Click uses it to
    ''' decide whether to delete MainDir before downloading.
    ''' </summary>
    Dim DirFound As Boolean = False
    ''' <summary>
    ''' Stays empty until a folder check succeeds; Run_msi passes it to msiexec, so Get_files must
    ''' have detected the folder before Call_Repairs runs.
    ''' </summary>
    Dim MsiDir As String = ""
    ''' <summary>
    ''' Root folder that Button1_Click deletes recursively, together with everything Get_files saved
    ''' under it.
    ''' </summary>
    Dim MainDir As String = "C:\CVPNC\"

    ''' <summary>
    ''' Each button click assigns a new worker thread here.
    ''' </summary>
    Dim T1 As Threading.Thread


    ''' <summary>
    ''' Matches the signature of AddTbx1 so that AddTbx1 can hand itself to StatusStrip1.Invoke.
    ''' </summary>
    Private Delegate Sub AddItemCallBack1(ByVal item1 As String)
    ''' <summary>
    ''' Only the folder's existence is checked, not whether vpnclient_setup.msi is inside it.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        is64 = Environment.Is64BitOperatingSystem

        If is64 = True Then
            If Directory.Exists("C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9") Then
                DirFound = True
                MsiDir = "C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9\vpnclient_setup.msi"
            Else
            End If
        Else
            If Directory.Exists("C:\CVPNC\vpnclient-win-msi-5.0.07.0410-k9") Then
                DirFound = True
                MsiDir = "C:\CVPNC\vpnclient-win-msi-5.0.07.0410-k9\vpnclient_setup.msi"
            Else
            End If
        End If

        ' Runs after detection so that Label2 reflects the DirFound value just set.
        update_fields()

    End Sub


    ''' <summary>
    ''' Reads the fields and queries the registry, the service manager and WMI each time it runs; it
    ''' writes to controls, so Call_Repairs calls it through Me.Invoke from the worker thread.
    ''' </summary>
    Sub update_fields()

        If is64 = True Then
            Label1.Text = "x64 OS"
        Else
            Label1.Text = "x86 OS"
        End If

        If DirFound = True Then
            Label2.Text = "Installation Dir found"
        Else
            Label2.Text = "Installation Dir missing"
        End If

        ' Registry.GetValue returns Nothing for a missing key and returns the Nothing default for
        ' a missing value, so both cases show "not found".
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\CVirtA", "DisplayName", Nothing) Is Nothing Then
            Label3.Text = "Registry key Not Found"
        Else
            Label3.Text = "Registry Key: " & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\CVirtA", "DisplayName", Nothing)
        End If
        ' Creating a ServiceController does not check that the service exists; reading Status
        ' throws InvalidOperationException when it is absent, which the catch turns into "Service
        ' not found".
        Using ServiceController1 = New ServiceProcess.ServiceController("CVPND")
            Try
                Label4.Text = "Service " & ServiceController1.Status.ToString
            Catch ex As InvalidOperationException
                Label4.Text = "Service not found"
            End Try
        End Using


        ' Lists every adapter and stops at the first whose Name contains the adapter string; if
        ' none matches, Label5 keeps its previous text.
        Dim moSearcher As New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_NetworkAdapter")

        For Each moNic As System.Management.ManagementObject In moSearcher.Get()
            If moNic("Name").ToString().Contains("Cisco Systems VPN Adapter") = True Then

                Label5.Text = "Network adapter: " & moNic("Name").ToString()
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Runs msiexec with /fa, which forces all files of the package to be reinstalled, and blocks
    ''' the calling thread until msiexec exits; MsiDir is appended unquoted, so the path must
    ''' contain no spaces, which holds for each fixed path assigned to it.
    ''' </summary>
    Function Run_msi()
        Dim msiProcess As New Process
        msiProcess.StartInfo.FileName = "msiexec"

        msiProcess.StartInfo.Arguments = "/fa " & MsiDir


        msiProcess.Start()
        msiProcess.WaitForExit()
        Console.WriteLine(msiProcess.ExitCode)

    End Function


    ''' <summary>
    ''' Opens the key writable under HKLM, which needs administrator rights; returns -1 when the key
    ''' does not exist.
    ''' </summary>
    Function Repair_Reg()
        Dim TheSubKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\CVirtA", True)
        ' Check to see if the Subkey Exists 
        If TheSubKey Is Nothing Then
            ' Return -1 if SubKey does not exist 
            Return -1
        Else
            Dim R As Integer = 0
            Dim displayName As String = ""
            If Not TheSubKey Is Nothing Then

                ' A missing DisplayName yields the empty default, InStr then returns 0 and nothing
                ' is written.
                displayName = TheSubKey.GetValue("DisplayName", "")
                ' InStr is 1-based and case-sensitive here; with a four-character prefix such as
                ' "abc;" before the adapter name it returns 5, and Mid(displayName, 5) keeps the
                ' text from the adapter name to the end.
                R = InStr(displayName, "Cisco Systems VPN Adapter", CompareMethod.Binary)
                If R > 0 Then
                    TheSubKey.SetValue("DisplayName", Mid(displayName, R))
                End If
                TheSubKey.Close()
            End If
        End If


    End Function

    ''' <summary>
    ''' Starts the service only when it is Stopped; in any other state it just waits up to 30
    ''' seconds for Running. A missing service or a timeout is written to the console and not
    ''' rethrown, so Call_Repairs goes on to the next step.
    ''' </summary>
    Function Start_Service()
        Using sc As New ServiceProcess.ServiceController("CVPND")
            Try
                If sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    sc.Start()
                End If
                sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
                Console.WriteLine(sc.Status.ToString)
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ServiceProcess.TimeoutException
                Console.WriteLine(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Enables the first adapter whose name contains the adapter string; the search and the enable
    ''' call each catch ManagementException and show its message.
    ''' </summary>
    Private Function EnableNetworkAdapter() As System.Collections.Generic.List(Of String)
        Try
            Dim moSearcher As New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_NetworkAdapter")

            For Each moNic As System.Management.ManagementObject In moSearcher.Get()
                If moNic("Name").ToString().Contains("Cisco Systems VPN Adapter") = True Then
                    ' Win32_NetworkAdapter reports DeviceID as a string; CInt converts it, and
                    ' SetNetworkCardStatus formats it back into the object path.
                    SetNetworkCardStatus(CInt(moNic("DeviceID")), True)
                    Exit For
                End If
            Next
        Catch ex As System.Management.ManagementException
            MessageBox.Show("An error occurred while querying for WMI data: " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Builds the WMI object path from the id, so nicId 7 gives Win32_NetworkAdapter.DeviceID='7',
    ''' and invokes the enable or disable method on that adapter.
    ''' </summary>
    Private Sub SetNetworkCardStatus(ByVal nicId As Integer, ByVal enabled As Boolean)
        Try
            Dim nic As New System.Management.ManagementObject("root\CIMV2", String.Format("Win32_NetworkAdapter.DeviceID='{0}'", nicId.ToString()), Nothing)
            Dim methodName As String = CStr(IIf(enabled, "enable", "disable"))
            nic.InvokeMethod(methodName, Nothing, Nothing)
        Catch ex As System.Management.ManagementException
            MessageBox.Show("An error occurred while trying to execute the WMI method: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on the worker thread T1. CreateDirectory does nothing when a folder already exists, and
    ''' each DownloadFile overwrites its target file. The files download one after another, and any
    ''' exception stops the remaining downloads, shows the message in the status bar and skips the
    ''' repairs.
    ''' </summary>
    Sub Get_files()
        Try

            If is64 = True Then
                Dim newFolder As String = ""
                System.IO.Directory.CreateDirectory("C:\CVPNC")
                newFolder = "C:\CVPNC\"
                System.IO.Directory.CreateDirectory("C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9")
                Dim installDir As String = "C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9\"
                ' The first package is saved to the root folder, not to installDir.
                Dim link As String = "http://support.vendor.example/pub/CVPNC/dneupdate64.msi" ' url here 
                Dim path As String = newFolder & "dneupdate64.msi" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using

                link = "http://support.vendor.example/pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_fc.mst" ' url here 
                path = installDir & "vpnclient_fc.mst" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_jp.mst" ' url here 
                path = installDir & "vpnclient_jp.mst" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.exe" ' url here 
                path = installDir & "vpnclient_setup.exe" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.txt" ' url here 
                path = installDir & "vpnclient_setup.ini" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.msi" ' url here 
                path = installDir & "vpnclient_setup.msi" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.pdf" ' url here 
                path = installDir & "vpnclient_setup.pdf" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.sms" ' url here 
                path = installDir & "vpnclient_setup.sms" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
            Else
                Dim newFolder As String = ""
                System.IO.Directory.CreateDirectory("C:\CVPNC")
                newFolder = "C:\CVPNC\"
                System.IO.Directory.CreateDirectory("C:\CVPNC\vpnclient-win-msi-5.0.07.0410-k9")
                Dim installDir As String = "C:\CVPNC\vpnclient-win-msi-5.0.07.0410-k9\"
                ' The first package is saved to the root folder, not to installDir, as in the
                ' 64-bit branch.
                Dim link As String = "http://support.vendor.example/pub/CVPNC/dneupdate.msi" ' url here 
                Dim path As String = newFolder & "dneupdate.msi" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using

                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/vpnclient_fc.mst" ' url here 
                path = installDir & "vpnclient_fc.mst" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using

                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/vpnclient_jp.mst" ' url here 
                path = installDir & "vpnclient_jp.mst" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()

                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/vpnclient_setup.exe" ' url here 
                path = installDir & "vpnclient_setup.exe" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using

                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/vpnclient_setup.ini" ' url here 
                path = installDir & "vpnclient_setup.ini" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/vpnclient_setup.msi" ' url here 
                path = installDir & "vpnclient_setup.msi" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/vpnclient_setup.pdf" ' url here 
                path = installDir & "vpnclient_setup.pdf" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/vpnclient_setup.sms" ' url here 
                path = installDir & "vpnclient_setup.sms" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/DelayInst.exe" ' url here 
                path = installDir & "DelayInst.exe" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/installservice.exe" ' url here 
                path = installDir & "installservice.exe" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using
                link = "http://support.vendor.example/pub/CVPNC/vpnclient-win-msi-5.0.07.0440-k9/sig.dat" ' url here 
                path = installDir & "sig.dat" ' path where it will be saved 
                AddTbx1("Downloading " & path)
                Using wc As New WebClient()
                    wc.DownloadFile(link, path)
                End Using


            End If
            ' Detects the folder again after downloading so that DirFound and MsiDir are set even
            ' when the form loaded without the folder; Run_msi depends on MsiDir.
            is64 = Environment.Is64BitOperatingSystem

            If is64 = True Then
                If Directory.Exists("C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9") Then
                    DirFound = True
                    MsiDir = "C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9\vpnclient_setup.msi"
                End If
            Else
                ' This folder was created earlier in this method, so on a 32-bit OS the check
                ' succeeds whenever the downloads completed.
                If Directory.Exists("C:\CVPNC\vpnclient-win-msi-5.0.07.0410-k9") Then
                    DirFound = True
                    MsiDir = "C:\CVPNC\vpnclient-win-msi-5.0.07.0410-k9\vpnclient_setup.msi"

                End If
            End If


        Catch ex As Exception
            AddTbx1("Downloading failed: " & ex.Message)
            Exit Sub
        End Try
        ' Reached only when every download and the folder check completed without an exception.
        AddTbx1("Downloading finished")

        ' Still on the worker thread, so the msiexec wait, the sleeps and the service wait do not
        ' freeze the form.
        Call_Repairs()
    End Sub


    ''' <summary>
    ''' Can be called from any thread: from the worker it re-posts itself through the synchronous
    ''' Invoke and waits. StatusStrip1 is checked because a ToolStripStatusLabel is not a Control
    ''' and has no InvokeRequired; each call replaces the previous text.
    ''' </summary>
    Private Sub AddTbx1(ByVal item1 As String)
        If Me.StatusStrip1.InvokeRequired Then
            Dim d As New AddItemCallBack1(AddressOf AddTbx1)
            Me.StatusStrip1.Invoke(d, New Object() {item1})
        Else
            ToolStripStatusLabel1.Text = item1
        End If
    End Sub


    'Dangerous code. Use with care
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' When no installer folder exists, files are downloaded straight away; otherwise MainDir
        ' is deleted first so the download starts from an empty tree.
        If DirFound = False Then

            T1 = New Threading.Thread(AddressOf Get_files)
            T1.Start()

        Else
            Try
                ' The recursive delete removes the whole tree, including the root-level package;
                ' on an IO or access error a message is shown and no download starts.
                Directory.Delete(MainDir, True)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                MessageBox.Show("An error occurred while deleting " & MainDir & ": " & ex.Message)
                Exit Sub
            End Try

            T1 = New Threading.Thread(AddressOf Get_files)
            T1.Start()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread after a complete download. Steps run in a fixed order with
    ''' 1.5-second pauses between them, and their return values are ignored. Labels are refreshed
    ''' before and after the steps.
    ''' </summary>
    Private Sub Call_Repairs()
        ' Invoke blocks until update_fields has finished on the UI thread, so the labels show the
        ' state before the repair steps begin.
        Me.Invoke(New Action(AddressOf update_fields))
        AddTbx1("Repairing installation...")
        Run_msi()
        AddTbx1("Repairing registry...")
        Threading.Thread.Sleep(1500)
        Repair_Reg()
        AddTbx1("Starting Service...")
        Threading.Thread.Sleep(1500)
        Start_Service()
        AddTbx1("Enabling Network Adapter...")
        Threading.Thread.Sleep(1500)
        EnableNetworkAdapter()
        AddTbx1("Finished")
        ' Final refresh so the labels show the registry value, service status and adapter after
        ' all steps have run.
        Me.Invoke(New Action(AddressOf update_fields))
    End Sub
End Class
