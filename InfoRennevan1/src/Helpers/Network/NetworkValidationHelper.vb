Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace Helpers.Network
    ''' <summary>
    ''' Provides helper methods for network validation, including checks for Wi-Fi and Ethernet connectivity.
    ''' </summary>
    Public Class NetworkValidationHelper

        ''' <summary>
        ''' Checks if Wi-Fi is enabled and operational.
        ''' </summary>
        ''' <returns>A boolean indicating whether Wi-Fi is enabled and operational.</returns>
        Public Shared Function IsWifiEnabled() As Boolean
            ' Iterate through all network interfaces to find one with Wireless80211 type and Up status
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 AndAlso nic.OperationalStatus = OperationalStatus.Up Then
                    Return True
                End If
            Next
            ' Return false if no active Wi-Fi interface is found
            Return False
        End Function

        ''' <summary>
        ''' Checks if an Ethernet connection is active and functional.
        ''' </summary>
        ''' <returns>A boolean indicating whether an Ethernet connection is active and functional.</returns>
        Public Shared Function IsEthernetConnected() As Boolean
            ' Iterate through all network interfaces to find one with a supported Ethernet type and Up status
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus = OperationalStatus.Up Then
                    ' Check for supported Ethernet types
                    Select Case nic.NetworkInterfaceType
                        Case NetworkInterfaceType.Ethernet, NetworkInterfaceType.Ethernet3Megabit, NetworkInterfaceType.FastEthernetT, NetworkInterfaceType.FastEthernetFx, NetworkInterfaceType.GigabitEthernet
                            ' Validate IP assignment by checking for a gateway or valid IPv4 address
                            Dim ipProperties = nic.GetIPProperties()
                            If ipProperties.GatewayAddresses IsNot Nothing AndAlso ipProperties.GatewayAddresses.Count > 0 Then
                                ' Gateway found, indicating a connected network
                                Return True
                            End If
                            If ipProperties.UnicastAddresses IsNot Nothing Then
                                For Each unicast In ipProperties.UnicastAddresses
                                    If unicast.Address.AddressFamily = AddressFamily.InterNetwork Then ' Validate IPv4
                                        ' Ensure it's not an APIPA address (169.254.x.x)
                                        Dim ipBytes = unicast.Address.GetAddressBytes()
                                        If ipBytes(0) <> 169 OrElse ipBytes(1) <> 254 Then
                                            Return True ' Valid IPv4 address found
                                        End If
                                    End If
                                Next
                            End If
                    End Select
                End If
            Next
            ' Return false if no active or functional Ethernet interface is found
            Return False
        End Function
    End Class
End Namespace
