' Builds a machine-derived identifier by querying WMI for the processor ID, the BIOS serial
' number, the MAC address of an IP-enabled network adapter and the serial of the C: volume.
' GetUserId joins these four strings in that fixed order and returns the joined string's hash code
' as text, so a change in any part, or in the order, changes the result. Each helper catches every
' exception and returns its own fixed placeholder, so a failing query still yields an ID.
Imports System.Management
Namespace PayPalCSVSpace
    Public Class UserId
        Public Function GetUserId() As String
            ' GetHashCode gives an Integer, so the returned text is a signed whole number that may
            ' be negative.
            Return $"{GetProcessorId()}{GetBIOSId()}{GetMACAddress()}{GetVolumeSerial("C")}".GetHashCode
        End Function

        Private Function GetProcessorId() As String
            Dim strProcessorId = String.Empty
            Try
                Dim query As SelectQuery = New SelectQuery("Win32_processor")
                Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
                Dim info As ManagementObject
                ' With several processors each pass overwrites the value, so the last instance
                ' wins; if no instances are returned, the result is an empty string.
                For Each info In search.Get()
                    strProcessorId = info("processorId").ToString()
                Next
            Catch ex As Exception
                Return "Un-Known PID"
            End Try
            Return strProcessorId
        End Function

        Private Function GetBIOSId() As String
            Dim strSerialNumber = String.Empty
            Try
                Dim query As SelectQuery = New SelectQuery("Win32_BIOS")
                Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
                Dim info As ManagementObject
                For Each info In search.Get()
                    strSerialNumber = info("SerialNumber").ToString()
                Next
            Catch ex As Exception
                Return "Un-Known BID"
            End Try
            ' The OEM placeholder serial is replaced by a fixed marker.
            Return If(strSerialNumber = "To be filled by O.E.M.", "Not-Filed", strSerialNumber)
        End Function

        Private Function GetMACAddress() As String
            Dim MACAddress = String.Empty
            Try
                Dim mc As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
                Dim moc As ManagementObjectCollection = mc.GetInstances()
                For Each mo As ManagementObject In moc
                    ' Only the first IP-enabled adapter is used; once MACAddress is non-empty,
                    ' later adapters are skipped.
                    If (MACAddress?.Length = 0) Then
                        If CBool(mo("IPEnabled")) Then
                            MACAddress = mo("MacAddress").ToString()
                        End If
                        mo.Dispose()
                    End If
                    ' Strips colons, so "00:1A:2B" becomes "001A2B".
                    MACAddress = MACAddress.Replace(":", String.Empty)
                Next
            Catch ex As Exception
                Return "Un-Known MAddr"
            End Try
            Return If(MACAddress = "To be filled by O.E.M.", "Not-Filed", MACAddress)
        End Function

        Private Function GetVolumeSerial(ByVal Optional strDriveLetter As String = "C") As String
            Try
                Dim MacAddress As ManagementObject = New ManagementObject(String.Format("win32_logicaldisk.deviceid=""{0}:""", strDriveLetter))
                MacAddress.[Get]()
                ' When the serial equals the OEM placeholder, the disk's Model property is
                ' returned instead.
                Return If(MacAddress("VolumeSerialNumber").ToString() = "To be filled by O.E.M.", MacAddress("Model").ToString(), MacAddress("VolumeSerialNumber").ToString())
            Catch ex As Exception
                Return "Un-Known VolSer"
            End Try
        End Function
    End Class
End Namespace
