Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json
Imports Xunit

''' <summary>
''' Serves a copy of the site with the README's start script, on a free loopback port, over a
''' kmzdata tree of its own.
''' </summary>
Public Class ServedSite
    Implements IDisposable

    ''' <summary>
    ''' Integration tests for the census data web service: the ServedSite fixture copies the
    ''' service's asmx page and bin assemblies into a fresh temp folder, builds a kmzdata folder
    ''' tree, and starts the repository's serve script through bash on a loopback port. xUnit builds
    ''' one ServedSite for the whole CensusDataServiceTests class, so every test posts to the same
    ''' running server. The constructor returns only once GetTopics answers with a "d" property, and
    ''' Dispose stops the server before deleting the folder. Tests read back semicolon-separated
    ''' folder listings and compare them with the tree built here.
    ''' </summary>
    Private ReadOnly site As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly server As Process
    Private ReadOnly client As New HttpClient()
    Private ReadOnly baseUrl As String

    Public Sub New()
        ' The repository root is taken as four directories above the test output directory, where
        ' src and the serve script are expected.
        Dim repo As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
        Dim src As String = Path.Combine(repo, "src")
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        File.Copy(Path.Combine(src, "CensusDataService.asmx"), Path.Combine(site, "CensusDataService.asmx"))
        For Each dll As String In Directory.GetFiles(Path.Combine(src, "bin"))
            File.Copy(dll, Path.Combine(site, "bin", Path.GetFileName(dll)))
        Next
        ' Each level has two entries, so each listing test expects two names: acs holds income and
        ' poverty, and income holds 2010 and 2015.
        For Each folder As String In {"acs/income/2010/county", "acs/income/2010/tract", "acs/income/2015/state", "acs/poverty/2012", "education/attainment"}
            Directory.CreateDirectory(Path.Combine(site, "kmzdata", folder))
        Next
        ' Port 0 makes the operating system pick a free port, and the listener is stopped so the
        ' server can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        baseUrl = $"http://127.0.0.1:{port}/CensusDataService.asmx/"
        server = Process.Start("bash", {Path.Combine(repo, "serve"), site, port.ToString()})
        Dim deadline As Date = Date.Now.AddSeconds(60)
        Do
            Try
                ' While the server is not yet listening the request fails, so it is retried every
                ' 500 ms until the 60-second deadline.
                If Post("GetTopics", "{}").Contains("""d""") Then Exit Do
            Catch ex As HttpRequestException
            End Try
            If Date.Now > deadline Then Throw New TimeoutException("The site did not start.")
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Public Function Post(method As String, json As String) As String
        Dim content As New StringContent(json, Encoding.UTF8, "application/json")
        Return client.PostAsync(baseUrl & method, content).Result.Content.ReadAsStringAsync().Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server gets TERM and is awaited before the folder is deleted, so no files are still
        ' in use.
        Process.Start("kill", {"-TERM", server.Id.ToString()}).WaitForExit()
        server.WaitForExit()
        Directory.Delete(site, True)
    End Sub
End Class

Public Class CensusDataServiceTests
    Implements IClassFixture(Of ServedSite)

    Private ReadOnly site As ServedSite

    Public Sub New(site As ServedSite)
        Me.site = site
    End Sub

    ''' <summary>The names one method lists, sorted, from {"d":"{\"name\":\"a;b\"}"}.</summary>
    Private Function Listing(method As String, json As String, name As String) As String()
        ' The "d" property holds JSON as a string, so it is parsed a second time.
        Dim d As String = JsonDocument.Parse(site.Post(method, json)).RootElement.GetProperty("d").GetString()
        Dim names As String() = JsonDocument.Parse(d).RootElement.GetProperty(name).GetString().Split(";"c)
        ' Ordinal sorting makes the result independent of the order in which folders are
        ' enumerated.
        Array.Sort(names, StringComparer.Ordinal)
        Return names
    End Function

    <Fact>
    Public Sub GetTopicsListsTheTopicFolders()
        Assert.Equal({"acs", "education"}, Listing("GetTopics", "{}", "topics"))
    End Sub

    <Fact>
    Public Sub GetVariablesListsTheFoldersOfATopic()
        Assert.Equal({"income", "poverty"}, Listing("GetVariables", "{""topic"":""acs""}", "variables"))
    End Sub

    <Fact>
    Public Sub GetYearsListsTheFoldersOfAVariable()
        Assert.Equal({"2010", "2015"}, Listing("GetYears", "{""topic"":""acs"",""variable"":""income""}", "years"))
    End Sub

    <Fact>
    Public Sub GetGeographiesListsTheFoldersOfAYear()
        Assert.Equal({"county", "tract"}, Listing("GetGeographies", "{""topic"":""acs"",""variable"":""income"",""year"":""2010""}", "geographies"))
    End Sub

    <Fact>
    Public Sub APathThatClimbsOutOfKmzdataIsRefused()
        ' A variable of "../../.." would resolve outside kmzdata, so the answer must carry the
        ' error text and no "d" result.
        Dim answer As String = site.Post("GetYears", "{""topic"":""acs"",""variable"":""../../..""}")
        Assert.Contains("The requested data set is not available.", answer)
        Assert.DoesNotContain("""d""", answer)
    End Sub
End Class
