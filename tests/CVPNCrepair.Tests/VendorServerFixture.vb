Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports Xunit

' Starts the vendor server stand-in once for the form tests, on a free port, serving Folder, and
' points the program at it as http_proxy (Mono reads that once a process), with stubs/ first on
' PATH for msiexec. Stops it at the end.
Public Class VendorServerFixture
    Implements IDisposable

    Public Shared ReadOnly X64Files As String() = {
        "pub/CVPNC/dneupdate64.msi",
        "pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_fc.mst",
        "pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_jp.mst",
        "pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.exe",
        "pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.txt",
        "pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.msi",
        "pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.pdf",
        "pub/CVPNC/vpnclient-winx64-msi-5.0.07.0440-k9/vpnclient_setup.sms"}

    Public ReadOnly Folder As String = TestMachine.NewFolder()
    Private ReadOnly server As Process

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" {2}",
            Path.Combine(TestMachine.Stubs, "VendorServer", "bin", "Debug", "net48", "VendorServer.exe"), Folder, port)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
        Environment.SetEnvironmentVariable("PATH", TestMachine.Stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ' Serves the x64 files, each with its own path as content, but for those left out.
    Public Sub Serve(ParamArray leftOut As String())
        Directory.Delete(Folder, True)
        For Each file In X64Files.Except(leftOut)
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Folder, file)))
            IO.File.WriteAllText(Path.Combine(Folder, file), file)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
    End Sub

End Class

<CollectionDefinition("Form1")>
Public Class Form1Collection
    Implements ICollectionFixture(Of VendorServerFixture)
End Class
