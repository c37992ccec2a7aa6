Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Tests in the "Form1" collection share one VendorServerFixture and never run in parallel with
''' each other. This matters because the registry store, the current folder and the environment
''' variables all belong to the whole process.
''' </summary>
<Collection("Form1")>
Public Class RepairTests

    Private Const InstallDir As String = "C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9\"

    Private ReadOnly vendor As VendorServerFixture

    ''' <summary>
    ''' xUnit builds a new instance for each test, so Seed gives every test a fresh registry copy
    ''' and work folder, while the server fixture stays shared.
    ''' </summary>
    Public Sub New(vendor As VendorServerFixture)
        Me.vendor = vendor
        TestMachine.Seed()
    End Sub

    ' Where Get_files saves each file that it asks the server for.
    Private Shared Function SavedAs(file As String) As String
        ' The server's .txt is expected to be saved as .ini.
        ' "pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.txt" maps to InstallDir &
        ' "vpnclient_setup.ini", and "pub/CVPNC/dneupdate64.msi" maps to
        ' "C:\CVPNC\dneupdate64.msi".
        Dim name = Path.GetFileName(file).Replace("vpnclient_setup.txt", "vpnclient_setup.ini")
        Return If(file.Contains("-k9/"), InstallDir, "C:\CVPNC\") & name
    End Function

    <Fact>
    Public Sub Repair_downloads_the_installer_repairs_it_and_mends_the_machine()
        vendor.Serve()
        ' The adapter name is read before the repair so the test can check afterwards that
        ' CVirtA's DisplayName was set to it.
        Dim adapterName = TestMachine.GetValue(TestMachine.VpnAdapterKey, "DriverDesc")
        Using form = TestMachine.ShowForm()
            Dim status = CType(form.Controls("StatusStrip1"), StatusStrip).Items(0)
            CType(form.Controls("Button1"), Button).PerformClick()
            Dim seen As New List(Of String)
            Dim deadline = DateTime.Now.AddSeconds(60)
            ' The last update_fields comes after "Finished": wait for its Label4 as well.
            Do Until (status.Text = "Finished" AndAlso form.Controls("Label4").Text = "Service Running") OrElse DateTime.Now > deadline
                ' The form is shown without a message loop of its own, so DoEvents pumps it.
                ' Sampling the status each pass lets the test see intermediate texts. If the
                ' 60-second deadline passes, the loop ends and the asserts below fail rather than
                ' hang.
                Application.DoEvents()
                seen.Add(status.Text)
                Threading.Thread.Sleep(20)
            Loop

            Assert.Equal("Finished", status.Text)
            ' The window goes on answering while the repair runs.
            Assert.Contains("Starting Service...", seen)
            For Each file In VendorServerFixture.X64Files
                ' Each served file contains its own path, so this one comparison shows the file
                ' was both fetched and saved under the expected name.
                Assert.Equal(file, IO.File.ReadAllText(SavedAs(file)))
            Next
            Dim msiexec = IO.File.ReadAllText("msiexec.log")
            Assert.Contains("/fa", msiexec)
            Assert.Contains("vpnclient_setup.msi", msiexec)
            Assert.Equal(adapterName, TestMachine.GetValue(TestMachine.CVirtAKey, "DisplayName"))
            Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, New ServiceProcess.ServiceController("CVPND").Status)
            Assert.Equal(1, TestMachine.GetValue(TestMachine.VpnAdapterKey, "NetEnabled"))
            Assert.Equal("Installation Dir found", form.Controls("Label2").Text)
            Assert.Equal("Registry Key: " & adapterName, form.Controls("Label3").Text)
            Assert.Equal("Service Running", form.Controls("Label4").Text)
        End Using
    End Sub

    <Fact>
    Public Sub Repair_Reg_leaves_a_missing_key_or_a_name_without_the_adapter_alone()
        Using form As New CVPNC_repair.Form1()
            Using key = Registry.LocalMachine.OpenSubKey(TestMachine.CVirtAKey, True)
                key.SetValue("DisplayName", "@oem8.inf,%CVirtA_Desc%;Another adapter")
            End Using
            ' The form is built but never shown, and the method is called directly.
            form.Repair_Reg()
            Assert.Equal("@oem8.inf,%CVirtA_Desc%;Another adapter", TestMachine.GetValue(TestMachine.CVirtAKey, "DisplayName"))

            Registry.LocalMachine.DeleteSubKeyTree(TestMachine.CVirtAKey)
            Assert.Equal(-1, form.Repair_Reg())
        End Using
    End Sub

    <Fact>
    Public Sub A_file_missing_on_the_server_stops_the_downloads_and_the_repairs()
        ' X64Files(3) is vpnclient_setup.exe. Index 2 must exist and index 4 must not, which shows
        ' that downloads run in array order and stop at the first failure.
        Dim missing = VendorServerFixture.X64Files(3)
        vendor.Serve(missing)
        Using form = TestMachine.ShowForm()
            Dim status = CType(form.Controls("StatusStrip1"), StatusStrip).Items(0)
            form.Get_files()

            Assert.True(IO.File.Exists(SavedAs(VendorServerFixture.X64Files(2))))
            Assert.False(IO.File.Exists(SavedAs(VendorServerFixture.X64Files(4))))
            Assert.StartsWith("Downloading failed: ", status.Text)
            Assert.False(IO.File.Exists("msiexec.log"))
        End Using
    End Sub

    <Fact>
    Public Sub Start_Service_gives_up_on_a_stuck_or_missing_service()
        Using form As New CVPNC_repair.Form1()
            Using key = Registry.LocalMachine.OpenSubKey(TestMachine.CVPNDKey, True)
                key.SetValue("Status", ServiceProcess.ServiceControllerStatus.StartPending, RegistryValueKind.DWord)
            End Using
            Assert.True(Threading.Tasks.Task.Run(Sub() form.Start_Service()).Wait(TimeSpan.FromSeconds(60)))

            Registry.LocalMachine.DeleteSubKeyTree(TestMachine.CVPNDKey)
            form.Start_Service()
        End Using
    End Sub

End Class
