Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>Jobs 1 to 3 and 11 to 17: the start, a client with no usable interface, and HTTP.</summary>
Public Class HubTests

    <Fact>
    Public Sub StartPrintsBannerMakesDataFolderAndReadsInterfaces()
        Using hub As New Hub(Sub(folder) File.WriteAllText(Path.Combine(folder, "interfaces.txt"), "COM3" & vbLf))
            Assert.True(hub.Prints("Hub Server ver. 1.14"))
            Assert.True(hub.Prints("OS Linux"))
            Assert.True(hub.Prints("Port from 'interfaces.txt': COM3"))
            Assert.True(Directory.Exists(Path.Combine(hub.Config, "iNode/data")))
            Assert.Equal("Windows 1.14", Hub.Http("GET", "hub.php").Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClientWithoutInterfaceIsDropped()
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
            Assert.Equal("040F0401030C03", client.Receive())
            Assert.Null(client.Receive())
        End Using
    End Sub

    <Fact>
    Public Sub HttpListsQueriesAndRefusesOthers()
        Using hub As New Hub
            Assert.Equal("", Hub.Http("GET", "dir.php").Text)
            Assert.Equal(404, Hub.Http("GET", "index.html").Status)
            Assert.Equal(404, Hub.Http("POST", "nothing.php", {}).Status)

            ' A query on a name that has no file yet makes an empty database of it.
            Assert.Equal("3;x" & vbCrLf & "4;y", Hub.Http("POST", "query.php?name=a", Encoding.ASCII.GetBytes("select 1+2, 'x' union select 4, 'y' order by 1")).Text)
            Assert.Equal("False", Hub.Http("POST", "query.php?name=a", Encoding.ASCII.GetBytes("create table t (v)")).Text)
            Hub.Http("POST", "query.php?name=b", Encoding.ASCII.GetBytes("select 1"))
            Assert.Equal({"a", "b"}, Hub.Http("GET", "dir.php").Text.Split(";"c).OrderBy(Function(name) name))
        End Using
    End Sub

End Class
