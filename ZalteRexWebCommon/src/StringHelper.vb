''' <summary>
''' Holds name/value pairs and emits a client script that fetches a URL synchronously and evaluates
''' the response, so a list can be filled from the server. ProcessScript registers a FillListBox
''' function once per page, wires it to a control event and optionally the body's onload, and serves
''' the callback. When the request carries callback in its query string, it raises
''' ScriptCallBackLoad, writes ScriptToProcess as the whole response and ends it. Subscribers set
''' ScriptToProcess inside that event, because the write comes right after it.
''' </summary>
Public Class ScriptParam
    Private _name As String, _value As Object
    Public Sub New(ByVal name As String, ByVal value As Object)
        _name = name
        _value = value
    End Sub

    Public ReadOnly Property Name()
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Value()
        Get
            Return _value
        End Get
    End Property
End Class

Public Class DDLScriptCallbackHandler
    Event ScriptCallBackLoad()

    Private _scriptToProcess As String
    Private pPage As System.Web.UI.Page
    Private _parameters As New ArrayList

    Public Property ScriptToProcess() As String
        Get
            Return _scriptToProcess
        End Get
        Set(ByVal Value As String)
            _scriptToProcess = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until ProcessScript has stored the page.
    ''' </summary>
    Default Public ReadOnly Property Param(ByVal name As String)
        Get
            If Not pPage Is Nothing Then
                Return pPage.Request.QueryString(name)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub New(ByVal params() As ScriptParam)
        For Each sParam As ScriptParam In params
            _parameters.Add(sParam)
        Next
    End Sub

    Public Function ProcessScript(ByVal ctrl As Object, ByVal url As String, ByVal AssignToEvent As String, ByVal pagebody As System.Web.UI.HtmlControls.HtmlGenericControl) As Boolean
        Dim strScriptBlock As String
        Dim UrlBase As String = System.Web.HttpContext.Current.Request.Url.Scheme & "://" & System.Web.HttpContext.Current.Request.Url.Authority & System.Web.HttpRuntime.AppDomainAppVirtualPath & "/"
        pPage = ctrl.Page

        ' Opens with a double quote because the text is spliced into JavaScript as a string
        ' literal that closes after the parameters.
        Dim paramString As String = """?callback=1"

        For Each defParam As ScriptParam In _parameters
            ' A String value is spliced in as a JavaScript expression, not as text: one parameter
            ' id with value ddl.value yields "?callback=1&id="+ddl.value. An Integer is written
            ' literally inside the string. Other types are skipped, and a Nothing value
            ' throws.
            If defParam.Value.GetType.Equals(GetType(String)) Then
                paramString += "&" & defParam.Name & "=""+" & defParam.Value & "+"""
            ElseIf defParam.Value.GetType.Equals(GetType(Integer)) Then
                paramString += "&" & defParam.Name & "=" & defParam.Value
            End If
        Next

        paramString += """"
        ' Drops a trailing concatenation of an empty string so the expression ends on the value.
        If paramString.EndsWith("+""""") Then paramString = paramString.Remove(paramString.Length - 3, 3)

        ' The request is synchronous, because open's third argument is false, so eval runs only
        ' after the server's script text has arrived.
        strScriptBlock = "<script language=""JavaScript""> function FillListBox(url) " & vbCrLf & _
        "{" & vbCrLf & _
        vbTab & "// Initialize the XmlHttp object  " & vbCrLf & _
        vbTab & "var urlBaseCt = document.getElementById('urlBase');" & vbCrLf & _
        vbTab & "var pageUrl = """ & UrlBase & """ +  url + " & paramString & ";" & vbCrLf & _
        vbTab & "var xmlRequest;" & vbCrLf & _
        " var resp;" & vbCrLf & _
        vbTab & "if (window.ActiveXObject) xmlRequest = new ActiveXObject(""Microsoft.XMLHTTP""); " & vbCrLf & _
        vbTab & "else if (window.XMLHttpRequest) xmlRequest = new XMLHttpRequest(); " & vbCrLf & _
        vbTab & "xmlRequest.open(""GET"", pageUrl, false); " & vbCrLf & _
        vbTab & "xmlRequest.setRequestHeader(""Content-Type"", " & vbCrLf & _
        vbTab & vbTab & """application/x-www-form-urlencoded""); " & vbCrLf & _
        vbTab & "xmlRequest.send(null);" & vbCrLf & _
        " resp = xmlRequest.responseText;" & vbCrLf & _
        " eval(resp);  }</script>"

        ' The key is fixed, so only the first call on a page registers the script and adds the
        ' control and body handlers; later calls add none, even for another control.
        If Not pPage.IsStartupScriptRegistered("startup_filllistbox") Then
            pPage.RegisterStartupScript("startup_filllistbox", strScriptBlock)
            ctrl.Attributes.Add(AssignToEvent, "FillListBox('" & url & "');")

            If Not pagebody Is Nothing Then
                pagebody.Attributes.Add("onload", "FillListBox('" & url & "');")
            End If

        End If

        ' True tells the caller to go on with normal page processing; False marks a callback whose
        ' response has already been written.
        If Not pPage.Request.QueryString("callback") Is Nothing Then
            RaiseEvent ScriptCallBackLoad()

            pPage.Response.Clear()

            pPage.Response.Write(ScriptToProcess)
            pPage.Response.Flush()
            pPage.Response.End()
            Return False
        Else
            ' PROCESS FORM
            Return True
        End If
    End Function
End Class
