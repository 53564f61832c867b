Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports System.Xml.Linq
Imports MySqlConnector

''' <summary>A browser's session on the running page (run.sh starts it): cookies, the sign-in stand-in, postbacks, page methods.</summary>
Public Class Browser
    Public Const Page As String = "/src/LR_ResultVerificationHome.aspx"
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:8080")}

    ''' <summary>Signs in through the stand-in and opens the page, as a user does before any page method.</summary>
    Public Shared Function SignedIn(Optional userCode As String = "U1", Optional hoCode As String = "H1") As Browser
        Dim browser As New Browser
        browser.SignIn(userCode, hoCode)
        browser.OpenHtml()
        Return browser
    End Function

    Public Sub SignIn(userCode As String, hoCode As String)
        Dim form As New Dictionary(Of String, String) From {{"UserCode", userCode}, {"HoCode", hoCode}, {"UserName", userCode}}
        client.PostAsync("/stubs/Login.aspx", New FormUrlEncodedContent(form)).Result.Dispose()
    End Sub

    Public Function Open() As HttpResponseMessage
        Return client.GetAsync(Page & "?Module=LR").Result
    End Function

    Public Function OpenHtml() As String
        Return Open().Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the page's form back as a click on the control target, with the given fields by ID.</summary>
    Public Function PostBack(html As String, target As String, fields As Dictionary(Of String, String)) As String
        Dim form As New Dictionary(Of String, String)
        For Each hidden As Match In Regex.Matches(html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = WebUtility.HtmlDecode(hidden.Groups(2).Value)
        Next
        form("__EVENTTARGET") = "ctl00$MainContent$" & target
        For Each field As KeyValuePair(Of String, String) In fields
            form("ctl00$MainContent$" & field.Key) = field.Value
        Next
        Return client.PostAsync(Page & "?Module=LR", New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Calls a page method with its named arguments and answers its d.</summary>
    Public Function Method(name As String, arguments As Object) As String
        Dim json As New JavaScriptSerializer
        Dim content As New StringContent(json.Serialize(arguments), Encoding.UTF8, "application/json")
        Dim answer As String = client.PostAsync(Page & "/" & name, content).Result.Content.ReadAsStringAsync().Result
        Return CStr(json.Deserialize(Of Dictionary(Of String, Object))(answer)("d"))
    End Function

    ''' <summary>Calls a page method that takes paramData, given as "key=value" pairs.</summary>
    Public Function Send(name As String, ParamArray pairs() As String) As String
        Return Method(name, New With {.paramData = pairs.ToDictionary(Function(p) p.Split("="c)(0), Function(p) p.Substring(p.IndexOf("="c) + 1))})
    End Function

    ''' <summary>The results grid as LoadDocHome asks for it.</summary>
    Public Function Grid(billNo As String, Optional ptNo As String = "", Optional sampNo As String = "", Optional dblVeri As String = "N") As String
        Return Send("DrawResult", "pg_Code=PG1,PG2,", "BillNo=" & billNo, "Pt_No=" & ptNo, "SampNo=" & sampNo, "DblVeri=" & dblVeri, "ProResult=N", "HeadID=H")
    End Function
End Class

''' <summary>Loads the tests' own data (data.sql) into the page's database once, and reads it back.</summary>
Public Class LabData
    Private Shared ReadOnly Root As String = FindRoot()

    Private Shared Function FindRoot() As String
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(folder.FullName, "Web.config"))
            folder = folder.Parent
        End While
        Return folder.FullName
    End Function

    Private Shared Function Connect() As MySqlConnection
        Dim setting As XElement = XDocument.Load(Path.Combine(Root, "Web.config")).Descendants("add").First(Function(e) CStr(e.Attribute("name")) = "LabDb")
        Dim connection As New MySqlConnection(CStr(setting.Attribute("connectionString")))
        connection.Open()
        Return connection
    End Function

    Public Sub New()
        Using connection As MySqlConnection = Connect(), command As New MySqlCommand(File.ReadAllText(Path.Combine(Root, "tests", "data.sql")), connection)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Value(sql As String) As String
        Using connection As MySqlConnection = Connect(), command As New MySqlCommand(sql, connection)
            Return Convert.ToString(command.ExecuteScalar())
        End Using
    End Function
End Class

<CollectionDefinition("Lab")>
Public Class LabCollection
    Implements ICollectionFixture(Of LabData)
End Class
