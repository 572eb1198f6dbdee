Imports System.Data.SQLite

''' <summary>
''' All members share DataPath and the single connection con, so Init must run before any file
''' access, and each call that opens a database replaces the connection the others use.
''' </summary>
Module modSqlite

    ''' <summary>
    ''' Set by Init to the application-data folder plus "/iNode/data/", with the trailing slash, so
    ''' that callers append file names directly.
    ''' </summary>
    Dim DataPath As String
    ''' <summary>
    ''' Query and Insert each assign a new connection here; NonQuery, CreateTables and SaveRecords
    ''' run on whichever connection was opened last and never open one themselves.
    ''' </summary>
    Dim con As SQLite.SQLiteConnection
    Dim tbytes() As Byte


    Sub Init()

        ' Each folder level is created only if missing, so calling Init again on an existing tree
        ' changes nothing on disk.
        DataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        If IO.Directory.Exists(DataPath & "/iNode") = False Then IO.Directory.CreateDirectory(DataPath & "/iNode")
        If IO.Directory.Exists(DataPath & "/iNode/data") = False Then IO.Directory.CreateDirectory(DataPath & "/iNode/data")

        DataPath = DataPath & "/iNode/data/"

    End Sub

    ''' <summary>
    ''' Runs one statement on con without opening or closing it, so the caller must have an open
    ''' connection in place.
    ''' </summary>
    Sub NonQuery(cmd As String)
        Dim dbCommand As SQLiteCommand = New SQLiteCommand(cmd, con)
        dbCommand.ExecuteNonQuery()
        dbCommand.Dispose()
    End Sub

    ''' <summary>
    ''' Arguments are "key=value" strings, of which only "name" is read here. data holds the SQL
    ''' text. The result lists fields joined by ";" and rows joined by CRLF, and is empty when the
    ''' statement returns no rows.
    ''' </summary>
    Public Function Query(arg() As String, data() As Char) As String

        Dim i As Integer
        Dim dr As DataRow
        Dim a() As String
        Dim dbname As String = Nothing
        Dim str As String = New String(data)
        Dim rows As String = ""

        ' A later "name=" overrides an earlier one. An entry with no "=", or with more than one,
        ' splits into a part count other than two and is ignored.
        For Each t In arg
            a = t.split("=")
            If a.Length = 2 Then
                If a(0) = "name" Then
                    dbname = a(1)
                End If
            End If
        Next

        If dbname Is Nothing Then
            Return False
        End If

        ' Odsepnij wszystkie polecenia inne niż odczyt
        If Left(str, 6).ToLower <> "select" Then
            Return False
        End If

        ' The name is used as given, with only ".sqlite" appended, so it must carry the "XX_" type
        ' prefix that Insert puts on file names, as Dir lists them. IsInDataPath turns away names
        ' that resolve outside the data folder.
        If Not IsInDataPath(DataPath & dbname & ".sqlite") Then
            Return False
        End If

        ' Połącz z bazą
        ' Read only, so that a write statement after the select fails too.
        con = New SQLite.SQLiteConnection("Data Source=" & DataPath & dbname & ".sqlite;Read Only=True")
        con.Open()

        Try
            Dim dt As New DataTable
            Dim command As New SQLiteCommand(str, con)
            Dim reader As SQLiteDataReader = command.ExecuteReader()

            ' Load reads the whole result into memory before any formatting starts.
            dt.Load(reader)
            reader.Close()

            ' Example: rows (1, 2.5) and (2, 3) build "1;2.5;" and then "1;2.5" plus CRLF, and so
            ' on for the next row. The final two-character CRLF is then cut, giving "1;2.5", CRLF,
            ' "2;3". Numbers go through ToString, so they follow the current culture.
            If dt.Rows.Count > 0 Then
                For i = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(i)
                    For Each field In dr.ItemArray
                        rows += field.ToString & ";"
                    Next
                    rows = rows.Substring(0, rows.Length - 1) & vbCrLf
                Next i
                rows = rows.Substring(0, rows.Length - 2)

            End If


        Catch ex As Exception
            ' A failure while running or reading leaves rows as far as it was built. It is only
            ' written to debug output, and execution goes on to close the connection.
            Debug.WriteLine("Error:  " & ex.Message)
        End Try

        con.Close()

        Return rows

    End Function

    Sub test()

    End Sub

    ''' <summary>
    ''' Arguments "name" and "type" (hex) select the file, and every other pair becomes a setting.
    ''' data carries the raw record stream as chars. Returns True once SaveRecords has run, whatever
    ''' that call returns.
    ''' </summary>
    Public Function Insert(arg() As String, data() As Char) As Boolean

        Dim a() As String
        Dim dbname As String
        Dim dbType As Byte

        If arg Is Nothing Then
            Return False
        End If


        dbname = Nothing

        ' Any pair whose key is neither "name" nor "type" is read later by SaveRecords from the
        ' same arg array.
        For Each t In arg
            a = t.split("=")
            If a.Length = 2 Then
                If a(0) = "name" Then
                    dbname = a(1)
                End If
                If a(0) = "type" Then
                    ' Val parses the "&h" prefix as hex, so "type=9b" gives 155. A value above ff
                    ' does not fit the Byte, and the conversion throws.
                    dbType = Val("&h" & a(1))
                End If
            End If
        Next

        If dbname Is Nothing Then
            Return False
        End If

        ' dbType stays 0 when no type argument was given, so this check also rejects a missing
        ' type.
        If dbType = 0 Then
            Return False
        End If


        ' Example: type=9b and name=room give "9B_room.sqlite" in DataPath. Query, Delete and
        ' Rename expect this full stem, "9B_room".
        dbname = DataPath & dbType.ToString("X2") & "_" & dbname & ".sqlite"

        If Not IsInDataPath(dbname) Then
            Return False
        End If

        ' Only a newly created file gets the table set for its type. An existing file is opened as
        ' it is, and its tables are assumed to match.
        If IO.File.Exists(dbname) = False Then
            SQLiteConnection.CreateFile(dbname)
            con = New SQLite.SQLiteConnection("Data Source=" & dbname)
            con.Open()
            CreateTables(dbType)
        Else
            con = New SQLite.SQLiteConnection("Data Source=" & dbname)
            con.Open()
        End If

        Dim data1() As Byte

        ' SaveRecords steps through the data in 8-byte records, so the byte count depends on
        ' Encoding.Default turning each char into one byte.
        data1 = Text.Encoding.Default.GetBytes(data)

        ' Finally closes the shared connection even if SaveRecords throws, and the exception still
        ' reaches the caller.
        Try
            SaveRecords(data1, arg)
        Finally
            con.Close()
        End Try

        Return True

    End Function

    ''' <summary>
    ''' manuf picks a 10-bit mask, and bit i creates the i-th table in the order Batt, Events, Temp,
    ''' Hum, Pres, Lum, Energy, Hall, Adc, Devices. Example: &amp;H82 gives "0001100101", with bits
    ''' 0, 2, 5 and 6 set, so it creates Batt, Temp, Lum and Energy. A type not listed leaves gtype
    ''' at 0 and creates only Settings.
    ''' </summary>
    Private Sub CreateTables(manuf As UInt16)

        Dim gtype As UInt16

        Dim com As SQLiteCommand
        Dim tr As SQLiteTransaction

        com = New SQLiteCommand(con)

        Select Case manuf
            Case &H81
                ' Reading from the right, "0010000111" sets bits 0, 1, 2 and 7, which gives Batt,
                ' Events, Temp and Hall.
                gtype = Convert.ToUInt16("0010000111", 2)
            Case &H91
                gtype = Convert.ToUInt16("0000000111", 2)
            Case &H92
                gtype = Convert.ToUInt16("0000000111", 2)
            Case &H93
                gtype = Convert.ToUInt16("0000001111", 2)
            Case &H94
                gtype = Convert.ToUInt16("0000000111", 2)
            Case &H95
                gtype = Convert.ToUInt16("0000000111", 2)
            Case &H9A
                gtype = Convert.ToUInt16("0000000111", 2)
            Case &H9B
                gtype = Convert.ToUInt16("0000001111", 2)
            Case &H9C
                gtype = Convert.ToUInt16("0000010111", 2)
            Case &H9D
                gtype = Convert.ToUInt16("0000011111", 2)
            Case &H9E
                gtype = Convert.ToUInt16("0000000111", 2)
            Case &H9F
                gtype = Convert.ToUInt16("0000000111", 2)
            Case &H98
                gtype = Convert.ToUInt16("0100000111", 2)
            Case &H82
                gtype = Convert.ToUInt16("0001100101", 2)
            Case &H88
                gtype = Convert.ToUInt16("1000000111", 2)
            Case &HB3
                gtype = Convert.ToUInt16("1000000110", 2)
        End Select


        tr = con.BeginTransaction()

        ' Only cases 0 to 9 name a table, and the masks are 10 digits long, so passes 10 to 15
        ' leave CommandText empty and run nothing.
        For i As Integer = 0 To 15
            com.CommandText = ""
            Select Case i
                Case 0
                    ' 2 ^ i is a Double that VB converts for the And, and any nonzero result
                    ' counts as True.
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Batt (time TIMESTAMP PRIMARY KEY, val REAL);"
                Case 1
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Events (time TIMESTAMP PRIMARY KEY, evn Integer, val REAL);"
                Case 2
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Temp (time TIMESTAMP PRIMARY KEY, val REAL);"
                Case 3
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Hum (time TIMESTAMP PRIMARY KEY, val REAL);"
                Case 4
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Pres (time TIMESTAMP PRIMARY KEY, val REAL);"
                Case 5
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Lum (time TIMESTAMP PRIMARY KEY, val REAL);"
                Case 6
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Energy (time TIMESTAMP PRIMARY KEY, val1 Integer, val2 Integer);"
                Case 7
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Hall (time TIMESTAMP PRIMARY KEY, val1 Integer, val2 Integer);"
                Case 8
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Adc (time TIMESTAMP PRIMARY KEY, val Real);"
                Case 9
                    If (gtype And (2 ^ i)) Then com.CommandText = "CREATE TABLE Devices (time TIMESTAMP PRIMARY KEY, addr TEXT, rssi Integer, power Integer);"
                Case Else

            End Select

            ' The command text is reset at the top of each pass, so an unset bit executes nothing
            ' rather than repeating the previous table.
            If com.CommandText <> "" Then
                com.ExecuteNonQuery()
            End If

        Next

        ' Settings is created for every type, because SaveRecords writes to it whatever the type.
        com.CommandText = "CREATE TABLE Settings (name TEXT PRIMARY KEY, val TEXT);"
        com.ExecuteNonQuery()
        com.Dispose()

        ' Commit makes the created tables final in the new file.
        tr.Commit()

    End Sub

    ''' <summary>
    ''' First stores the extra arguments as settings, then decodes Data as 8-byte records. The high
    ''' nibble of byte 0 selects the record kind. Rows are written with INSERT OR REPLACE, keyed on
    ''' time, so a later record for the same time and table overwrites an earlier one.
    ''' </summary>
    Public Function SaveRecords(ByRef Data() As Byte, arg() As String) As Boolean
        Dim interval As UInt16 = 1
        Dim manuf As Byte
        Dim d As Long
        Dim j As Long
        Dim t As Date, t0 As Date
        Dim rec(7) As Byte
        Dim lastQuantity As Byte
        Dim addrs As String
        Dim a() As String

        Dim dbCommand As SQLiteCommand
        Dim dbTrans As SQLiteTransaction

        Dim lastevn As UInt32
        Dim lastt As Date

        dbCommand = New SQLiteCommand(con)
        dbTrans = con.BeginTransaction()
        dbCommand.CommandText = ""

        ' Example: {"name=x","type=9b","interval=5"} builds "('interval','5'),", which becomes
        ' "INSERT Or REPLACE INTO Settings VALUES ('interval','5')". Doubling the quotes keeps
        ' each value inside its SQL string literal.
        For Each t1 In arg
            a = t1.split("=")
            If a.Length = 2 Then
                If a(0) = "type" Then
                    manuf = Val("&h" & a(1))
                ElseIf a(0) = "name" Then
                Else
                    If a(0) = "interval" Then
                        ' interval is the minute step between samples and defaults to 1. A
                        ' non-numeric value gives 0 from Val.
                        interval = Val(a(1))
                    End If
                    dbCommand.CommandText += "('" & a(0).Replace("'", "''") & "','" & a(1).Replace("'", "''") & "'),"
                End If
            End If

        Next

        If dbCommand.CommandText <> "" Then
            ' The Substring drops the trailing comma left by the last pair.
            dbCommand.CommandText = "INSERT Or REPLACE INTO Settings VALUES " & dbCommand.CommandText.Substring(0, dbCommand.CommandText.Length - 1)
            dbCommand.ExecuteNonQuery()
        End If

        ' A cut record at the end is dropped, so that every loop here steps over whole records.
        ReDim Preserve Data(Data.Length - Data.Length Mod 8 - 1)
        ' Finds the first time record (nibble A) whose byte 5 is 0. If found, the loop exits with
        ' j on it, and records before it are never stored.
        For j = 0 To Data.Length - 8 Step 8
            If (Data(j) And &HF0) = &HA0 And Data(j + 5) = 0 Then
                Exit For
            End If
        Next
        ' When no anchor exists, the For loop ends with j one step past the last record, which
        ' equals Data.Length. Decoding then starts at 0 from a start time estimated backwards from
        ' now. Empty data also takes this path and stores nothing.
        If j = Data.Length Then
            t0 = RestoreTime(Data, interval)
            j = 0
        End If

        ' 255 lets the first B record keep t0 instead of advancing it, because no quantity byte
        ' can be greater than it.
        lastQuantity = &HFF

        For d = j To Data.Length - 1 Step 8

            Array.Copy(Data, d, rec, 0, 8)

            Try

                Select Case rec(0) >> 4
                    Case &HA
                        ' Bytes 1 to 4 give Unix seconds, read by BitConverter in the machine's
                        ' byte order.
                        t = New Date(1970, 1, 1).AddSeconds(BitConverter.ToUInt32(rec, 1))

                        ' With bit 7 of byte 5 clear, the record is a time anchor that also
                        ' carries battery data. t0 restarts there, and the next B record again
                        ' does not advance it.
                        If (rec(5) And &H80) = 0 Then
                            t0 = t
                            lastQuantity = 255
                        End If

                        If (rec(5) And &H80) = &H80 Then

                            ' Masking out bit 0 lets &H82 and &H83 share a case, while the evn
                            ' column stores the full byte.
                            Select Case rec(5) And &HFE
                                Case &H82
                                    dbCommand.CommandText = "INSERT Or REPLACE INTO Events VALUES (" & TimeToStr(t, True) & "," & rec(5).ToString & "," & GetTemperature(rec, 6, manuf) & ");"
                                Case &H84
                                    dbCommand.CommandText = "INSERT Or REPLACE INTO Events VALUES (" & TimeToStr(t, True) & "," & rec(5).ToString & "," & GetHumidity(rec, 6) & ");"
                                Case &H88
                                    dbCommand.CommandText = "INSERT Or REPLACE INTO Events VALUES (" & TimeToStr(t, True) & "," & rec(5).ToString & "," & BitConverter.ToUInt16(rec, 6).ToString & ");"
                                Case &H8C
                                    dbCommand.CommandText = "INSERT Or REPLACE INTO Events VALUES (" & TimeToStr(t, True) & "," & rec(5).ToString & "," & BitConverter.ToUInt16(rec, 6).ToString & ");"
                                Case &HA0
                                    dbCommand.CommandText = "INSERT Or REPLACE INTO Events VALUES (" & TimeToStr(t, True) & "," & rec(5).ToString & "," & BitConverter.ToUInt16(rec, 6).ToString & ");"
                            End Select
                        Else
                            ' Bytes 6 and 7 are divided by 1000, so a raw 3000 is stored as 3.
                            ' Replacing "," keeps the decimal point valid in SQL under cultures
                            ' that use a comma.
                            dbCommand.CommandText = "INSERT Or REPLACE INTO Batt VALUES (" & TimeToStr(t, False) & "," & (BitConverter.ToUInt16(rec, 6) / 1000.0).ToString.Replace(",", ".") & ");"
                        End If

                        dbCommand.ExecuteNonQuery()

                    Case &H5

                        Dim tm As UInt32
                        Dim ti As UInt32
                        Dim td As UInt16
                        ' tm is the number of minutes since the previous energy record. lastevn
                        ' starts at 0, so the first energy record is never interpolated.
                        tm = t0.Subtract(lastt).TotalMinutes
                        dbCommand.CommandText = "INSERT Or REPLACE INTO Energy VALUES "
                        If (tm > 1) And (lastevn > 0) Then
                            ti = BitConverter.ToUInt32(rec, 1) - lastevn
                            ' Minutes missing between two counter readings are filled linearly.
                            ' Example: lastevn 1000 at minute 0, a counter of 1100 at minute 5,
                            ' and a delta of 20 in the low 12 bits of bytes 5 and 6 give td =
                            ' (1100 - 1000 - 20) / 4 = 20. Minutes 1 to 4 then get 1020, 1040,
                            ' 1060 and 1080.
                            td = Math.Round((BitConverter.ToUInt32(rec, 1) - lastevn - (BitConverter.ToUInt16(rec, 5) And 4095)) / (tm - 1))
                            Dim tt As Date = lastt.AddMinutes(1)
                            While tt < t0
                                ti = tt.Subtract(lastt).TotalMinutes * td + (lastevn)
                                dbCommand.CommandText += "(" & TimeToStr(tt, False) & "," & ti & "," & td & "),"
                                tt = tt.AddMinutes(1)
                            End While
                        End If
                        ' A counter below lastevn makes the unsigned subtraction overflow, and the
                        ' Catch below then skips the record.
                        dbCommand.CommandText += "(" & TimeToStr(t0, False) & "," & BitConverter.ToUInt32(rec, 1) & "," & (BitConverter.ToUInt16(rec, 5) And 4095) & ");"


                        dbCommand.ExecuteNonQuery()
                        ' Lum takes the high nibble of byte 6, and Temp takes byte 7 as a raw
                        ' value with no conversion.
                        dbCommand.CommandText = "INSERT Or REPLACE INTO Lum VALUES (" & TimeToStr(t0, False) & "," & (rec(6) >> 4) & ");"
                        dbCommand.ExecuteNonQuery()
                        dbCommand.CommandText = "INSERT Or REPLACE INTO Temp VALUES (" & TimeToStr(t0, False) & "," & rec(7) & ");"
                        dbCommand.ExecuteNonQuery()

                        lastt = t0
                        lastevn = BitConverter.ToUInt32(rec, 1)
                        ' Each energy record moves the cursor on by one minute, not by interval.
                        t0 = t0.AddMinutes(1)
                    Case &H6

                    Case &H8, &H9

                        ' The address is "00" followed by bytes 1 to 5 in hex. ByteToInt reads
                        ' bytes 6 and 7 as signed values, and the row is timed by the last A
                        ' record, seconds included.
                        addrs = "00:" & rec(1).ToString("X2") & ":" & rec(2).ToString("X2") & ":" & rec(3).ToString("X2") & ":" & rec(4).ToString("X2") & ":" & rec(5).ToString("X2")
                        dbCommand.CommandText = "INSERT OR REPLACE INTO Devices VALUES (" & TimeToStr(t, True) & ",'" & addrs & "'," & ByteToInt(rec(6)) & "," & ByteToInt(rec(7)) & ");"
                        dbCommand.ExecuteNonQuery()

                    Case &HB

                        ' t0 advances by three intervals whenever the quantity number is not lower
                        ' than the previous one. Example: quantities 4, 2, 1 share one block, and
                        ' a following 4 opens the next block.
                        If rec(5) < lastQuantity = False Then
                            t0 = t0.AddMinutes(3 * interval)
                        End If

                        lastQuantity = rec(5)

                        If rec(5) = 1 Then

                            ' Each B record holds three samples: bytes 3 and 4 at t0, bytes 1 and
                            ' 2 at t0 + interval, and bytes 6 and 7 at t0 + 2 × interval. A pair
                            ' whose bytes are both FF makes the And equal 255 and marks the sample
                            ' as absent.
                            If ((rec(3) And rec(4)) <> 255) Then
                                dbCommand.CommandText = "INSERT OR REPLACE INTO Temp VALUES (" & TimeToStr(t0, False) & "," & GetTemperature(rec, 3, manuf) & ")"

                                ' Later samples are added only when the first one is present.
                                ' Otherwise the whole record writes nothing.
                                If ((rec(1) And rec(2)) <> 255) Then
                                    dbCommand.CommandText += ",(" & TimeToStr(t0.AddMinutes(interval), False) & "," & GetTemperature(rec, 1, manuf) & ")"
                                End If

                                If ((rec(6) And rec(7)) <> 255) Then
                                    dbCommand.CommandText += ",(" & TimeToStr(t0.AddMinutes(interval * 2), False) & "," & GetTemperature(rec, 6, manuf) & ")"
                                End If

                                dbCommand.CommandText += ";"

                                dbCommand.ExecuteNonQuery()

                            End If


                        ElseIf rec(5) = 2 Then

                            If ((rec(3) And rec(4)) <> 255) Then
                                dbCommand.CommandText = "INSERT OR REPLACE INTO Hum VALUES (" & TimeToStr(t0, False) & "," & GetHumidity(rec, 3) & ")"

                                If ((rec(1) And rec(2)) <> 255) Then
                                    dbCommand.CommandText += ",(" & TimeToStr(t0.AddMinutes(interval), False) & "," & GetHumidity(rec, 1) & ")"
                                End If

                                If ((rec(6) And rec(7)) <> 255) Then
                                    dbCommand.CommandText += ",(" & TimeToStr(t0.AddMinutes(interval * 2), False) & "," & GetHumidity(rec, 6) & ")"
                                End If

                                dbCommand.CommandText += ";"

                                dbCommand.ExecuteNonQuery()
                            End If

                        ElseIf rec(5) = 4 Then
                            If ((rec(3) And rec(4)) <> 255) Then
                                dbCommand.CommandText = "INSERT OR REPLACE INTO Pres VALUES (" & TimeToStr(t0, False) & "," & GetPressure(rec, 3) & ")"

                                If ((rec(1) And rec(2)) <> 255) Then
                                    dbCommand.CommandText += ",(" & TimeToStr(t0.AddMinutes(interval), False) & "," & GetPressure(rec, 1) & ")"
                                End If

                                If ((rec(6) And rec(7)) <> 255) Then
                                    dbCommand.CommandText += ",(" & TimeToStr(t0.AddMinutes(interval * 2), False) & "," & GetPressure(rec, 6) & ")"
                                End If

                                dbCommand.CommandText += ";"

                                dbCommand.ExecuteNonQuery()
                            End If

                        ElseIf rec(5) = 5 Then
                            If ((rec(3) And rec(4)) <> 255) Then
                                dbCommand.CommandText = "INSERT OR REPLACE INTO Adc VALUES (" & TimeToStr(t0, False) & "," & GetAdc(rec, 3) & ")"

                                If ((rec(1) And rec(2)) <> 255) Then
                                    dbCommand.CommandText += ",(" & TimeToStr(t0.AddMinutes(interval), False) & "," & GetAdc(rec, 1) & ")"
                                End If

                                If ((rec(6) And rec(7)) <> 255) Then
                                    dbCommand.CommandText += ",(" & TimeToStr(t0.AddMinutes(interval * 2), False) & "," & GetAdc(rec, 6) & ")"
                                End If

                                dbCommand.CommandText += ";"

                                dbCommand.ExecuteNonQuery()
                            End If
                        End If

                    Case &HC
                        ' Hall stores the counter from bytes 1 to 4 and the low 7 bits of byte 5,
                        ' at the current t0, without moving t0.
                        dbCommand.CommandText = "INSERT OR REPLACE INTO Hall VALUES (" & TimeToStr(t0, False) & "," & BitConverter.ToUInt32(rec, 1) & "," & (rec(5) And &H7F) & ");"
                        dbCommand.ExecuteNonQuery()
                        dbCommand.CommandText = "INSERT Or REPLACE INTO Temp VALUES (" & TimeToStr(t0, False) & "," & GetTemperature(rec, 6, manuf) & ");"
                        dbCommand.ExecuteNonQuery()
                    Case &H0

                    Case Else
                        Debug.WriteLine("Nieznay rekord: " & (rec(0) >> 4))
                End Select

            Catch
                Debug.WriteLine("Błąd zapisu rekordu do bazy danych")
            End Try

        Next

        ' Every row from this call becomes visible together at this commit.
        dbTrans.Commit()

        Return True

    End Function

    ''' <summary>
    ''' Example result: "9B_room;81_hall", the file names in DataPath without ".sqlite" and joined
    ''' by ";", or an empty string when there are none. The extension match is case-sensitive.
    ''' </summary>
    Function Dir() As String
        Dim filePaths() As String = IO.Directory.GetFiles(DataPath)
        Dim fileName As String
        Dim names As String = ""

        For Each t In filePaths
            fileName = IO.Path.GetFileName(t)

            If fileName.Length > 7 Then
                If fileName.Substring(fileName.Length - 7) = ".sqlite" Then
                    names += fileName.Substring(0, fileName.Length - 7) & ";"
                End If
            End If

        Next

        If names.Length > 0 Then
            names = names.Substring(0, names.Length - 1)
        End If

        Return names
    End Function

    ''' <summary>
    ''' The name must equal the stem of a ".sqlite" file that is listed in DataPath. Only that file
    ''' is deleted, and True is returned on the first match.
    ''' </summary>
    Function Delete(arg() As String) As Boolean

        Dim a() As String
        Dim name As String = Nothing
        Dim fileName As String
        Dim filePaths() As String

        For Each t In arg
            a = t.split("=")
            If a.Length = 2 Then
                If a(0) = "name" Then
                    name = a(1)
                End If
            End If
        Next

        If name Is Nothing Then
            Return False
        End If

        filePaths = IO.Directory.GetFiles(DataPath)

        For Each t In filePaths
            fileName = IO.Path.GetFileName(t)

            If fileName.Length > 3 Then
                If fileName.Substring(fileName.Length - 7) = ".sqlite" Then
                    If name = fileName.Substring(0, fileName.Length - 7) Then
                        IO.File.Delete(DataPath & name & ".sqlite")
                        Return True
                    End If
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Needs both "old" and "new". The new name must resolve inside DataPath, and the old name must
    ''' match the stem of a listed ".sqlite" file.
    ''' </summary>
    Function Rename(arg() As String) As Boolean

        Dim a() As String
        Dim oldName As String = Nothing
        Dim newName As String = Nothing
        Dim fileName As String
        Dim filePaths() As String

        For Each t In arg
            a = t.split("=")

            If a.Length = 2 Then
                If a(0) = "old" Then
                    oldName = a(1)
                End If
                If a(0) = "new" Then
                    newName = a(1)
                End If
            End If
        Next

        If oldName Is Nothing Then
            Return False
        End If

        If newName Is Nothing Then
            Return False
        End If

        If Not IsInDataPath(DataPath & newName & ".sqlite") Then
            Return False
        End If

        filePaths = IO.Directory.GetFiles(DataPath)

        For Each t In filePaths
            fileName = IO.Path.GetFileName(t)

            If fileName.Length > 3 Then
                If fileName.Substring(fileName.Length - 7) = ".sqlite" Then
                    If oldName = fileName.Substring(0, fileName.Length - 7) Then
                        FileSystem.Rename(DataPath & oldName & ".sqlite", DataPath & newName & ".sqlite")
                        Return True
                    End If
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Both paths are made absolute. The trailing separator stops a sibling folder whose name
    ''' starts with the same text from passing the prefix test. The comparison ignores case, and a
    ''' path that GetFullPath rejects returns False.
    ''' </summary>
    Private Function IsInDataPath(path As String) As Boolean
        Try
            Dim baseDir As String = IO.Path.GetFullPath(DataPath)
            If Not baseDir.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                baseDir &= IO.Path.DirectorySeparatorChar
            End If
            Return IO.Path.GetFullPath(path).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Two's complement for one byte: &amp;HC4 (196) becomes 196 - 256 = -60, while values below
    ''' &amp;H80 pass through unchanged.
    ''' </summary>
    Private Function ByteToInt(b As Byte) As Int16
        If b And &H80 Then
            Return b - &H100
        End If
        Return b
    End Function


    ' Each reads the two-byte little-endian raw field at offset and gives the value rounded to two
    ' decimals, with "." as decimal separator, for the SQL text.
    Private Function GetTemperature(rec() As Byte, offset As Integer, manuf As Byte) As String
        Select Case manuf
            Case &H93, &H9B, &H9D
                ' Unsigned reading: a raw 26000 gives 175.72 × 26000 / 65536 - 46.85 ≈ 22.86.
                Return Math.Round(175.72 * BitConverter.ToUInt16(rec, offset) / 65536 - 46.85, 2).ToString.Replace(",", ".")
            Case Else
                ' Signed reading divided by 16: 400 gives 25, and &HFFF0 (-16) gives -1.
                Return Math.Round(BitConverter.ToInt16(rec, offset) / 16, 2).ToString.Replace(",", ".")
        End Select
    End Function

    Private Function GetHumidity(rec() As Byte, offset As Integer) As String
        ' Example: a raw 32768 gives 125 × 0.5 - 6 = 56.5.
        Return Math.Round(125 * BitConverter.ToUInt16(rec, offset) / 65536 - 6, 2).ToString.Replace(",", ".")
    End Function

    Private Function GetPressure(rec() As Byte, offset As Integer) As String
        ' Unsigned reading divided by 16: 16200 gives 1012.5.
        Return Math.Round(BitConverter.ToUInt16(rec, offset) / 16, 2).ToString.Replace(",", ".")
    End Function

    Private Function GetAdc(rec() As Byte, offset As Integer) As String
        ' Returns the raw unsigned value with no scaling.
        Return BitConverter.ToUInt16(rec, offset).ToString
    End Function

    ''' <summary>
    ''' Series rows use minute resolution, so two values for the same minute replace each other
    ''' under the time key. Time records, events and devices add the seconds.
    ''' </summary>
    Private Function TimeToStr(t As Date, Optional p As Boolean = False) As String
        If p = True Then
            Return "'" & t.ToString("yyyy-MM-ddTHH:mm:ss") & "'"
        Else
            Return "'" & t.ToString("yyyy-MM-ddTHH:mm") & "'"
        End If
    End Function

    ''' <summary>
    ''' Walks the records from the last one back, starting at the current time. Each 5 or 6 record
    ''' steps back one interval, and each block of B records steps back three intervals. Example
    ''' with interval 1, records [5][5][B q1][B q2]: q2 takes 3 minutes, q1 differs and takes none,
    ''' and each 5 takes 1, giving now minus 5 minutes.
    ''' </summary>
    Private Function RestoreTime(ByRef Data() As Byte, interval As UInt16) As Date
        Dim j As Long
        Dim t As Date
        Dim slotCounted As Boolean
        Dim slotQuantity As Byte

        t = Now

        For j = Data.Length - 8 To 0 Step -8
            Select Case Data(j) >> 4
                Case &H5
                    t = t.AddMinutes(-1 * interval)
                    slotCounted = False
                Case &H6
                    t = t.AddMinutes(-1 * interval)
                    slotCounted = False
                Case &HB
                    ' A B record starts a block when the previous record did not count one, or
                    ' when it repeats the quantity that last counted. A different quantity right
                    ' after a counted one is treated as part of the same block.
                    If slotCounted = False Or slotQuantity = Data(j + 5) Then
                        t = t.AddMinutes(-3 * interval)
                        slotQuantity = Data(j + 5)
                        slotCounted = True
                    Else
                        slotCounted = False
                    End If
                Case Else
                    slotCounted = False
            End Select
        Next

        Return t

    End Function

End Module
