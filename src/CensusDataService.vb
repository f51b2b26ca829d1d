' Exposes the folder tree under kmzdata in the site root as a chain of script-callable JSON
' lookups: topic folders, then variable folders inside a topic, then year folders, then geography
' folders. Each method lists the names of the immediate subfolders at one level, joins them with
' semicolons and wraps them in a one-property JSON object. Callers walk the levels in order,
' passing back names from earlier answers, and the three deeper lookups resolve their path through
' KmzDataDirectory.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services

<System.Web.Script.Services.ScriptService()> _
<System.Web.Services.WebService(Namespace:="http://census-maps.example/censusdata/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class CensusDataService
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function GetTopics() As String
        'gets acs, public health insurance, and education topics
        Dim topics As String = ""
        ' Takes no caller input, so the data root is read directly rather than through the path
        ' check in KmzDataDirectory.
        Dim di As New IO.DirectoryInfo(Server.MapPath("~") & "\kmzdata\")
        For Each diSubDir As IO.DirectoryInfo In di.GetDirectories
            topics &= diSubDir.Name & ";"
        Next diSubDir
        ' TrimEnd drops the separator after the last name, so folders A and B give
        ' {"topics":"A;B"}; with no subfolders the value is an empty string.
        Return "{""topics"":""" & topics.TrimEnd(";"c) & """}"
    End Function

    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function GetVariables(ByVal topic As String) As String
        'gets acs, public health insurance, and education variables
        Dim variables As String = ""
        ' The topic comes from the client, so it is resolved through KmzDataDirectory, which
        ' throws ArgumentException for a path outside kmzdata.
        Dim di As IO.DirectoryInfo = KmzDataDirectory(topic)
        For Each diSubDir As IO.DirectoryInfo In di.GetDirectories
            variables &= diSubDir.Name & ";"
        Next diSubDir
        Return "{""variables"":""" & variables.TrimEnd(";"c) & """}"
    End Function

    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function GetYears(ByVal topic As String, ByVal variable As String) As String
        'gets years these variables are available in
        Dim years As String = ""
        Dim di As IO.DirectoryInfo = KmzDataDirectory(topic, variable)
        For Each diSubDir As IO.DirectoryInfo In di.GetDirectories
            years &= diSubDir.Name & ";"
        Next diSubDir
        Return "{""years"":""" & years.TrimEnd(";"c) & """}"
    End Function

    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function GetGeographies(ByVal topic As String, ByVal variable As String, ByVal year As String) As String
        'gets geographies these variables are available in (varies by year)
        Dim geographies As String = ""
        Dim di As IO.DirectoryInfo = KmzDataDirectory(topic, variable, year)
        For Each diSubDir As IO.DirectoryInfo In di.GetDirectories
            geographies &= diSubDir.Name & ";"
        Next diSubDir
        Return "{""geographies"":""" & geographies.TrimEnd(";"c) & """}"
    End Function

    ''' <summary>
    ''' Joins the parts with backslashes under kmzdata, and GetFullPath collapses any ".." segments
    ''' before the prefix test. For example, topic "..\bin" resolves to a sibling of kmzdata and is
    ''' rejected. A path that stays inside but does not exist is not rejected here; GetDirectories
    ''' on the returned object then throws DirectoryNotFoundException.
    ''' </summary>
    Private Function KmzDataDirectory(ByVal ParamArray parts() As String) As IO.DirectoryInfo
        Dim basePath As String = IO.Path.GetFullPath(Server.MapPath("~") & "\kmzdata\")
        Dim fullPath As String = IO.Path.GetFullPath(Server.MapPath("~") & "\kmzdata\" & String.Join("\", parts) & "\")
        ' Both paths end in a backslash, so a sibling folder such as kmzdata2 fails the prefix
        ' test; the comparison ignores case, as Windows paths do.
        If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("The requested data set is not available.")
        End If
        Return New IO.DirectoryInfo(fullPath)
    End Function

End Class
