' Loads two XML documents embedded in the resource assembly on first use and keeps them in shared
' fields for all later calls. Pages and controls fetch their group of strings with
' GetLocalizedStrings, then resolve each brace tag against that group with getLocalizedString.
' GetCustomerStrings reads name attributes from the customer document.
Imports System.Web.UI
Imports System.Xml

Public NotInheritable Class LocalizationHelper

    Private Shared _localFile As Xml.XmlDocument

    ''' <summary>
    ''' Matches a brace pair holding zero or more word characters, so "{}" matches as well as
    ''' "{Title}".
    ''' </summary>
    Public Const REGEX_PATTERN As String = "\{\w*\}"

    ''' <summary>
    ''' The document is built only while the shared field is still Nothing; every later access
    ''' returns that same document.
    ''' </summary>
    Friend Shared ReadOnly Property LocalizationFile() As XmlDocument
        Get
            If _localFile Is Nothing Then
                Dim doc As New XmlDocument
                Using reader As XmlTextReader = New XmlTextReader(Configuration.ResourceAssembly.GetManifestResourceStream("ZalteRex.Web.Resources.LocalizedStrings.xml"))
                    doc.Load(reader)
                End Using
                _localFile = doc
            End If
            Return _localFile
        End Get
    End Property


    Private Shared _customersInfo As XmlDocument
    Friend Shared ReadOnly Property CustomersInfo() As XmlDocument
        Get
            If _customersInfo Is Nothing Then
                Dim doc As New XmlDocument
                Using reader As XmlTextReader = New XmlTextReader(Configuration.ResourceAssembly.GetManifestResourceStream("ZalteRex.Web.Resources.CustomerInfo.xml"))
                    doc.Load(reader)
                End Using
                _customersInfo = doc
            End If
            Return _customersInfo
        End Get
    End Property


    ''' <summary>
    ''' Takes the first child of the root whose name equals elemName, ignoring case. It returns the
    ''' name attribute of each of that child's children in document order, so an element with three
    ''' children gives a three-item array.
    ''' </summary>
    Public Shared Function GetCustomerStrings(ByVal elemName As String) As String()
        Dim ch As XmlNode
        Dim items As XmlNodeList
        For Each ch In CustomersInfo.DocumentElement.ChildNodes
            If ch.Name.ToLower() = elemName.ToLower() Then
                items = ch.ChildNodes
                Exit For
            End If
        Next
        Dim idx As Integer
        Dim res(items.Count - 1) As String
        For idx = 0 To items.Count - 1
            res(idx) = items(idx).Attributes("name").Value
        Next
        Return res
    End Function


    Public Shared Function GetLocalizedStrings(ByVal pageName As String) As XmlNodeList
        Dim result As XmlNodeList
        For Each ch As XmlNode In LocalizationFile.DocumentElement.ChildNodes
            ' Only "page" elements that carry an id are considered. Both the element name and the
            ' id are compared in lower case, and Nothing is returned when none matches.
            If ch.Name.ToLower = "page" AndAlso Not ch.Attributes.ItemOf("id") Is Nothing AndAlso ch.Attributes.ItemOf("id").Value.ToLower = pageName.ToLower Then
                result = ch.ChildNodes
                Exit For
            End If
        Next
        Return result
    End Function


    Public Shared Function getLocalizedString(ByVal localizedStrings As XmlNodeList, ByVal id As String) As String
        Dim result As String
        If localizedStrings Is Nothing Then Return Nothing
        For Each n As XmlNode In localizedStrings
            ' Comment nodes are skipped. The tag's first and last characters are cut off before
            ' comparing, so "{Title}" is matched against an id of "title".
            If n.NodeType <> XmlNodeType.Comment AndAlso n.Attributes("id").Value.ToLower = id.Substring(1, id.Length - 2).ToLower Then
                ' A text attribute takes precedence over the element's inner text. When no node
                ' matches, the result stays Nothing.
                If Not n.Attributes("text") Is Nothing Then
                    result = n.Attributes("text").Value
                Else
                    result = n.InnerText
                End If
                Exit For
            End If
        Next
        Return result
    End Function

End Class
