' Stand-in for Windows Management Instrumentation (WMI), for machines without it (Mono's
' System.Management throws NotImplementedException). It knows one class, Win32_NetworkAdapter,
' read from where Windows keeps network adapters: each subkey NNNN of the class key below is one
' adapter, Name = its DriverDesc value, DeviceID = NNNN as a number. Enable and Disable set its
' NetEnabled DWORD to 1 or 0.
Imports Microsoft.Win32

Namespace System.Management

    Public Class ManagementException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementBaseObject

        Friend ReadOnly Properties As New Dictionary(Of String, Object)

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Properties(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Friend Const AdapterClass As String = "Win32_NetworkAdapter"
        Friend Const AdaptersKey As String = "SYSTEM\CurrentControlSet\Control\Class\{4D36E972-E325-11CE-BFC1-08002BE10318}"

        Private ReadOnly path As String

        ''' <summary>
        ''' The scope and options arguments are ignored in this stub, where the library uses them to
        ''' connect.
        ''' </summary>
        Public Sub New(scopeString As String, pathString As String, options As Object)
            path = pathString
        End Sub

        Public Function InvokeMethod(methodName As String, inParameters As ManagementBaseObject, options As Object) As ManagementBaseObject
            Dim match = Text.RegularExpressions.Regex.Match(path, "^" & AdapterClass & "\.DeviceID='(\d+)'$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim deviceId = If(match.Success, CInt(match.Groups(1).Value), -1)
            Using key = Registry.LocalMachine.OpenSubKey(AdaptersKey & "\" & deviceId.ToString("0000"), True)
                If key Is Nothing Then Throw New ManagementException("Not found: " & path)
                Select Case methodName.ToLowerInvariant()
                    Case "enable"
                        key.SetValue("NetEnabled", 1, RegistryValueKind.DWord)
                    Case "disable"
                        key.SetValue("NetEnabled", 0, RegistryValueKind.DWord)
                    Case Else
                        Throw New ManagementException("Method not found: " & methodName)
                End Select
            End Using
            ' This returns an object with no properties, unlike WMI, whose Enable and Disable
            ' return a ReturnValue. Reading any property of it throws KeyNotFoundException here
            ' rather than ManagementException.
            Return New ManagementBaseObject()
        End Function
    End Class

    Public Class ManagementObjectSearcher

        Private ReadOnly scope As String
        Private ReadOnly query As String

        Public Sub New(scope As String, queryString As String)
            Me.scope = scope
            query = queryString
        End Sub

        ''' <summary>
        ''' Only this one query string is accepted, where WMI takes any WQL, and the result is a
        ''' List rather than a ManagementObjectCollection.
        ''' </summary>
        Public Function [Get]() As List(Of ManagementObject)
            If Not String.Equals(query.Trim(), "SELECT * FROM " & ManagementObject.AdapterClass, StringComparison.OrdinalIgnoreCase) Then
                Throw New ManagementException("Invalid class: " & query)
            End If
            Dim adapters As New List(Of ManagementObject)
            Using classKey = Registry.LocalMachine.OpenSubKey(ManagementObject.AdaptersKey)
                If classKey Is Nothing Then Return adapters
                For Each subKeyName In classKey.GetSubKeyNames()
                    Dim deviceId = CInt(subKeyName).ToString()
                    Dim adapter As New ManagementObject(scope, String.Format("{0}.DeviceID='{1}'", ManagementObject.AdapterClass, deviceId), Nothing)
                    Using adapterKey = classKey.OpenSubKey(subKeyName)
                        adapter.Properties("Name") = adapterKey.GetValue("DriverDesc")
                    End Using
                    adapter.Properties("DeviceID") = deviceId
                    adapters.Add(adapter)
                Next
            End Using
            Return adapters
        End Function
    End Class

End Namespace
