Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' A browser for the tests: gets a page of the started site as a seed account, and posts a page's
''' form back with its hidden fields (__VIEWSTATE, __EVENTVALIDATION), its selections and the
''' fields given.
''' </summary>
Public Class Site
    ''' <summary>
    ''' Base address of the started site; paths given to Get are appended to it.
    ''' </summary>
    Public Const Root As String = "http://127.0.0.1:18080/"
    ''' <summary>
    ''' Every request of this browser shares the container, so the session cookie set at sign-in is
    ''' sent with each later request.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer
    ''' <summary>
    ''' Sent as both the user name and the password in each request's Basic Authorization header.
    ''' </summary>
    Private ReadOnly account As String
    ''' <summary>
    ''' Page, Url and Headers hold the last response; Post reads its form from Page, so a test can
    ''' set Page to post an older form.
    ''' </summary>
    Public Page As String = ""
    Public Url As String = ""
    Public Headers As WebHeaderCollection

    Public Sub New(ByVal account As String)
        Me.account = account
    End Sub

    ''' <summary>A new browser signed in through Index.aspx.</summary>
    Public Shared Function SignedIn(ByVal account As String) As Site
        Dim s As New Site(account)
        ' Index.aspx is fetched first so that Post has its form and hidden fields to send back.
        s.Get("Index.aspx")
        s.Post("btnLogin", "Login")
        Return s
    End Function

    Public Function [Get](ByVal path As String) As String
        Return Send(Root & path, Nothing)
    End Function

    ''' <summary>Posts the current page back; fields are name, value pairs (short names are found in the form).</summary>
    Public Function Post(ByVal ParamArray fields() As String) As String
        ' Later writes win: inputs first, then selects and textareas, then the given fields.
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Page, "<input[^>]*>")
            Dim name = Attr(m.Value, "name"), type = Attr(m.Value, "type")
            If name Is Nothing Then Continue For
            ' Only the clicked button is sent, passed in fields, and unchecked boxes are left out,
            ' as a browser does.
            If type = "submit" OrElse ((type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked")) Then Continue For
            ' A checkbox without a value attribute posts on; any other input without one posts the
            ' empty string.
            form(name) = If(Attr(m.Value, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Page, "<select[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' The option marked selected wins, else the first option, which is what a browser
            ' posts for a single select.
            Dim opt As Match = Regex.Match(m.Groups(2).Value, "<option[^>]*selected=""selected""[^>]*value=""([^""]*)""")
            If Not opt.Success Then opt = Regex.Match(m.Groups(2).Value, "<option[^>]*value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(opt.Groups(1).Value)
        Next
        For Each m As Match In Regex.Matches(Page, "<textarea[^>]*name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            ' Leading line breaks are trimmed, as a browser drops the newline right after the
            ' opening tag.
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value).TrimStart(ControlChars.Lf, ControlChars.Cr)
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            Dim name As String = fields(i)
            ' A short name such as btnSave becomes the first full name on the page that ends in
            ' $btnSave; a name that is not found is posted as given.
            Dim full As Match = Regex.Match(Page, "name=""([^""]*\$" & Regex.Escape(name) & ")""")
            If full.Success Then name = full.Groups(1).Value
            ' A Nothing value takes the field out of the post.
            If fields(i + 1) Is Nothing Then form.Remove(name) Else form(name) = fields(i + 1)
        Next
        Dim body As String = String.Join("&", form.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value)))
        Dim action As String = WebUtility.HtmlDecode(Regex.Match(Page, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        ' The form's action is resolved against the page's own address, so relative actions work.
        Return Send(New Uri(New Uri(Url), action).ToString(), body)
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    Private Function Send(ByVal address As String, ByVal body As String) As String
        Dim request As HttpWebRequest = WebRequest.Create(address)
        request.CookieContainer = cookies
        ' 300000 milliseconds is five minutes.
        request.Timeout = 300000
        request.Headers("Authorization") = "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(account & ":" & account))
        ' Redirects are not followed here; Send follows a 302 itself, so Url ends as the final
        ' address.
        request.AllowAutoRedirect = False
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(body)
            request.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Dim answer As HttpWebResponse
        Try
            answer = request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            Throw New WebException(ex.Message & " " & New IO.StreamReader(ex.Response.GetResponseStream()).ReadToEnd(), ex)
        End Try
        Using response As HttpWebResponse = answer
            ' A 302 is followed with a GET and no body, even after a POST; other status codes stop
            ' here.
            If response.StatusCode = HttpStatusCode.Found Then Return Send(New Uri(New Uri(address), response.Headers("Location")).ToString(), Nothing)
            Url = response.ResponseUri.ToString()
            Headers = response.Headers
            Page = New IO.StreamReader(response.GetResponseStream()).ReadToEnd()
        End Using
        Return Page
    End Function

    ''' <summary>The page's text without tags, scripts and hidden fields.</summary>
    Public ReadOnly Property Text As String
        Get
            ' Style and script blocks are removed whole before the other tags become spaces, so
            ' their content never reaches Text.
            Dim t As String = Regex.Replace(Page, "<(style|script)[^>]*>.*?</\1>", "", RegexOptions.Singleline)
            ' Hidden field values sit in attributes, so they drop out with the tags; runs of white
            ' space become one space.
            Return WebUtility.HtmlDecode(Regex.Replace(Regex.Replace(t, "<[^>]+>", " "), "\s+", " "))
        End Get
    End Property

    ''' <summary>The value of the input whose name ends with the given name.</summary>
    Public Function Value(ByVal name As String) As String
        ' The name must end in $ plus the given name; when nothing matches, m.Value is empty, Attr
        ' finds no value and the result is Nothing.
        Dim m As Match = Regex.Match(Page, "<input[^>]*name=""[^""]*\$" & Regex.Escape(name) & """[^>]*>")
        Return Attr(m.Value, "value")
    End Function
End Class
