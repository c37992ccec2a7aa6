Imports Microsoft.Win32
Imports Xunit

<Collection("Form1")>
Public Class StatusTests

    <Fact>
    Public Sub Shows_the_state_of_the_broken_installation()
        TestMachine.Seed()
        Using form = TestMachine.ShowForm()
            Assert.Equal("x64 OS", form.Controls("Label1").Text)
            Assert.Equal("Installation Dir missing", form.Controls("Label2").Text)
            Assert.Equal("Registry Key: " & TestMachine.GetValue(TestMachine.CVirtAKey, "DisplayName"), form.Controls("Label3").Text)
            Assert.Equal("Service Stopped", form.Controls("Label4").Text)
            Assert.Equal("Network adapter: " & TestMachine.GetValue(TestMachine.VpnAdapterKey, "DriverDesc"), form.Controls("Label5").Text)
        End Using
    End Sub

    <Fact>
    Public Sub Shows_a_missing_registry_key_and_a_found_installation_folder()
        TestMachine.Seed()
        Registry.LocalMachine.DeleteSubKeyTree(TestMachine.CVirtAKey)
        IO.Directory.CreateDirectory("C:\CVPNC\vpnclient-winx64-msi-5.0.07.0440-k9")
        Using form = TestMachine.ShowForm()
            Assert.Equal("Registry key Not Found", form.Controls("Label3").Text)
            Assert.Equal("Installation Dir found", form.Controls("Label2").Text)
        End Using
    End Sub

End Class
