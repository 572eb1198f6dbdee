' Stand-in for WMI (GetObject("winmgmts:...")), which Mono lacks: built into the hub only where
' the build is not on Windows, so that the unqualified GetObject in Module1.Serial.vb binds here and
' not to the VB runtime's. ExecQuery serves Win32_SerialPort alone, from the device registry that
' USBPortEnumerator reads: PNPDeviceID is the instance's key path, upper case as on Windows,
' DeviceID its PortName.
Module WmiStandIn

    Public Function GetObject(ByVal path As String) As Object
        Return New WmiService
    End Function

    Public Class WmiService
        Public Function ExecQuery(ByVal query As String) As Object
            Dim ports As New List(Of Win32SerialPort)
            For Each port In USBPortEnumerator.SerialPorts()
                ports.Add(New Win32SerialPort With {.PNPDeviceID = port(0).ToUpper, .DeviceID = port(1)})
            Next
            Return ports
        End Function
    End Class

    Public Class Win32SerialPort
        Public PNPDeviceID As String
        Public DeviceID As String
    End Class

End Module
