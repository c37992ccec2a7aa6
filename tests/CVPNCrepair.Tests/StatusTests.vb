Imports Microsoft.Win32
Imports Xunit

<Collection("Form1")>
Public Class StatusTests

    <Fact>
    Public Sub Starts_with_the_state_of_the_broken_installation()
        ' This class has no constructor, so each test seeds the machine itself.
        TestMachine.Seed()
        Dim labels As String() = Nothing
        ' The program's entry point runs its message loop on this thread and blocks until the form
        ' closes. The WinForms timer ticks on that same loop about 100 ms in. It stops first so it
        ' fires only once, reads the labels of the first open form, and closes that form so Invoke
        ' returns.
        Using timer As New Timer() With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    timer.Stop()
                    Dim form = Application.OpenForms(0)
                    labels = {form.GetType().Name, form.Controls("Label1").Text, form.Controls("Label2").Text,
                              form.Controls("Label3").Text, form.Controls("Label4").Text, form.Controls("Label5").Text}
                    form.Close()
                End Sub
            timer.Start()
            ' The entry point is called with an empty argument array, as if the program were
            ' started with no arguments.
            GetType(CVPNC_repair.Form1).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
        End Using

        ' The expected registry key and adapter texts are built from the seeded values, so they
        ' follow whatever stubs/registry holds.
        Assert.Equal({"Form1", "x64 OS", "Installation Dir missing",
                      "Registry Key: " & TestMachine.GetValue(TestMachine.CVirtAKey, "DisplayName"), "Service Stopped",
                      "Network adapter: " & TestMachine.GetValue(TestMachine.VpnAdapterKey, "DriverDesc")}, labels)
    End Sub

    <Fact>
    Public Sub Shows_a_missing_registry_key_and_service_and_a_found_installation_folder()
        TestMachine.Seed()
        Registry.LocalMachine.DeleteSubKeyTree(TestMachine.CVirtAKey)
        Registry.LocalMachine.DeleteSubKeyTree(TestMachine.CVPNDKey)
        ' Only the folder is created, with no files in it, and the form is expected to report it
        ' as found.
        IO.Directory.CreateDirectory("C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9")
        Using form = TestMachine.ShowForm()
            Assert.Equal("Registry key Not Found", form.Controls("Label3").Text)
            Assert.Equal("Installation Dir found", form.Controls("Label2").Text)
            Assert.Equal("Service not found", form.Controls("Label4").Text)
        End Using
    End Sub

End Class
