' Builds an XML document under a <message> root that describes a change: the initiator, optional
' old and new objects, the application's base URL and extra key/value pairs. It then runs an XSL
' transformation over that document to produce notification text. In standard mode the stylesheet
' file is chosen from the action's target and operation; otherwise it comes from XSLGenerate.
' Marker strings in the output are then replaced, and any failure is rethrown as the nested
' TemplateException.
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Web
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Common
Imports System.Collections

Partial Public Class XSLTransformation
    ''' <summary>
    ''' Exception carrying a template-processing message and, optionally, the exception that caused
    ''' it.
    ''' </summary>
    Public Class TemplateException
        Inherits ZalteRex.Common.EPException
        Public Sub New(ByVal message As String)
            Me.New(message, Nothing)
        End Sub
        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' Depth handed to AddElement for the initiator; old and new objects are built one level
    ''' shallower.
    ''' </summary>
    Private _levelOfRecursion As Integer = 2
    Private _isMessageStandart As Boolean = True
    ''' <summary>
    ''' level of recursion used when requesting the object
    ''' </summary>
    Public Property LevelOfRecursion() As Integer
        Get
            Return _levelOfRecursion
        End Get
        Set(ByVal value As Integer)
            _levelOfRecursion = value
        End Set
    End Property
    ''' <summary>
    ''' default level of recursion: 2
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal levelOfRecursion As Integer)
        _levelOfRecursion = levelOfRecursion
    End Sub
    ''' <summary>
    ''' Generates the XML to be transformed
    ''' </summary>
    Protected Function GenerateXML(ByVal oldObject As Object, ByVal newObject As Object, ByVal initiator As Object, ByVal additionalData As Hashtable) As XmlDocument
        Dim xmlDoc As New XmlDocument
        Dim oldElement, newElement, initiatorElement, key, rootElement As XmlElement
        Dim addElementName As Object
        Dim rootElementName As String = "message"

        rootElement = xmlDoc.CreateElement(rootElementName)
        ' Children go in a fixed order: initiator, old, new, serverpath, then the additionalData
        ' entries. With the default depth of 2, the initiator is built at depth 2 and old/new at
        ' depth 1.
        initiatorElement = AddElement(xmlDoc, "initiator", initiator, LevelOfRecursion)
        rootElement.AppendChild(initiatorElement)
        If Not oldObject Is Nothing Then
            oldElement = AddElement(xmlDoc, "old", oldObject, LevelOfRecursion - 1)
            rootElement.AppendChild(oldElement)
        End If
        If Not newObject Is Nothing Then
            newElement = AddElement(xmlDoc, "new", newObject, LevelOfRecursion - 1)
            rootElement.AppendChild(newElement)
        End If
        Dim serverRootElement As XmlElement
        serverRootElement = xmlDoc.CreateElement("serverpath")
        serverRootElement.InnerText = GetServerPath()
        rootElement.AppendChild(serverRootElement)

        'appending additional information
        For Each addElementName In additionalData.Keys
            ' additionalData must not be Nothing, since its Keys are enumerated. Each key is
            ' lower-cased into an element name, so "ProjectName" becomes <projectname>. The key
            ' must form a valid XML name, or CreateElement throws.
            key = xmlDoc.CreateElement(Convert.ToString(addElementName).ToLower)
            key.InnerText = CType(additionalData.Item(addElementName), String)
            rootElement.AppendChild(key)
        Next

        xmlDoc.AppendChild(rootElement)

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Formats a value for display. Integers equal to Integer.MaxValue or MinValue give "0".
    ''' Decimals use #00.00 (5 gives "05.00", 123.456 gives "123.46"), and the extreme values give
    ''' "00.00". Dates use the culture's short date, and MinValue or MaxValue give "none".
    ''' Everything else, including other integers, goes through Convert.ToString, and Nothing gives
    ''' "".
    ''' </summary>
    Private Function Parse(ByVal obj As Object) As String
        If Not obj Is Nothing Then
            Select Case obj.GetType
                Case GetType(Integer)
                    Dim i As Integer = CType(obj, Integer)
                    If i >= Integer.MaxValue Or i <= Integer.MinValue Then
                        Return "0"
                    End If
                Case GetType(Decimal)
                    Dim d As Decimal = CType(obj, Decimal)
                    If d <= Decimal.MinValue Or d >= Decimal.MaxValue Then
                        Return "00.00"
                    Else
                        Return d.ToString("#00.00")
                    End If
                Case GetType(DateTime)
                    Dim dat As DateTime = CType(obj, DateTime)
                    If dat <= DateTime.MinValue Or dat >= DateTime.MaxValue Then
                        Return "none"
                    Else
                        Return dat.ToString("d")
                    End If
            End Select
            Return Convert.ToString(obj)
        Else
            Return ""
        End If
    End Function


    Protected Function XSLGenerate() As XmlDocument
        Dim xslDoc As New XmlDocument
        Return xslDoc
    End Function
    ''' <summary>
    ''' Generates the envelope
    ''' </summary>
    Public Function MessageGenerate(ByVal oldObject As Object, ByVal newObject As Object, _
    ByVal initiator As Object, ByVal action As Object, ByVal additionalData As Hashtable, Optional ByVal isMessageStandart As Boolean = True) As String
        Dim sw As New System.IO.StringWriter
        Dim result As String
        Dim nav As XPath.XPathNavigator
        Dim transform As New XslTransform
        Try
            Dim xmlDoc As XmlDocument
            xmlDoc = GenerateXML(oldObject, newObject, initiator, additionalData)
            ' In standard mode, the generated XML is serialized and read back through an
            ' XmlTextReader with an empty namespace context into an XPathDocument. The template
            ' file from GetPathToTemplate then walks that document.
            If isMessageStandart Then
                transform.Load(GetPathToTemplate(CType(action, ZalteRex.BusinessLogic.Entities.Action)))
                Dim context As XmlParserContext
                Dim nm As New XmlNamespaceManager(New NameTable())
                context = New XmlParserContext(Nothing, nm, Nothing, XmlSpace.None)
                Dim xmlr As System.Xml.XmlTextReader = New System.Xml.XmlTextReader(xmlDoc.OuterXml, XmlNodeType.Document, context)
                Dim xpathDoc As New XPath.XPathDocument(xmlr)
                nav = xpathDoc.CreateNavigator
            Else
                ' Otherwise the stylesheet is loaded from XSLGenerate's document, with
                ' XmlUrlResolver for external references and this assembly's evidence, and the
                ' XmlDocument is navigated directly.
                transform.Load(XSLGenerate.CreateNavigator(), New System.Xml.XmlUrlResolver, Me.GetType.Assembly.Evidence)
                nav = xmlDoc.CreateNavigator()
            End If
            transform.Transform(nav, Nothing, sw, Nothing)

            result = sw.ToString
            ' Templates write #Q# markers where markup characters must survive the transform.
            ' #Q#gt must be replaced before the bare #Q#, or it would turn into "&gt".
            ' #vbCrLf# becomes an HTML line break.
            result = result.Replace("#Q#gt", ">").Replace("#Q#", "&").Replace("#Q#lt", "<").Replace("#vbCrLf#", "<BR>")

        Catch ex As System.Exception
            ' Any failure while building, loading or transforming surfaces as TemplateException
            ' with the original as its inner exception; this includes an action that isn't an
            ' Action. The Finally block closes the writer either way.
            Throw New TemplateException("Error processing XSLT transformation. See inner exception for details", ex)
        Finally
            sw.Close()
        End Try

        Return result
    End Function

    Private Function GetPathToTemplate(ByVal templateAction As ZalteRex.BusinessLogic.Entities.Action) As String
        Dim TemplateFileName As String
        ' The parts are joined with no separator, so TemplateFolder must end with a path
        ' separator. For example, target "Task" and an operation whose ToString is "Update" give
        ' TemplateFolder & "TaskUpdate.xslt".
        TemplateFileName = Configuration.TemplateFolder & templateAction.Target & templateAction.Operation.ToString() & ".xslt"
        Return TemplateFileName
    End Function

    Protected Function GetServerPath() As String
        Dim currentRequest As String
        ' With no NotifyPath set, the base comes from the current HTTP request's scheme and
        ' authority (host and port), so this needs HttpContext.Current, meaning a call made during
        ' a request.
        If Configuration.NotifyPath = "" Then
            currentRequest = HttpContext.Current.Request.Url.Scheme + "://" + HttpContext.Current.Request.Url.Authority
        Else
            currentRequest = Configuration.NotifyPath
        End If
        ' The application's virtual path starts with "/", so resolving it against the base
        ' replaces any path the base had; the result is scheme, authority and virtual path.
        Dim serverUri As Uri = New Uri(New Uri(currentRequest), HttpRuntime.AppDomainAppVirtualPath)
        Return serverUri.ToString
    End Function
End Class
