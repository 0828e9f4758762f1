' Writes a DeviceAddress as an XML element and reads it back. The None address becomes an empty
' None element, and any other address becomes an Ethernet element with ip and port attributes.
Imports System.Globalization
Imports System.Xml.Linq
Imports ZenroRo.Fensavan.Manager.Model

Namespace Serialization

    Friend Module DeviceAddressSerializer

        Public Function Serialize(address As DeviceAddress) As XElement
            ' Reference test: only the shared DeviceAddress.None instance is written as None.
            If address Is DeviceAddress.None Then
                Return <None/>
            End If
            Return <Ethernet ip=<%= address.Address %> port=<%= address.Port.ToString(CultureInfo.InvariantCulture) %>/>
        End Function

        Public Function Deserialize(element As XElement) As DeviceAddress
            If String.Equals(element.Name.LocalName, "None", StringComparison.Ordinal) Then
                Return DeviceAddress.None
            End If
            ' Any element not named None is read as Ethernet. The port uses the invariant culture
            ' on both sides, so port 5020 writes and reads as "5020" on any machine.
            Return New DeviceAddress(Net.IPAddress.Parse(element.@ip), UShort.Parse(element.@port, CultureInfo.InvariantCulture))
        End Function

    End Module

End Namespace
