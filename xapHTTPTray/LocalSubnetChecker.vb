' Decides whether a remote address is on the same local network as a given local address. For IPv4
' it looks for the local address among the unicast addresses of interfaces that are up, takes that
' entry's mask, and compares both addresses after masking through IsInSameSubnet and
' GetNetworkAddress. For IPv6 it only checks that both addresses are link-local. Any exception is
' logged and the answer becomes False.
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation

Public Class LocalSubnetChecker
    ''' <summary>
    ''' A private constructor with only Shared members means callers never create an instance.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CheckIsLocalSubnet(ByVal localIPAddress As IPAddress, ByVal remoteIPAddress As IPAddress) As Boolean
        Try

            ' Only the remote family picks the branch; an IPv6 local address never equals an IPv4
            ' interface entry, so that pairing ends in False.
            If remoteIPAddress.AddressFamily = AddressFamily.InterNetwork Then
                Dim netIFList() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
                For i As Integer = 0 To netIFList.Length - 1
                    Dim netIF As NetworkInterface = netIFList(i)
                    If netIF.OperationalStatus = OperationalStatus.Up Then
                        Dim ipInfoCollection As UnicastIPAddressInformationCollection = netIF.GetIPProperties().UnicastAddresses
                        If Not (ipInfoCollection Is Nothing) Then
                            For Each ipInfo As UnicastIPAddressInformation In ipInfoCollection
                                ' Only the interface entry holding exactly the local address
                                ' supplies the mask; a match returns at once, otherwise the search
                                ' continues through the remaining interfaces.
                                If localIPAddress.Equals(ipInfo.Address) Then
                                    If Not (ipInfo.IPv4Mask Is Nothing) _
                                     AndAlso Not ipInfo.IPv4Mask.Equals(IPAddress.None) Then
                                        If IsInSameSubnet(localIPAddress, remoteIPAddress, ipInfo.IPv4Mask) = True Then
                                            Return True
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            ElseIf remoteIPAddress.AddressFamily = AddressFamily.InterNetworkV6 Then
                ' Both addresses only need to be link-local; no prefix is compared.
                If localIPAddress.IsIPv6LinkLocal And remoteIPAddress.IsIPv6LinkLocal Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "CheckIsLocalSubnet ", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a 16-byte mask from a prefix length; for 60, seven bytes become 255 (56 bits), then
    ''' the remaining 4 give 255 &lt;&lt; 4 = 240, and the rest stay 0.
    ''' </summary>
    Private Shared Function GetIPv6SubnetMaskFromPrefixLength(ByVal PrefixLength As Integer) As IPAddress
        If PrefixLength > 128 OrElse PrefixLength < 0 Then
            Throw New ArgumentOutOfRangeException("PrefixLength")
        End If
        Dim maskAddressBytes() As Byte = New Byte(15) {}
        Dim index As Integer = 0
        Do While PrefixLength <> 0
            If PrefixLength <= 8 Then
                Dim octetValue As Byte = CByte(255)
                ' Shifting a Byte drops bits past the top, and Mod 8 keeps the count within 0 to
                ' 7, so 8 gives 255.
                octetValue = CByte((octetValue << CInt((8 - PrefixLength) Mod 8)))
                maskAddressBytes(index) = octetValue
                PrefixLength = 0
            Else
                maskAddressBytes(index) = CByte(255)
                PrefixLength -= 8
            End If

            index += 1
        Loop
        Dim maskAddress As New IPAddress(maskAddressBytes)
        Return maskAddress
    End Function

    ' Find network address in address given the correct Subnet mask
    Private Shared Function GetNetworkAddress(ByVal address As IPAddress, ByVal SubnetMask As IPAddress) As IPAddress
        Dim addressBytes() As Byte = address.GetAddressBytes()
        Dim SubnetMaskBytes() As Byte = SubnetMask.GetAddressBytes()
        ' An IPv4 address (4 bytes) paired with an IPv6 mask (16 bytes), or the reverse, is
        ' rejected here.
        If addressBytes.Length <> SubnetMaskBytes.Length Then
            Throw New ArgumentException("Lengths of IP address and Subnet mask do not match.")
        End If
        Dim broadcastAddress(addressBytes.Length - 1) As Byte
        For i As Integer = 0 To broadcastAddress.Length - 1
            broadcastAddress(i) = CByte(addressBytes(i) And (SubnetMaskBytes(i)))
        Next
        Return New IPAddress(broadcastAddress)
    End Function

    ' Compare two addresses to see if they are on the same network
    Private Shared Function IsInSameSubnet(ByVal address As IPAddress, ByVal address2 As IPAddress, ByVal SubnetMask As IPAddress) As Boolean
        If address Is Nothing Then
            Throw New ArgumentNullException("address")
        ElseIf address2 Is Nothing Then
            Throw New ArgumentNullException("address2")
        ElseIf SubnetMask Is Nothing Then
            Throw New ArgumentNullException("SubnetMask")
        End If
        Dim network1 As IPAddress = GetNetworkAddress(address, SubnetMask)
        Dim network2 As IPAddress = GetNetworkAddress(address2, SubnetMask)
        Return network1.Equals(network2)
    End Function
End Class
