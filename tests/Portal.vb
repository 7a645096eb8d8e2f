' Test helpers: the database rows of the start data, and a browser that signs in through the
' sign-in stand-in and posts the page's forms with their view state and session cookie.
Imports System.Configuration
Imports System.Data.Odbc
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests reach Sql and ResetDatabase unqualified. The assembly attribute above makes them run one
''' at a time, because they share one database and one site.
''' </summary>
Public Module Portal

    ''' <summary>
    ''' ODBC binds "?" markers by position, so values must follow the order of the markers.
    ''' Statements that return no rows, such as TRUNCATE, yield an empty table.
    ''' </summary>
    Public Function Sql(ByVal statement As String, ByVal ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using connection As New OdbcConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim command As New OdbcCommand(statement, connection)
            For Each value As Object In values
                command.Parameters.AddWithValue("?", value)
            Next
            connection.Open()
            dt.Load(command.ExecuteReader())
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Empties every table and loads the start data again, with no licence.
    ''' </summary>
    Public Sub ResetDatabase()
        For Each table As String In {"PR_ADDomains", "PR_PrivilegedAccounts", "PR_Users", "PR_SecurityGroups", "PR_SecurityGroupMembers", "PR_SecurityAdmins", "PR_License"}
            Sql("TRUNCATE TABLE [" & table & "]")
        Next
        ' Statements are split on a semicolon followed directly by a line feed. With CRLF line
        ' ends that separator never matches, and the whole file is sent as one statement.
        For Each statement As String In IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "startdata.sql")).Split({";" & vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If statement.Trim <> "" Then Sql(statement)
        Next
    End Sub

End Module

Public Class Browser

    Private ReadOnly Client As HttpClient
    Public Status As HttpStatusCode
    Public Location As String
    Public Body As String

    Public Sub New(Optional ByVal account As String = "CORP\secadmin")
        ' With redirects off, a redirect's target stays readable in Location. The cookie container
        ' keeps the session between posts.
        Client = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer})
        ' Every request signs in with Basic authentication as the given account, and the password
        ' is always "any".
        Client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(account & ":any")))
        ' The first GET fills Body, so Post has hidden fields to copy.
        Send(Nothing)
    End Sub

    ''' <summary>
    ''' Posts the form with its hidden fields and the given name and value pairs.
    ''' </summary>
    Public Function Post(ByVal ParamArray fields() As String) As Browser
        Dim form As New List(Of KeyValuePair(Of String, String))
        ' The pattern needs the attributes in the order type, name, id, value. A hidden field
        ' named in the given fields is skipped, so the caller's value replaces it.
        For Each hidden As Match In Regex.Matches(Body, "type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            If Array.IndexOf(fields, hidden.Groups(1).Value) < 0 Then form.Add(New KeyValuePair(Of String, String)(hidden.Groups(1).Value, WebUtility.HtmlDecode(hidden.Groups(2).Value)))
        Next
        ' Fields are read as name and value pairs, so an odd count throws on the last name.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Send(New FormUrlEncodedContent(form))
    End Function

    Public Function Search(ByVal name As String, Optional ByVal domain As String = "CORP") As Browser
        ' ASP.NET takes an image button's click from its .x and .y coordinates, so any values work
        ' here.
        Return Post("SecurityGroupName", name, "ADDomainComboBox", domain, "SearchButton.x", "5", "SearchButton.y", "5")
    End Function

    ''' <summary>
    ''' The options of a select, as value and text.
    ''' </summary>
    Public Function Options(ByVal id As String) As Dictionary(Of String, String)
        Dim found As New Dictionary(Of String, String)
        ' The id must be the select's first attribute. If no such select exists, the match is
        ' empty and so is the dictionary.
        Dim list As String = Regex.Match(Body, "<select id=""" & id & """.*?</select>", RegexOptions.Singleline).Value
        For Each item As Match In Regex.Matches(list, "<option value=""([^""]*)""[^>]*>\s*([^<]*?)\s*</option>")
            ' Option text is trimmed and HTML-decoded. A repeated value keeps the last text.
            found(item.Groups(1).Value) = WebUtility.HtmlDecode(item.Groups(2).Value)
        Next
        Return found
    End Function

    Public ReadOnly Property StatusLabel As String
        Get
            ' Returns an empty string when the page has no StatusLabel span, for example on a
            ' redirect.
            Return Regex.Match(Body, "<span id=""StatusLabel"">([^<]*)</span>").Groups(1).Value
        End Get
    End Property

    Private Function Send(ByVal form As HttpContent) As Browser
        ' Every request goes to addgroup.aspx, as a GET when there is no form and as a POST
        ' otherwise.
        Dim request As New HttpRequestMessage(If(form Is Nothing, HttpMethod.Get, HttpMethod.Post), "http://127.0.0.1:8080/addgroup.aspx")
        request.Content = form
        Dim response As HttpResponseMessage = Client.SendAsync(request).Result
        Status = response.StatusCode
        ' OriginalString keeps the header as sent, so relative targets such as "/default.aspx"
        ' compare directly.
        Location = If(response.Headers.Location Is Nothing, "", response.Headers.Location.OriginalString)
        Body = response.Content.ReadAsStringAsync().Result
        Return Me
    End Function

End Class
