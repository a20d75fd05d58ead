''' <summary>
''' Wraps a media-download web service in a COM-visible class. Login posts the credentials and keeps
''' the session ID parsed from the response. GetSystems, Search and SearchBulk append that session
''' ID to their queries, and it is empty if Login was not called or failed. GetSystems joins two
''' responses, a system list and a media-extension list, into System records. Search yields a
''' SearchResult whose DownloadURL is then passed to DownloadFile, while SearchBulk posts many names
''' at once and returns the raw reply text. Responses are read by searching the text for attribute
''' markers, not by an XML parser.
''' </summary>
<ComClass(DownloadServiceAPI.ClassId, DownloadServiceAPI.InterfaceId, DownloadServiceAPI.EventsId)>
Public Class DownloadServiceAPI
''' <summary>
''' These three GUIDs feed the ComClass attribute and fix the COM class, interface and event
''' identities that registered clients bind to.
''' </summary>
Public Const ClassId As String = "5e91b11f-e37b-4b63-9269-a1cbe7a572b9"

Public Const InterfaceId As String = "eb3c3539-00e3-4086-86f5-e953ca96ba54"

Public Const EventsId As String = "f95ac114-f2c6-4f9a-974b-239f359d1214"
    Enum Service
        emumovies
    End Enum

    Structure Media
        Dim Name As String
        Dim Extensions As String()
    End Structure

    Structure System
        Dim Name As String
        Dim ID As String
        Dim Medias As Media()
    End Structure

    Structure SearchResult
        Dim Found As Boolean
        Dim CRC As String
        Dim DownloadURL As String
        Dim FileExtension As String
    End Structure

    Public Shared AttemptedLogin As Boolean = False
    Public Shared HasLoggedIn As Boolean = False
    Public Shared ServiceURL As String = "https://api.gamesdbase.com/"
    ''' <summary>
    ''' Session ID set only by Login and sent by every later service query; it stays empty until a
    ''' login response carries a non-empty Session value.
    ''' </summary>
    Private _Session As String
    ''' <summary>
    ''' Set from the UserType attribute of a successful login response; it keeps its old value if
    ''' that attribute is missing or empty.
    ''' </summary>
    Public UserType As Integer
    ''' <summary>
    ''' Log in to the service, and all subsequent downloads will consume the user's Download Limit.
    ''' </summary>
    Public Function Login(Service As Service, UserID As String, Password As String, ProductID As String) As Boolean

        Dim oWeb As Global.System.Net.WebClient = New Global.System.Net.WebClient
        Dim result As String = ""
        ' Cleared first so that a failed or thrown attempt leaves no earlier session behind and
        ' Login returns False.
        _Session = ""
        oWeb.Headers("Content-Type") = "application/x-www-form-urlencoded"
        Dim data As String = "user=" & Global.System.Web.HttpUtility.UrlEncode(UserID) & "&api=" & Global.System.Web.HttpUtility.UrlEncode(Password) & "&product=" & ProductID

        ' Any network error is swallowed here, and success is then judged only by whether a
        ' session was parsed.
        Try
            result = oWeb.UploadString(ServiceURL & "login.aspx", data)
            ' InStr is 1-based. For a response containing Session="ab12", StartIndex points at S,
            ' and adding the 9 characters of Session=" lands on a. The value is cut at the next
            ' quote, giving ab12, while an empty value "" is skipped.
            Dim StartIndex = InStr(result, "Session=""")
            If StartIndex > 0 Then
                StartIndex = StartIndex + Len("Session=""")
                If Mid(result, StartIndex, 1) <> """" Then
                    result = Mid(result, StartIndex)
                    Me._Session = Mid(result, 1, InStr(result, """") - 1)
                End If
            End If
        Catch
        End Try

        '' The User ID And API Key are not necessary here. If the session ID is valid, you're logged in
        If Me._Session <> "" Then
            Dim StartIndex = InStr(result, "UserType=""")
            If StartIndex > 0 Then
                StartIndex = StartIndex + Len("UserType=""")
                If Mid(result, StartIndex, 1) <> """" Then
                    result = Mid(result, StartIndex)
                    ' This is parsed like the session. The value goes through CInt, so a
                    ' non-numeric UserType raises an exception out of Login.
                    UserType = CInt(Mid(result, 1, InStr(result, """") - 1))
                End If
            End If
            oWeb.Dispose()
            Return True
        Else
            oWeb.Dispose()
            Return False
        End If
    End Function

    ''returns available systems and medias
    Public Function GetSystems() As System()
        Dim result As String = ""
        Try
            ' A failed download is ignored here, and the empty result then fails the marker check
            ' below and raises the generic error.
            result = Me.DownloadString(ServiceURL & "getsystems.aspx?sessionid=" & Me._Session)
        Catch ex As Exception
        End Try

        '' Add Check if data successfully completed
        If InStr(result, "<System ") <= 0 Then
            Throw New Exception("Error downloading systems")
        End If

        ''System Names and lookup values and image types per system:
        Dim SysA As New ArrayList
        Dim Lines As String()
        Dim Line As String
        Dim LinePart1 As String
        Dim LinePart2 As String
        Dim Num1 As Integer
        Dim Num2 As Integer
        ' Parsing expects CR LF line breaks and one System element per line. Attribute order
        ' matters, because each value is the next quoted text after the previous match.
        Lines = Split(result, vbCrLf)
        For Each Line In Lines
            ' For a line such as <System Name="Arcade" Lookup="ARC" Media="Box,Snap">, the first
            ' quoted value gives Arcade. The value after Lookup gives ARC and the one after Media
            ' gives Box,Snap, packed as Arcade, padding, ||, ARC, padding, ||, Box,Snap.
            If InStr(Line, "<System ") > 0 Then
                Num1 = InStr(Line, """")
                LinePart2 = Mid(Line, Num1 + Len(""""))
                LinePart1 = ""
                LinePart1 = LinePart1 & Mid(LinePart2, 1, InStr(LinePart2, """") - 1)
                ' The space padding does no harm because Trim strips it when the record is split
                ' on || below.
                LinePart1 = LinePart1 & "                                                                                                                              ||"

                ''LookupValue
                Num1 = InStr(Num1, Line, "Lookup")
                Num1 = InStr(Num1, Line, """")
                LinePart2 = Mid(Line, Num1 + Len(""""))
                LinePart1 = LinePart1 & Mid(LinePart2, 1, InStr(LinePart2, """") - 1)
                LinePart1 = LinePart1 & "                                                                                                                              ||"

                ''Media Methods
                Num1 = InStr(Num1, Line, "Media")
                Num1 = InStr(Num1, Line, """")
                LinePart2 = Mid(Line, Num1 + Len(""""))
                LinePart1 = LinePart1 & Mid(LinePart2, 1, InStr(LinePart2, """") - 1)

                SysA.Add(LinePart1)
            End If
        Next
        If SysA.Count = 0 Then
            Throw New Exception("Error downloading systems")
        End If

        '' Get the Media Extensions list (Such As png, jpg, jpeg, mp4, avi, Each image could have different file extensions
        result = ""
        Try
            result = Me.DownloadString(ServiceURL & "getmedias.aspx?sessionid=" & Me._Session)
        Catch ex As Exception
            ' Unlike the system download, a failure here raises at once.
            Throw New Exception("Error downloading media extensions")
        End Try

        '' Media Extensions NOT grouped by system Like the above system array
        Lines = Split(result, vbCrLf)
        Dim MediaA As New ArrayList
        Dim LineP1 As String
        Dim LineP2 As String
        For Each Line In Lines
            If InStr(Line, "<Media ") > 0 Then
                Num2 = InStr(Line, """")
                LineP2 = Mid(Line, Num2 + Len(""""))
                LineP1 = ""
                ' Media names are lowercased here and compared through LCase again when matched,
                ' so matching ignores case.
                LineP1 = LineP1 & LCase(Mid(LineP2, 1, InStr(LineP2, """") - 1))
                LineP1 = LineP1 & "||"

                ''Media Extensions
                Num2 = InStr(Num2, Line, "Extensions")
                Num2 = InStr(Num2, Line, """")
                LineP2 = Mid(Line, Num2 + Len(""""))
                LineP1 = LineP1 & Mid(LineP2, 1, InStr(LineP2, """") - 1)
                MediaA.Add(LineP1)
            End If
        Next
        If MediaA.Count = 0 Then
            Throw New Exception("Error downloading media extensions")
        End If

        '' Make sure each system also has all of its media extensions available
        Dim ReturnS(SysA.Count - 1) As System
        Dim Parts As String()
        Dim MediaNames As String()
        Dim MediaParts As String()
        Dim CurrentExtension As Integer
        Dim MediaLine As String
        Dim MediaExtensions As String()
        For CurrentLine = 0 To SysA.Count - 1
            Parts = Split(SysA(CurrentLine).ToString, "||")
            ReturnS(CurrentLine).Name = Trim(Parts(0))
            ReturnS(CurrentLine).ID = Trim(Parts(1))
            ' An empty media list still yields one Media with an empty name, because Split returns
            ' one element.
            MediaNames = Split(Parts(2), ",")
            ReDim ReturnS(CurrentLine).Medias(UBound(MediaNames))
            For CurrentMedia = 0 To UBound(MediaNames)
                ReturnS(CurrentLine).Medias(CurrentMedia).Name = MediaNames(CurrentMedia)
                ' This is a linear scan per media, and the first entry with a matching name wins.
                ' A media with no entry keeps Extensions as Nothing.
                For Each MediaLine In MediaA
                    MediaParts = Split(MediaLine, "||")
                    If LCase(MediaParts(0)) = LCase(ReturnS(CurrentLine).Medias(CurrentMedia).Name) Then
                        MediaExtensions = Split(MediaParts(1), ",")
                        ReDim ReturnS(CurrentLine).Medias(CurrentMedia).Extensions(UBound(MediaExtensions))
                        For CurrentExtension = 0 To UBound(MediaExtensions)
                            ReturnS(CurrentLine).Medias(CurrentMedia).Extensions(CurrentExtension) = MediaExtensions(CurrentExtension)
                        Next
                        Exit For
                    End If
                Next
            Next
        Next
        Return ReturnS
    End Function

    ''Downloads the search result/updates search result with actual file location and crc/extension
    Sub DownloadFile(ByVal SearchResult As SearchResult, ByVal FilePath As String)
        Dim wc As New Global.System.Net.WebClient
        Try
            ' The client is disposed on both paths and the exception is rethrown. The passed
            ' SearchResult is only read, never updated.
            wc.DownloadFile(SearchResult.DownloadURL, FilePath)
        Catch ex As Exception
            wc.Dispose()
            Throw ex
        End Try
        wc.Dispose()
    End Sub

    ''Search returns download usage
    ''Returns a SearchResult type instance... But the DownloadURL must still be called with the DownloadFile command above to consume daily usage
    Public Function Search(ByVal Text As String, ByVal MediaType As String, ByVal SystemID As String) As SearchResult
        Dim result As String = ""
        Try
            result = Me.DownloadString(ServiceURL & "search.aspx?search=" & Global.System.Web.HttpUtility.UrlEncode(Text) & "&system=" & SystemID & "&media=" & MediaType & "&sessionid=" & Me._Session)
        Catch ex As Exception
            ' A Static local in an instance method keeps one failure count per instance across
            ' calls, and it is never reset. Failures 1 to 10 fall through with an empty result and
            ' return Found = False, and the eleventh throws.
            Static TryAttempts As Integer
            TryAttempts = TryAttempts + 1
            If TryAttempts > 10 Then
                Throw New Exception("Error Performing Search")
            End If
        End Try
        Dim RetVal As New SearchResult
        Dim DLURL As String = ""
        Dim StartIndex = InStr(result, "URL=""")
        If StartIndex > 0 Then
            StartIndex = StartIndex + Len("URL=""")
            ' An empty URL value counts as not found, so RetVal keeps Found = False and empty
            ' fields.
            If Mid(result, StartIndex, 1) <> """" Then
                result = Mid(result, StartIndex)
                DLURL = Mid(result, 1, InStr(result, """") - 1)
            End If
        End If
        If DLURL <> "" Then
            RetVal.DownloadURL = DLURL
            RetVal.Found = True
            ' result was cut to start at the URL value, so a CRC attribute is found only if it
            ' comes after URL in the response.
            StartIndex = InStr(result, "CRC=""")
            If StartIndex > 0 Then
                StartIndex = StartIndex + Len("CRC=""")
                If Mid(result, StartIndex, 1) <> """" Then
                    result = Mid(result, StartIndex)
                    RetVal.CRC = Mid(result, 1, InStr(result, """") - 1)
                End If
            End If
            ' This takes the text after the last dot, so a URL ending in game.png gives png. With
            ' no dot, InStrRev returns 0 and the whole URL is returned.
            Dim Ext As String = Mid(DLURL, InStrRev(DLURL, ".") + 1)
            RetVal.FileExtension = Ext

        End If
        Search = RetVal

    End Function

    ''Bulk search returns multi-line result instead of XML... You don't need to download the main search site for each file with this function
    ''crc can be used to compare file contents downloaded to result value
    ''downloadURL will be the url of the file to download

    'results downl, File, crcMD5
    'Hacker_Kitty_Screen_02.png, Hacker_Kitty_Screen_02[crc__6berbabdb54312e9].png, CD3CEE85A5183273C426CD1B3EC442FA
    'results (download, File, crcMD5) may be similar To above If matching file found, Or the following:
    'Hacker_Kitty_Screen_02.png,{NotFound}
    Public Function SearchBulk(ByVal FilenameList As String(), ByVal MediaType As String, ByVal SystemID As String) As String
        ' The timeout is in milliseconds, so 240000 is four minutes per request.
        Dim wc As New WebClient_With_Timeout(240000)
        Dim vals As Global.System.Collections.Specialized.NameValueCollection = New Global.System.Collections.Specialized.NameValueCollection()
        Dim buff As String = ""
        For Each FileName In FilenameList
            If buff <> "" Then buff &= vbCrLf
            buff &= FileName
        Next
        ' For media types containing system_intro or database, that keyword is posted in place of
        ' the joined file names, and the names are not sent.
        If InStr(LCase(MediaType), "system_intro") > 0 Then
            vals.Add("FileNames", "system_intro")
        Else
            If InStr(LCase(MediaType), "database") > 0 Then
                vals.Add("FileNames", "database")
            Else
                vals.Add("FileNames", buff)
            End If
        End If
        Dim result() As Byte
        Try
            ' The names go out in the form field FileNames, one per line, joined with CR LF.
            result = wc.UploadValues(New Uri(ServiceURL & "searchbulk.aspx?system=" & SystemID & "&media=" & MediaType & "&sessionid=" & Me._Session), "POST", vals)
        Catch
            wc.Dispose()
            wc = Nothing
            Return ""
        End Try
        wc.Dispose()
        wc = Nothing
        ' The response bytes are decoded as UTF-8.
        Return Global.System.Text.Encoding.UTF8.GetString(result)
    End Function

    Private Function DownloadString(ByVal URL As String) As String
        ' GetSystems and Search both use this helper. It disposes the client whether or not the
        ' download succeeds and passes any failure to the caller.
        Dim wc As New Global.System.Net.WebClient()
        Dim result As String = ""
        Try
            result = wc.DownloadString(URL)
            wc.Dispose()
            wc = Nothing
            Return result
        Catch ex As Exception
            wc.Dispose()
            wc = Nothing
            Throw ex
        End Try
    End Function
End Class
