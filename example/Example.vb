'' Signs in, lists the systems, then searches, downloads and bulk-searches the given names.
'' dotnet run --project example -- SERVICEURL USERID APIKEY LOOKUP MEDIA NAME...
Module Example
    Function Main(ByVal args As String()) As Integer
        Dim API As New Download_Service_API.DownloadServiceAPI
        ' ServiceURL is set through the class name, so it is shared by every instance and has to
        ' hold the service address before Login sends anything.
        Download_Service_API.DownloadServiceAPI.ServiceURL = args(0)
        If Not API.Login(Download_Service_API.DownloadServiceAPI.Service.emumovies, args(1), args(2), "Example") Then
            Console.WriteLine("Login failed")
            Return 1
        End If
        Console.WriteLine("Logged in, UserType " & API.UserType)

        For Each Sys In API.GetSystems()
            Console.WriteLine(Sys.Name & " (" & Sys.ID & ")")
            For Each Media In Sys.Medias
                Console.WriteLine("    " & Media.Name & ": " & If(Media.Extensions Is Nothing, "", Join(Media.Extensions, ",")))
            Next
        Next

        ' Arguments 0 to 4 are URL, user ID, API key, lookup and media, so the names start at
        ' index 5; with no names the loops below do nothing.
        Dim Names As String() = args.Skip(5).ToArray()
        For Each Name In Names
            ' Search takes the media (args(4)) before the lookup (args(3)), the reverse of the
            ' command-line order.
            Dim Result = API.Search(Name, args(4), args(3))
            If Result.Found Then
                Console.WriteLine(Name & ": " & Result.DownloadURL & " CRC " & Result.CRC & " -> " & Name & "." & Result.FileExtension)
                API.DownloadFile(Result, Name & "." & Result.FileExtension)
            Else
                Console.WriteLine(Name & ": not found")
            End If
        Next

        ' Passes the same names through SearchBulk and prints its reply unchanged.
        Console.WriteLine(API.SearchBulk(Names, args(4), args(3)))
        Return 0
    End Function
End Module
