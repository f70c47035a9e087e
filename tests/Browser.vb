Imports System.Net
Imports System.Net.Http
Imports System.Text

''' <summary>A cookie-keeping client that drives the pages as a browser does: GET, then post the form back
''' with its hidden fields (__VIEWSTATE, __EVENTVALIDATION, ...), its current input values and the
''' clicked button or the postback target.</summary>
Public Class Browser
    Implements IDisposable

    Private ReadOnly objClient As HttpClient
    Public ReadOnly BaseUrl As Uri
    ''' <summary>The address of the last page received (after redirects).</summary>
    Public LastUrl As Uri

    Public Sub New(ByVal parStack As StackFixture)
        BaseUrl = New Uri(parStack.BaseUrl)
        LastUrl = BaseUrl
        objClient = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = True}) With {.Timeout = TimeSpan.FromMinutes(5)}
    End Sub

    ''' <summary>GET of parUrl (relative to the application root); returns the HTML.</summary>
    Public Function [Get](ByVal parUrl As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, New Uri(BaseUrl, parUrl)))
    End Function

    ''' <summary>Signs in on the start page; returns the page shown afterwards.</summary>
    Public Function SignIn(ByVal parUser As String, ByVal parPassword As String) As String
        Return PostBack([Get]("Default.aspx"), "BtnSignIn", New Dictionary(Of String, String) From {{"TBLoginID", parUser}, {"TBPassword", parPassword}})
    End Function

    ''' <summary>Posts parHtml's form back to its page: the form's current values, merged with parFields
    ''' (by control name; a Nothing value leaves the field out, as an unticked checkbox), and the event:
    ''' parEventTarget is the name of the clicked submit button, or else goes into __EVENTTARGET.
    ''' parFiles (file input name -> file name and content) makes it a multipart/form-data post.</summary>
    Public Function PostBack(ByVal parHtml As String, ByVal parEventTarget As String, Optional ByVal parFields As IDictionary(Of String, String) = Nothing, Optional ByVal parEventArgument As String = "", Optional ByVal parFiles As IDictionary(Of String, KeyValuePair(Of String, Byte())) = Nothing) As String
        Dim objForm As Match = Regex.Match(parHtml, "<form\b[^>]*>", RegexOptions.IgnoreCase)
        Dim strAction As String = WebUtility.HtmlDecode(If(Attr(objForm.Value, "action"), ""))
        Dim objValues As List(Of KeyValuePair(Of String, String)) = FormValues(parHtml, parEventTarget)
        If parFields IsNot Nothing Then
            For Each objField In parFields
                objValues.RemoveAll(Function(v) v.Key = objField.Key)
                If objField.Value IsNot Nothing Then objValues.Add(New KeyValuePair(Of String, String)(objField.Key, objField.Value))
            Next
        End If
        Dim strClicked As String = Regex.Match(parHtml, "<input\b[^>]*\sname=""" & Regex.Escape(parEventTarget) & """[^>]*>", RegexOptions.IgnoreCase).Value
        Dim blnButton As Boolean = Regex.IsMatch(strClicked, "\stype=""(submit|image)""", RegexOptions.IgnoreCase)
        objValues.RemoveAll(Function(v) v.Key = "__EVENTTARGET" OrElse v.Key = "__EVENTARGUMENT")
        objValues.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", If(blnButton, "", parEventTarget)))
        objValues.Add(New KeyValuePair(Of String, String)("__EVENTARGUMENT", If(blnButton, "", parEventArgument)))
        Dim strBody As String = String.Join("&", objValues.Select(Function(v) WebUtility.UrlEncode(v.Key) & "=" & WebUtility.UrlEncode(v.Value)))
        Dim objRequest As New HttpRequestMessage(HttpMethod.Post, New Uri(LastUrl, strAction))
        objRequest.Content = New StringContent(strBody, Encoding.UTF8, "application/x-www-form-urlencoded")
        If parFiles IsNot Nothing Then
            ' multipart/form-data: the fields, then each file input's (file name, content)
            Dim objMulti As New MultipartFormDataContent
            For Each objValue In objValues
                objMulti.Add(New ByteArrayContent(Encoding.UTF8.GetBytes(objValue.Value)), """" & objValue.Key & """")
            Next
            For Each objFile In parFiles
                objMulti.Add(New ByteArrayContent(objFile.Value.Value), """" & objFile.Key & """", """" & objFile.Value.Key & """")
            Next
            objRequest.Content = objMulti
        End If
        Return Send(objRequest)
    End Function

    ''' <summary>What a browser posts from the form: named, enabled text, hidden and password inputs,
    ''' ticked checkboxes and radios, the selected options of lists, text areas, and the clicked button.</summary>
    Public Shared Function FormValues(ByVal parHtml As String, Optional ByVal parClicked As String = Nothing) As List(Of KeyValuePair(Of String, String))
        Dim objValues As New List(Of KeyValuePair(Of String, String))
        Dim objAdd = Sub(k As String, v As String) objValues.Add(New KeyValuePair(Of String, String)(k, v))
        For Each objTag As Match In Regex.Matches(parHtml, "<input\b[^>]*>|<select\b[^>]*>.*?</select>|<textarea\b[^>]*>.*?</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim strOpen As String = Regex.Match(objTag.Value, "^<[^>]*>").Value
            Dim strName As String = Attr(strOpen, "name")
            If strName Is Nothing OrElse Flag(strOpen, "disabled") Then Continue For
            strName = WebUtility.HtmlDecode(strName)
            Dim strValue As String = WebUtility.HtmlDecode(If(Attr(strOpen, "value"), ""))
            If objTag.Value.StartsWith("<select", StringComparison.OrdinalIgnoreCase) Then
                Dim objOptions As MatchCollection = Regex.Matches(objTag.Value, "<option\b([^>]*)>(.*?)</option>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim objChosen = objOptions.Cast(Of Match).Where(Function(o) Flag(o.Groups(1).Value, "selected")).ToList()
                If objChosen.Count = 0 AndAlso objOptions.Count > 0 AndAlso Not Flag(strOpen, "multiple") Then objChosen.Add(objOptions(0))
                For Each objOption As Match In objChosen
                    objAdd(strName, WebUtility.HtmlDecode(If(Attr(objOption.Groups(1).Value, "value"), objOption.Groups(2).Value.Trim())))
                Next
            ElseIf objTag.Value.StartsWith("<textarea", StringComparison.OrdinalIgnoreCase) Then
                Dim strText As String = Regex.Match(objTag.Value, "^<[^>]*>(.*)</textarea>$", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
                objAdd(strName, WebUtility.HtmlDecode(Regex.Replace(strText, "^\r?\n", "")))
            Else
                Select Case LCase(If(Attr(strOpen, "type"), "text"))
                    Case "checkbox", "radio"
                        If Flag(strOpen, "checked") Then objAdd(strName, If(Attr(strOpen, "value") Is Nothing, "on", strValue))
                    Case "submit", "button"
                        If strName = parClicked Then objAdd(strName, strValue)
                    Case "image"
                        If strName = parClicked Then objAdd(strName & ".x", "1") : objAdd(strName & ".y", "1")
                    Case "reset", "file"
                    Case Else
                        objAdd(strName, strValue)
                End Select
            End If
        Next
        Return objValues
    End Function

    ''' <summary>The value of attribute parName in a tag, Nothing when absent.</summary>
    Private Shared Function Attr(ByVal parTag As String, ByVal parName As String) As String
        Dim objMatch As Match = Regex.Match(parTag, "\s" & parName & "\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)
        If Not objMatch.Success Then Return Nothing
        Return objMatch.Groups(1).Value & objMatch.Groups(2).Value & objMatch.Groups(3).Value
    End Function

    Private Shared Function Flag(ByVal parTag As String, ByVal parName As String) As Boolean
        Return Regex.IsMatch(parTag, "\s" & parName & "(?=[\s=/>])", RegexOptions.IgnoreCase)
    End Function

    Private Function Send(ByVal parRequest As HttpRequestMessage) As String
        Using objResponse As HttpResponseMessage = objClient.SendAsync(parRequest).Result
            LastUrl = objResponse.RequestMessage.RequestUri
            Dim strHtml As String = Encoding.UTF8.GetString(objResponse.Content.ReadAsByteArrayAsync().Result)
            If Not objResponse.IsSuccessStatusCode Then
                Dim strText As String = Regex.Replace(Regex.Replace(strHtml, "<(style|script)\b.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase), "<[^>]*>", " ")
                Throw New HttpRequestException(CInt(objResponse.StatusCode) & " at " & LastUrl.ToString() & ": " & Left(Regex.Replace(WebUtility.HtmlDecode(strText), "\s+", " ").Trim(), 3000))
            End If
            Return strHtml
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        objClient.Dispose()
    End Sub

End Class
