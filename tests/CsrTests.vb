Imports Xunit

''' <summary>/csr through btcli.exe (the stand-in in stubs/btcli).</summary>
Public Class CsrTests

    ' The connectable advertiser of the stand-in, as the tool prints it and little-endian as in HCI.
    Const Address As String = "4D3C2B1AF0D0"
    Const Connect As String = "010D2019" & "2800" & "2800" & "00" & "00" & Address & "00" & "0600" & "0600" & "0000" & "C800" & "0400" & "0600"

    <Fact>
    Public Sub CsrStartsToolAndAnswersResetIgnoringNonHex()
        Using hub As New Hub, client As New Client("/csr")
            Assert.True(hub.Prints("CSR USB: OK"))
            client.Send("010B20070140" & "0")
            client.Send("010B20070140" & "XY")
            client.Send("01030C00")
            Assert.Equal("040E0401030C00", client.Receive())
        End Using
    End Sub

    <Fact>
    Public Sub ScanReportsAdvertisersAsLeMetaEvents()
        Using hub As New Hub, client As New Client("/csr")
            Assert.Equal("040E04010B2000", client.Ask("010B2007" & "01" & "4000" & "4000" & "00" & "00", "04"))
            client.Send("010C20020100")
            Dim received As New List(Of String)
            For i = 1 To 4
                received.Add(client.Receive())
            Next
            Assert.Contains("040E04010C2000", received)
            Assert.Contains("043E1A02010000" & Address & "0F" & "02010609FF90820400E3050000" & "00C4", received)
            Assert.Contains("043E1502010400" & Address & "0A" & "070953656E736F72" & "00C4", received)
            Assert.Contains("043E1602010000" & "332211005A5A" & "0B" & "0201040503AABBCCDD" & "00B5", received)
            Assert.Equal("040E04010C2000", client.Ask("010C20020000", "04"))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectOnlyToConnectableAddress()
        Using hub As New Hub, client As New Client("/csr")
            client.Send(Connect.Replace(Address, "332211005A5A"))
            Assert.Equal("timeout", client.Receive(2000))
            Assert.Equal("043E0401000100", client.Ask(Connect, "04"))
        End Using
    End Sub

    <Fact>
    Public Sub GattReadsWritesAndForwardsNotifications()
        Using hub As New Hub, client As New Client("/csr")
            Assert.Equal("043E0401000100", client.Ask(Connect, "04"))

            ' Read by type, 16-bit (device name) and 128-bit UUID.
            Assert.Equal("0201000A00" & "09080100" & "53656e736f72", client.Ask("0201000700" & "08" & "0100" & "FFFF" & "002A", "02"))
            Assert.Equal("0201000600" & "090402001234", client.Ask("0201001500" & "08" & "0100" & "FFFF" & "9E140F7A5E7C4CB8A6A4F37E2C7C9BD1", "02"))

            ' Read, and a long read that goes on through read blob.
            Assert.Equal("0201000700" & "0b53656e736f72", client.Ask("0201000300" & "0A" & "0100", "02"))
            Dim value As String = String.Concat(Text.Encoding.ASCII.GetBytes("a value longer than one ATT_MTU can carry").Select(Function(b) b.ToString("x2")))
            Assert.Equal("020100" & (value.Length \ 2 + 1).ToString("X2") & "000b" & value, client.Ask("0201000300" & "0A" & "0500", "02"))
            ' A value that fills one read: read blob gets an ATT error, and the first read stands.
            value = String.Concat(Text.Encoding.ASCII.GetBytes("twenty-two bytes long!").Select(Function(b) b.ToString("x2")))
            Assert.Equal("0201001700" & "0b" & value, client.Ask("0201000300" & "0A" & "0600", "02"))

            ' Write request: answered, and an ATT error fails it.
            Assert.Equal("020100010013", client.Ask("0201000500" & "12" & "0200" & "5678", "02"))
            client.Send("0201000500" & "12" & "9900" & "5678")
            Assert.Equal("timeout", client.Receive(2000))

            ' A write command to the configuration descriptor starts notifications.
            Assert.Equal("02010004001B030064", client.Ask("0201000500" & "52" & "0400" & "0100", "02010004001B"))

            ' Indications: the second comes only when the hub confirmed the first with 1E.
            Assert.Equal("02010004001D030064", client.Ask("0201000500" & "12" & "0400" & "0200", "02010004001D"))
            Assert.Equal("02010004001D030064", client.Ask("0201000500" & "12" & "0400" & "0200", "02010004001D"))
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectTellsToolAndClient()
        Using hub As New Hub, client As New Client("/csr")
            Assert.Equal("043E0401000100", client.Ask(Connect, "04"))
            Assert.Equal("04050400010016", client.Ask("010604030100", "04"))

            ' The tool has dropped the link, so a read gets no answer, and its short error line is passed over.
            client.Send("0201000300" & "0A" & "0100")
            Assert.Equal("timeout", client.Receive(2000))
            Assert.Equal("040E0401030C00", client.Ask("01030C00", "04"))
        End Using
    End Sub

End Class
