Imports System.Net.NetworkInformation

''' <summary>
''' The machine's fingerprint that a login sends as its MAC address: the physical address of the
''' first network adapter that is up and is not a loopback, or an empty string when there is none.
''' </summary>
Friend NotInheritable Class FingerPrint
    Public Shared ReadOnly Property Value() As String
        Get
            For Each loAdapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If loAdapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso loAdapter.OperationalStatus = OperationalStatus.Up Then
                    Return loAdapter.GetPhysicalAddress().ToString()
                End If
            Next
            Return ""
        End Get
    End Property
End Class
