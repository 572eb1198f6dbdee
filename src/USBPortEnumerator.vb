Imports Microsoft.Win32

Module USBPortEnumerator

    ''' <summary>
    ''' The COM port names of the USB devices with that vendor and product id, read from the device
    ''' registry (USB\VID_0403&amp;PID_6015\..., FTDIBUS\VID_0403+PID_6015+...\...). Mono keeps key
    ''' names in lower case, so names are compared without case.
    ''' </summary>
    Public Function GetCOMPortNumberForUSBDevice(ByVal VID As String, ByVal PID As String) As Collection

        Dim ports As New Collection
        For Each port In SerialPorts()
            If InStr(port(0), "VID_" & VID, CompareMethod.Text) > 0 AndAlso InStr(port(0), "PID_" & PID, CompareMethod.Text) > 0 Then ports.Add(port(1))
        Next
        Return ports

    End Function

    ''' <summary>
    ''' Every device instance under HKLM\SYSTEM\CurrentControlSet\Enum whose "Device Parameters"
    ''' hold a PortName: its key path below Enum, and that PortName.
    ''' </summary>
    Public Function SerialPorts() As List(Of String())

        Dim ports As New List(Of String())
        Dim enumKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum")
        If enumKey Is Nothing Then Return ports

        For Each bus In enumKey.GetSubKeyNames
            For Each device In enumKey.OpenSubKey(bus).GetSubKeyNames
                For Each instance In enumKey.OpenSubKey(bus & "\" & device).GetSubKeyNames
                    Dim params As RegistryKey = enumKey.OpenSubKey(bus & "\" & device & "\" & instance & "\Device Parameters")
                    If params IsNot Nothing AndAlso params.GetValue("PortName") IsNot Nothing Then
                        ports.Add({bus & "\" & device & "\" & instance, params.GetValue("PortName")})
                    End If
                Next
            Next
        Next
        Return ports

    End Function

End Module
