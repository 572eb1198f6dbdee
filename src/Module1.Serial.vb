' Bridges a USB serial device to the websocket client. SerialOpen picks a port (an explicit name,
' then the one read from interfaces.txt, then a USB vendor/product lookup, then a WMI scan), opens
' it and starts SerialReadLoop on its own thread, which forwards each LF-terminated line to ws.
' Client text reaches the port through serialSend, which WebsocketConnect attaches in COM mode,
' and SerialClose ends the session.
Imports System.Threading

Partial Module Module1

    Public SerialFound As Boolean
    Private SerialBuffer As String

    Private Serial As New System.IO.Ports.SerialPort
    Private ComThread As Thread
    Private ComPort As String = Nothing

    Private Linux As Boolean

    Public Function SerialOpen(ByVal Port As String) As Boolean


        If Port = "" Then

            ' An empty Port falls back to the name read from interfaces.txt; the device is
            ' searched for only when none was read.
            If IsNothing(ComPort) Then

                ' The VB Collection is 1-based, so ComPortList(1) below is the first port found
                ' for this vendor/product pair.
                Dim ComPortList As Collection = USBPortEnumerator.GetCOMPortNumberForUSBDevice("0403", "6015")

                If ComPortList.Count = 0 Then
                    ' Fallback WMI scan over the system's serial ports, taking the first whose PNP
                    ' device ID contains the other vendor/product pair.
                    Dim mos = GetObject("winmgmts:\\.\root\cimv2").ExecQuery("Select * from  Win32_SerialPort")
                    For Each obj As Object In mos
                        If InStr(obj.PNPDeviceID, "VID_0483&PID_5740") Then
                            Port = obj.DeviceID
                            Exit For
                        End If
                    Next
                    If Port = "" Then
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine("Not found iNode USB !")
                        Return False
                    End If
                Else
                    Port = ComPortList(1)
                End If

            Else
                Port = ComPort
            End If

        End If

        Serial.PortName = Port
        Serial.BaudRate = 921600
        Serial.StopBits = IO.Ports.StopBits.One
        Serial.DataBits = 8
        Serial.DtrEnable = True
        Serial.RtsEnable = True
        ' ReadLine splits on LF only, so a CR sent before it stays at the end of the forwarded
        ' line.
        Serial.NewLine = vbLf

        Try
            Serial.Open()

            ' The reader thread starts only after Open succeeds, so a failed Open leaves no thread
            ' behind.
            ComThread = New System.Threading.Thread(AddressOf SerialReadLoop)
            ComThread.Start()

            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("Open port " & Serial.PortName)
            Return True
        Catch
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("Cannot open port " & Serial.PortName & " !")
            Return False
        End Try

    End Function

    Public Sub SerialClose()

        Serial.Close()
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine("Close port " & Serial.PortName)

        ComThread.Abort()

    End Sub


    Public Sub SerialReadLoop()

        Try
            Dim msg As String

            Do While True

                ' Blocks until an LF arrives; when SerialClose closes the port this throws, and
                ' the empty Catch ends the thread.
                msg = Serial.ReadLine

                If msg IsNot Nothing Then
                    ws.SendData(msg)
                End If

            Loop

        Catch ex As Exception
        End Try

    End Sub

    Public Sub SerialData(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)

        Try
            Dim Data As String = Serial.ReadExisting
            SerialBuffer = SerialBuffer & Data

            Dim pos As Integer
            Do
                pos = SerialBuffer.IndexOf(vbCr & vbLf)
                If pos > -1 Then
                    ws.SendData(SerialBuffer.Substring(0, pos))
                    SerialBuffer = SerialBuffer.Remove(0, pos + 2)
                End If
            Loop Until pos = -1

        Catch ex As Exception
        End Try

    End Sub

    Public Sub serialSend(ByVal msg As String)

        If Mode <> Modes.COM Then Exit Sub

        If Serial.IsOpen Then
            Serial.Write(msg)
        Else
            ' With the port closed, the client gets the same reply HandleCsrCommand sends for a
            ' reset when no CSR device was found.
            ws.SendData("040F0401030C03")
        End If

    End Sub

End Module
