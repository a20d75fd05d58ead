'' Each test drives DownloadServiceAPI as a caller does, against the stand-in of stubs/ serving a
'' folder of its own on a free loopback port.
Public Class DownloadServiceAPITests
    ''' <summary>
    ''' A GUID in the folder name keeps concurrent runs from sharing or overwriting each other's
    ''' files.
    ''' </summary>
    Private Shared ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "DownloadServiceAPITests" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The download and CRC tests compare against these bytes and their MD5, so the file content
    ''' must stay exactly this.
    ''' </summary>
    Private Shared ReadOnly Box As Byte() = {1, 2, 3, 250}
    Private Shared ReadOnly Port As Integer = FreePort()
    Private Shared ReadOnly BaseURL As String = "http://127.0.0.1:" & Port & "/"

    ''' <summary>
    ''' Runs once for the class: it builds two systems, Nintendo_64 with Box and System_Intro and
    ''' Sega_Genesis with Snap, and one account, alice with key1 and UserType 2. Only then does it
    ''' start the stub, which reads this folder on each request.
    ''' </summary>
    Shared Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "Nintendo_64", "Box"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "Nintendo_64", "System_Intro"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "Sega_Genesis", "Snap"))
        IO.File.WriteAllText(IO.Path.Combine(Folder, "users.txt"), "alice,key1,2")
        IO.File.WriteAllBytes(IO.Path.Combine(Folder, "Nintendo_64", "Box", "Mario.png"), Box)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "Nintendo_64", "System_Intro", "Intro.mp4"), "intro")
        IO.File.WriteAllText(IO.Path.Combine(Folder, "Sega_Genesis", "Snap", "Sonic.jpg"), "snap")
        DownloadServiceStub.Start(Folder, Port)
    End Sub

    Public Sub New()
        ' ServiceURL is shared and SearchBulk_UnreachableServer points it at a dead port; xUnit
        ' makes a new instance for each test, so this constructor restores it before every test.
        DownloadServiceAPI.ServiceURL = BaseURL
    End Sub

    ''' <summary>
    ''' Binding port 0 lets the system pick a free port; stopping the listener releases it for the
    ''' stub or for a URL with nothing behind it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    Private Shared Function LoggedIn() As DownloadServiceAPI
        Dim API As New DownloadServiceAPI
        Assert.True(API.Login(DownloadServiceAPI.Service.emumovies, "alice", "key1", "Tests"))
        Return API
    End Function

    Private Shared Function MD5(ByVal Bytes As Byte()) As String
        Return Convert.ToHexString(Security.Cryptography.MD5.HashData(Bytes))
    End Function

    <Fact>
    Public Sub Login_GivesSessionAndUserType_OrFalseForWrongKey()
        Assert.Equal(2, LoggedIn().UserType)
        Assert.False(New DownloadServiceAPI().Login(DownloadServiceAPI.Service.emumovies, "alice", "wrong", "Tests"))
    End Sub

    <Fact>
    Public Sub GetSystems_ListsEachSystemWithMediaAndExtensions()
        Dim Systems = LoggedIn().GetSystems()
        ' Each system becomes "name|lookup|media:extensions...", where the name is the folder name
        ' with _ as a space. The results are sorted because directory listing order is not fixed.
        Assert.Equal({"Nintendo 64|Nintendo_64|Box:png|System_Intro:mp4", "Sega Genesis|Sega_Genesis|Snap:jpg"},
            Systems.Select(Function(S) S.Name & "|" & S.ID & "|" & Join(S.Medias.Select(Function(M) M.Name & ":" & Join(M.Extensions, ",")).ToArray(), "|")).OrderBy(Function(L) L))
    End Sub

    <Fact>
    Public Sub GetSystems_WithoutLogin_Throws()
        ' With no session ID the stub answers 403, and the API surfaces that as this exception.
        Dim Ex = Assert.Throws(Of Exception)(Sub() Call New DownloadServiceAPI().GetSystems())
        Assert.Equal("Error downloading systems", Ex.Message)
    End Sub

    <Fact>
    Public Sub Search_GivesURLCRCAndExtension_OrNotFound()
        Dim API = LoggedIn()
        ' Lower-case "mario" still finds Mario.png because the stub compares names without
        ' extension and ignores case.
        Dim Result = API.Search("mario", "Box", "Nintendo_64")
        Assert.True(Result.Found)
        Assert.Equal(BaseURL & "files/Nintendo_64/Box/Mario.png", Result.DownloadURL)
        Assert.Equal(MD5(Box), Result.CRC)
        Assert.Equal("png", Result.FileExtension)
        Assert.False(API.Search("Luigi", "Box", "Nintendo_64").Found)
    End Sub

    <Fact>
    Public Sub DownloadFile_FetchesTheFile_OrThrowsWhereThereIsNone()
        Dim API = LoggedIn()
        Dim FilePath As String = IO.Path.Combine(Folder, "Downloaded.png")
        API.DownloadFile(API.Search("Mario", "Box", "Nintendo_64"), FilePath)
        Assert.Equal(Box, IO.File.ReadAllBytes(FilePath))
        ' A result that holds only a URL for a missing file: the stub answers 404 there.
        Dim Missing As New DownloadServiceAPI.SearchResult With {.DownloadURL = BaseURL & "files/Nintendo_64/Box/Luigi.png"}
        Assert.ThrowsAny(Of Exception)(Sub() API.DownloadFile(Missing, FilePath))
    End Sub

    <Fact>
    Public Sub SearchBulk_GivesALineForEachName_OrTheMediaFolderForAKeyword()
        Dim API = LoggedIn()
        Dim URL As String = BaseURL & "files/Nintendo_64/"
        ' Each requested name gives one line, either "name, URL, MD5" or "name,{NotFound}", joined
        ' by CRLF; Luigi has no file, so it gets the second form.
        Assert.Equal("Mario.png, " & URL & "Box/Mario.png, " & MD5(Box) & vbCrLf & "Luigi.png,{NotFound}",
            API.SearchBulk({"Mario.png", "Luigi.png"}, "Box", "Nintendo_64"))
        ' For System_Intro the reply lists every file of that media folder whatever names are
        ' asked, so asking for Mario.png gives Intro.mp4's line.
        Assert.Equal("Intro.mp4, " & URL & "System_Intro/Intro.mp4, " & MD5(Text.Encoding.UTF8.GetBytes("intro")),
            API.SearchBulk({"Mario.png"}, "System_Intro", "Nintendo_64"))
    End Sub

    <Fact>
    Public Sub SearchBulk_UnreachableServer_GivesEmpty()
        ' A fresh free port has no listener, so the connection is refused and SearchBulk returns
        ' "" rather than throwing.
        DownloadServiceAPI.ServiceURL = "http://127.0.0.1:" & FreePort() & "/"
        Assert.Equal("", New DownloadServiceAPI().SearchBulk({"Mario.png"}, "Box", "Nintendo_64"))
    End Sub

    <Fact>
    Public Sub WebClient_With_Timeout_FailsOnceTimeoutHasPassed()
        ' The listener accepts connections into its backlog but never answers, so only the
        ' client's timeout can end the request.
        Dim Silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Silent.Start()
        Dim Started = Stopwatch.StartNew()
        Using Client As New WebClient_With_Timeout(1000)
            Assert.Throws(Of Net.WebException)(Sub() Client.DownloadString("http://127.0.0.1:" & CType(Silent.LocalEndpoint, Net.IPEndPoint).Port & "/"))
        End Using
        ' The lower bound 900 allows timer slack below the 1000 ms timeout, and 20000 only checks
        ' that the request did not hang.
        Assert.InRange(Started.ElapsedMilliseconds, 900, 20000)
        Silent.Stop()
    End Sub
End Class
