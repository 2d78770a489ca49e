' Stand-in for the part of System.Management (WMI) that the program calls; Mono's throws
' NotImplementedException. It answers "SELECT * FROM <class> [WHERE <property> = '<value>']"
' from the devices the unit stand-in has plugged in right now: each announced line
' "<class>.<property>=<value>" is a property of that device's object of that class.
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementBaseObject
        Protected ReadOnly Properties As Dictionary(Of String, String)

        Friend Sub New(properties As Dictionary(Of String, String))
            Me.Properties = properties
        End Sub

        ''' <summary>
        ''' The property's value, or Nothing when the device does not report it.
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim value As String = Nothing
                Properties.TryGetValue(name, value)
                Return value
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Private ReadOnly Device As Dictionary(Of String, String)

        Friend Sub New(device As Dictionary(Of String, String), properties As Dictionary(Of String, String))
            MyBase.New(properties)
            Me.Device = device
        End Sub

        ''' <summary>
        ''' Only GetDeviceProperties: args(1) receives the device's Win32_PnPDeviceProperty objects.
        ''' </summary>
        Public Function InvokeMethod(methodName As String, args As Object()) As Object
            If methodName <> "GetDeviceProperties" Then Throw New ManagementException("Invalid method " & methodName)
            args(1) = New ManagementBaseObject() {New ManagementBaseObject(ClassOf(Device, "Win32_PnPDeviceProperty"))}
            Return 0
        End Function

        Friend Shared Function ClassOf(device As Dictionary(Of String, String), wmiClass As String) As Dictionary(Of String, String)
            Return device.Where(Function(p) p.Key.StartsWith(wmiClass & ".")).ToDictionary(Function(p) p.Key.Substring(wmiClass.Length + 1), Function(p) p.Value)
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly Query As Match

        Public Sub New(scope As String, queryString As String)
            Query = Regex.Match(queryString, "^SELECT \* FROM (\w+)(?: WHERE (\w+) = '([^']*)')?$", RegexOptions.IgnoreCase)
            If Not Query.Success Then Throw New ManagementException("Invalid query")
        End Sub

        Public Function [Get]() As List(Of ManagementObject)
            Dim found As New List(Of ManagementObject)
            For Each device In Devices.Plugged()
                Dim properties = ManagementObject.ClassOf(device, Query.Groups(1).Value)
                If properties.Count = 0 Then Continue For
                If Query.Groups(2).Success AndAlso Not (properties.ContainsKey(Query.Groups(2).Value) AndAlso properties(Query.Groups(2).Value) = Query.Groups(3).Value) Then Continue For
                found.Add(New ManagementObject(device, properties))
            Next
            Return found
        End Function
    End Class
End Namespace
