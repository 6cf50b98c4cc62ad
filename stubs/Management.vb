' Stand-in for WMI (System.Management), which Mono does not implement. It answers the query for
' Win32_NetworkAdapterConfiguration from this machine's network interfaces: one object for each
' adapter that has a MAC address, with "MacAddress" written as WMI writes it and "IPEnabled".
Imports System.Net.NetworkInformation

Namespace System.Management

    Public Class ManagementObjectSearcher
        Public Sub New(queryString As String)
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim found As New ManagementObjectCollection()
            For Each adapter In NetworkInterface.GetAllNetworkInterfaces()
                Dim mac = adapter.GetPhysicalAddress().GetAddressBytes()
                If Not mac.Any(Function(b) b <> 0) Then Continue For
                found.Add(New ManagementObject From {
                    {"MacAddress", String.Join(":", mac.Select(Function(b) b.ToString("X2")))},
                    {"IPEnabled", adapter.GetIPProperties().UnicastAddresses.Count > 0}})
            Next
            Return found
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Inherits Dictionary(Of String, Object)
    End Class

End Namespace
