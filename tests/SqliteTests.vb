Imports ConsoleApplication1
Imports System.Text
Imports Xunit

''' <summary>
''' Store, rename and delete: refused without the licence check's referer; the store behind that
''' check is called directly (modSqlite) on the hub's data folder and read back through query.php.
''' </summary>
Public Class SqliteTests

    Const T As UInteger = 1767225600 ' 2026-01-01T00:00:00

    Private Shared Function Record(kind As Byte, ParamArray fields As Byte()) As Byte()
        Dim rec(7) As Byte
        rec(0) = kind
        Array.Copy(fields, 0, rec, 1, fields.Length)
        Return rec
    End Function

    ' A time record: seconds since 1970 in bytes 1 to 4, the kind in byte 5, a value in 6 and 7.
    Private Shared Function Time(seconds As UInteger, kind As Byte, value As UShort) As Byte()
        Return Record(&HA0, BitConverter.GetBytes(seconds).Concat({kind}).Concat(BitConverter.GetBytes(value)).ToArray())
    End Function

    ' A triple of raw fields of one quantity: the first at offset 3, then 1, then 6.
    Private Shared Function Triple(quantity As Byte, first As UShort, second As UShort, third As UShort) As Byte()
        Return Record(&HB0, BitConverter.GetBytes(second).Concat(BitConverter.GetBytes(first)).Concat({quantity}).Concat(BitConverter.GetBytes(third)).ToArray())
    End Function

    ' An energy record: the counter in bytes 1 to 4, the last minute's count in the low 12 bits of 5 and 6.
    Private Shared Function Energy(counter As UInteger, current As UShort) As Byte()
        Return Record(&H50, BitConverter.GetBytes(counter).Concat(BitConverter.GetBytes(current)).ToArray())
    End Function

    Private Shared Sub Store(hub As Hub, name As String, type As String, ParamArray records As Byte()())
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", hub.Config)
        modSqlite.Init()
        Assert.True(modSqlite.Insert({"name=" & name, "type=" & type, "interval=5"}, Encoding.Default.GetChars(records.SelectMany(Function(r) r).ToArray())))
    End Sub

    <Fact>
    Public Sub StoreIsRefusedWithoutReferer()
        Using hub As New Hub
            Dim log As Byte() = Time(T, 0, 3000)
            Hub.Http("POST", "insert.php?name=log&type=93&interval=5", log)
            Assert.True(hub.Prints("HTTP Server error"))
            Assert.Equal("", Hub.Http("GET", "dir.php").Text)

            IO.File.WriteAllBytes(IO.Path.Combine(hub.Config, "iNode/data/93_log.sqlite"), {})
            Assert.Equal("93_log", Hub.Http("GET", "rename.php?old=93_log&new=kitchen").Text)
            Assert.Equal("93_log", Hub.Http("GET", "delete.php?name=93_log").Text)
        End Using
    End Sub

    <Fact>
    Public Sub InsertStoresLogOfTypeWithHumidity()
        Using hub As New Hub
            Store(hub, "log", "93",
                  Time(T - 60, &H82, &H8000),
                  Time(T, 0, 3000),
                  Triple(2, &H8000, &H4000, &HFFFF),
                  Triple(1, &H8000, &H4000, &H8000),
                  Triple(1, &H4000, &HFFFF, &HFFFF),
                  Time(T + 100, &H82, &H8000))

            Assert.Equal("interval;5", Hub.Query("93_log", "select * from Settings"))
            Assert.Equal("2026-01-01T00:00;3", Hub.Query("93_log", "select cast(time as text), val from Batt"))
            Assert.Equal("2026-01-01T00:01:40;130;41.01", Hub.Query("93_log", "select cast(time as text), evn, val from Events"))
            Assert.Equal("2026-01-01T00:00;56.5" & vbCrLf & "2026-01-01T00:05;25.25", Hub.Query("93_log", "select cast(time as text), val from Hum order by time"))
            Assert.Equal("2026-01-01T00:00;41.01" & vbCrLf & "2026-01-01T00:05;-2.92" & vbCrLf & "2026-01-01T00:10;41.01" & vbCrLf & "2026-01-01T00:15;-2.92",
                         Hub.Query("93_log", "select cast(time as text), val from Temp order by time"))
        End Using
    End Sub

    <Fact>
    Public Sub InsertStoresSignedSixteenthsWithoutHumidityAndRenameAndDeleteChangeListing()
        Using hub As New Hub
            ' A cut record at the end is left out.
            Store(hub, "log", "91", Time(T, 0, 3000), Triple(1, &H158, &HFF00, &HFFFF), New Byte() {&HB0, 1, 2})
            Assert.Equal("2026-01-01T00:00;21.5" & vbCrLf & "2026-01-01T00:05;-16", Hub.Query("91_log", "select cast(time as text), val from Temp order by time"))

            modSqlite.Rename({"old=91_log", "new=kitchen"})
            Assert.Equal("kitchen", Hub.Http("GET", "dir.php").Text)
            Assert.True(modSqlite.Delete({"name=kitchen"}))
            Assert.Equal("", Hub.Http("GET", "dir.php").Text)
        End Using
    End Sub

    <Fact>
    Public Sub InsertFillsEveryMinuteOfAnEnergyGapOverAnHour()
        Using hub As New Hub
            ' 1000, then 61 minutes later 1605 with 5 in its own minute: 10 a minute in between.
            Store(hub, "log", "82", Time(T, 0, 3000), Energy(1000, 0), Time(T + 61 * 60, 0, 3000), Energy(1605, 5))
            Assert.Equal("60;1600", Hub.Query("82_log", "select count(*), max(val1) from Energy where val2 = 10"))
        End Using
    End Sub

End Class
