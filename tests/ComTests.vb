Imports System.IO
Imports Xunit

''' <summary>/com through the serial dongle stand-in on COM3 (stubs/dongle).</summary>
Public Class ComTests

    <Fact>
    Public Sub ComNumberOpensPortAndRelaysLines()
        Using hub As New Hub
            Using client As New Client("/com3")
                Assert.True(hub.Prints("Open port COM3"))
                client.Send("01030C00" & vbCrLf)
                Assert.Equal("040E0401030C00" & vbCr, client.Receive())
            End Using
            Assert.True(hub.Prints("Close port COM3"))

            ' A port that does not open leaves no back end after the last one: reset gets the error status.
            Using client As New Client("/com7")
                Assert.Equal("040F0401030C03", client.Ask("01030C00", "04"))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' /com alone: interfaces.txt, else a 0403:6015 device in the registry, else the WMI query for
    ''' 0483:5740 (the stand-in in stubs/GetObject.vb), else nothing opens.
    ''' </summary>
    <Theory>
    <InlineData("interfaces.txt", "Open port COM3")>
    <InlineData("ftdibus\vid_0403+pid_6015+a1b2c3\0000", "Open port COM3")>
    <InlineData("usb\vid_0483&pid_5740\6&12345&0&1", "Open port COM3")>
    <InlineData("usb\vid_1234&pid_5678\1", "Not found iNode USB !")>
    Public Sub ComFindsPort(device As String, printed As String)
        Dim setup = Sub(folder As String)
                        If device = "interfaces.txt" Then
                            File.WriteAllText(Path.Combine(folder, device), "COM3" & vbLf)
                        Else
                            Dim key As String = Path.Combine(folder, "registry/LocalMachine/system/currentcontrolset/enum", device.Replace("\"c, "/"c), "device parameters")
                            Directory.CreateDirectory(key)
                            File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""PortName"" type=""string"">COM3</value></values>")
                        End If
                    End Sub
        Using hub As New Hub(setup), client As New Client("/com")
            Assert.True(hub.Prints(printed))
            Assert.DoesNotContain("Cannot open", hub.Printed)
        End Using
    End Sub

End Class
