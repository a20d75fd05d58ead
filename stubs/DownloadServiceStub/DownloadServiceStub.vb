'' A stand-in for the download service: a small loopback server that answers the calls of
'' DownloadServiceAPI from what FOLDER holds, read anew at each request.
'' FOLDER/users.txt has one account a line, UserID,APIKey,UserType; each folder FOLDER/LOOKUP is
'' a system, named LOOKUP with each _ as a space, and each folder FOLDER/LOOKUP/MEDIA is one of
'' its media types, holding the files.
'' Started as: dotnet run --project stubs/DownloadServiceStub -- FOLDER PORT
Public Module DownloadServiceStub
    '' Only the listening thread reads and writes this.
    Private Sessions As New HashSet(Of String)

    Sub Main(ByVal args As String())
        Start(args(0), CInt(args(1)))
        Console.WriteLine("Download service stand-in on http://127.0.0.1:" & args(1) & "/ serving " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    '' Starts answering on 127.0.0.1:Port in the background; stopping the listener ends it.
    Public Function Start(ByVal Folder As String, ByVal Port As Integer) As Net.HttpListener
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Listening As New Threading.Thread(
            Sub()
                While Listener.IsListening
                    Try
                        Answer(Listener.GetContext(), Folder, "http://127.0.0.1:" & Port & "/")
                    Catch
                    End Try
                End While
            End Sub)
        Listening.IsBackground = True
        Listening.Start()
        Return Listener
    End Function

    Private Sub Answer(ByVal Context As Net.HttpListenerContext, ByVal Folder As String, ByVal BaseURL As String)
        Dim Request = Context.Request
        Dim Page As String = Mid(Uri.UnescapeDataString(Request.Url.AbsolutePath), 2)
        Dim Query = Request.QueryString
        Dim Form = Web.HttpUtility.ParseQueryString(New IO.StreamReader(Request.InputStream).ReadToEnd())
        Dim Lines As New List(Of String)
        If Page = "login.aspx" Then
            For Each User In IO.File.ReadAllLines(IO.Path.Combine(Folder, "users.txt"))
                Dim Parts As String() = Split(User, ",")
                If UBound(Parts) = 2 AndAlso Parts(0) = Form("user") AndAlso Parts(1) = Form("api") Then
                    Dim Session As String = Guid.NewGuid().ToString("N")
                    Sessions.Add(Session)
                    Lines.Add("<Login Session=""" & Session & """ UserType=""" & Trim(Parts(2)) & """/>")
                    Exit For
                End If
            Next
            If Lines.Count = 0 Then Lines.Add("<Login Session=""""/>")
        ElseIf Left(Page, 6) = "files/" Then
            Dim FilePath As String = IO.Path.Combine(Folder, Mid(Page, 7))
            If IO.File.Exists(FilePath) Then
                Dim Bytes As Byte() = IO.File.ReadAllBytes(FilePath)
                Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Else
                Context.Response.StatusCode = 404
            End If
        ElseIf Not Sessions.Contains(Query("sessionid") & "") Then
            Context.Response.StatusCode = 403
        ElseIf Page = "getsystems.aspx" Then
            For Each SystemFolder In IO.Directory.GetDirectories(Folder)
                Dim Lookup As String = IO.Path.GetFileName(SystemFolder)
                Dim Medias = IO.Directory.GetDirectories(SystemFolder).Select(Function(M) IO.Path.GetFileName(M))
                Lines.Add("<System Name=""" & Replace(Lookup, "_", " ") & """ Lookup=""" & Lookup & """ Media=""" & Join(Medias.ToArray(), ",") & """/>")
            Next
        ElseIf Page = "getmedias.aspx" Then
            Dim Extensions As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            For Each MediaFolder In IO.Directory.GetDirectories(Folder).SelectMany(Function(S) IO.Directory.GetDirectories(S))
                Dim Name As String = IO.Path.GetFileName(MediaFolder)
                If Not Extensions.ContainsKey(Name) Then Extensions(Name) = New List(Of String)
                For Each FileName In IO.Directory.GetFiles(MediaFolder)
                    Dim Ext As String = Mid(IO.Path.GetExtension(FileName), 2)
                    If Ext <> "" AndAlso Not Extensions(Name).Contains(Ext) Then Extensions(Name).Add(Ext)
                Next
            Next
            For Each Media In Extensions
                Lines.Add("<Media Name=""" & Media.Key & """ Extensions=""" & Join(Media.Value.ToArray(), ",") & """/>")
            Next
        ElseIf Page = "search.aspx" Then
            Dim Found As String = Match(Folder, Query, Query("search"))
            If Found = "" Then
                Lines.Add("<Result/>")
            Else
                Lines.Add("<Result URL=""" & FileURL(BaseURL, Query, Found) & """ CRC=""" & MD5(Found) & """/>")
            End If
        ElseIf Page = "searchbulk.aspx" Then
            Dim FileNames As String = Form("FileNames") & ""
            If FileNames = "system_intro" OrElse FileNames = "database" Then
                For Each FileName In MediaFiles(Folder, Query)
                    Lines.Add(IO.Path.GetFileName(FileName) & ", " & FileURL(BaseURL, Query, FileName) & ", " & MD5(FileName))
                Next
            Else
                For Each Name In Split(FileNames, vbCrLf)
                    Dim Found As String = Match(Folder, Query, IO.Path.GetFileNameWithoutExtension(Name))
                    If Found = "" Then
                        Lines.Add(Name & ",{NotFound}")
                    Else
                        Lines.Add(Name & ", " & FileURL(BaseURL, Query, Found) & ", " & MD5(Found))
                    End If
                Next
            End If
        Else
            Context.Response.StatusCode = 404
        End If
        If Lines.Count > 0 Then
            Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes(Join(Lines.ToArray(), vbCrLf))
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        End If
        Context.Response.Close()
    End Sub

    '' The files of the media folder that the query's system and media name; none where it is missing.
    Private Function MediaFiles(ByVal Folder As String, ByVal Query As Specialized.NameValueCollection) As String()
        Dim MediaFolder As String = IO.Path.Combine(Folder, Query("system") & "", Query("media") & "")
        If Not IO.Directory.Exists(MediaFolder) Then Return New String() {}
        Return IO.Directory.GetFiles(MediaFolder)
    End Function

    '' The file whose name without extension equals Name, case ignored; "" where there is none.
    Private Function Match(ByVal Folder As String, ByVal Query As Specialized.NameValueCollection, ByVal Name As String) As String
        For Each FileName In MediaFiles(Folder, Query)
            If LCase(IO.Path.GetFileNameWithoutExtension(FileName)) = LCase(Name) Then Return FileName
        Next
        Return ""
    End Function

    Private Function FileURL(ByVal BaseURL As String, ByVal Query As Specialized.NameValueCollection, ByVal FileName As String) As String
        Return BaseURL & "files/" & Query("system") & "/" & Query("media") & "/" & IO.Path.GetFileName(FileName)
    End Function

    Private Function MD5(ByVal FileName As String) As String
        Return Convert.ToHexString(Security.Cryptography.MD5.HashData(IO.File.ReadAllBytes(FileName)))
    End Function
End Module
