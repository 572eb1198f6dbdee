Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>The start, a client with no usable interface, and HTTP.</summary>
Public Class HubTests

    <Fact>
    Public Sub StartPrintsBannerMakesDataFolderAndReadsInterfaces()
        ' The callback writes interfaces.txt with the port COM3 into the folder it is given, so
        ' the start can report that port.
        Using hub As New Hub(Sub(folder) File.WriteAllText(Path.Combine(folder, "interfaces.txt"), "COM3" & vbLf))
            Assert.True(hub.Prints("Hub Server ver. 1.14"))
            Assert.True(hub.Prints("OS Linux"))
            Assert.True(hub.Prints("Port from 'interfaces.txt': COM3"))
            Assert.True(Directory.Exists(Path.Combine(hub.Config, "iNode/data")))
            ' hub.php answers with the same version number as the banner.
            Assert.Equal("Windows 1.14", Hub.Http("GET", "hub.php").Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClientWithoutInterfaceIsDropped()
        ' The path "/" names no interface; a Nothing from Receive means the hub closed the
        ' connection without a reply.
        Using hub As New Hub, client As New Client("/")
            Assert.Null(client.Receive())
            Assert.True(hub.Prints("Not specified interface !"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownInterfaceAnswersResetWithErrorAndDrops()
        Using hub As New Hub, client As New Client("/abcd")
            Assert.True(hub.Prints("Bad interface"))
            client.Send("01030C00")
            ' One fixed reply comes before the connection closes.
            Assert.Equal("040F0401030C03", client.Receive())
            Assert.Null(client.Receive())
        End Using
    End Sub

    <Fact>
    Public Sub HttpListsQueriesAndRefusesOthers()
        Using hub As New Hub
            ' With no database files, the listing is an empty string.
            Assert.Equal("", Hub.Http("GET", "dir.php").Text)
            Assert.Equal(404, Hub.Http("GET", "index.html").Status)
            ' Unknown paths give 404 for POST as well as GET, even with an empty body.
            Assert.Equal(404, Hub.Http("POST", "nothing.php", {}).Status)

            ' An empty file is an empty database.
            File.WriteAllBytes(Path.Combine(hub.Config, "iNode/data/a.sqlite"), {})
            ' The "+" in this name only reaches the hub escaped, as "%2B".
            File.WriteAllBytes(Path.Combine(hub.Config, "iNode/data/b+1.sqlite"), {})
            ' Rows are joined by CRLF and columns by ";".
            Assert.Equal("3;x" & vbCrLf & "4;y", Hub.Query("a", "select 1+2, 'x' union select 4, 'y' order by 1"))
            Assert.Equal("1", Hub.Query("b%2B1", "select 1"))

            ' Only reads: a write after a select changes nothing; a short body or no name is refused.
            Assert.Equal("False", Hub.Query("a", "create table t (v)"))
            ' The result is ignored; the count that follows shows no table was made.
            Hub.Query("a", "select 1; create table t (v)")
            Assert.Equal("0", Hub.Query("a", "select count(*) from sqlite_master"))
            Assert.Equal("False", Hub.Query("a", "sel"))
            Assert.Equal(500, Hub.Http("POST", "query.php", Encoding.ASCII.GetBytes("select 1")).Status)
            ' Names are listed without the .sqlite extension and in no fixed order, so they are
            ' sorted first.
            Assert.Equal({"a", "b+1"}, Hub.Http("GET", "dir.php").Text.Split(";"c).OrderBy(Function(name) name))
        End Using
    End Sub

End Class
