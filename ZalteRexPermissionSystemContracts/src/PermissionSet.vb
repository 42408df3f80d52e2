' Keeps permissions as XML text and parses it on first use into a cached XmlDocument. Lookups and
' updates walk the children of the document's first node, match a "name" attribute, and read or
' write a "value" attribute holding "on" or "off". SetPermission copies the edited document back
' into the text so XmlText and Clone see the change. Any parse or lookup failure surfaces as
' PermissionException.
Imports Microsoft.VisualBasic.CompilerServices
Imports ZalteRex.Common

Public Class PermissionSet : Implements ICloneable
    Private _xml As String
    Private _userID As Integer
    Private _roleID As Integer
    Private _xmlDoc As Xml.XmlDocument


    Shared Function FromXml(ByVal xmlText As String) As PermissionSet
        Dim pp As New PermissionSet()
        pp.XmlText = xmlText

        ' The result is discarded; the call only forces parsing, so malformed XML throws here
        ' rather than on a later lookup.
        pp.GetPermission("ViewAllProjects")

        Return pp
    End Function

    Protected ReadOnly Property XmlDocument() As Xml.XmlDocument
        Get
            Try
                If (_xmlDoc Is Nothing) Then
                    _xmlDoc = New Xml.XmlDocument()
                    ' With no resolver, external resources such as DTDs are not fetched while
                    ' loading.
                    _xmlDoc.XmlResolver = Nothing
                    _xmlDoc.LoadXml(_xml)
                End If

                Return _xmlDoc
            Catch exy As System.Exception
                Throw New PermissionException(exy)
            End Try
        End Get
    End Property


    Public Function GetPermission(ByVal astrSettingName As String) As Boolean
        Dim myxmlNode As Xml.XmlNode
        Dim myRoleNode As Xml.XmlNode
        Dim i As Integer

        With Me.XmlDocument
            i = 0

            Try

                myRoleNode = .FirstChild
                myxmlNode = myRoleNode.FirstChild
                ' The loop runs once per child and follows NextSibling; the first name match
                ' decides. For children ViewAllProjects=on and EditX=off, a query for "EditX"
                ' skips one node, matches the second and returns False. If nothing matches, the
                ' function ends with the default False.
                For i = 1 To myRoleNode.ChildNodes.Count
                    ' A child with no "name" attribute gives Nothing here, so the lookup throws
                    ' and is rethrown as PermissionException.
                    If myxmlNode.Attributes.ItemOf("name").Value = astrSettingName Then
                        ' The case is ignored and spaces are trimmed, so " ON " counts as on;
                        ' every other value means off.
                        If myxmlNode.Attributes.ItemOf("value").Value.ToLower.Trim() = "on" Then
                            myxmlNode = myxmlNode.NextSibling
                            Return True
                        Else
                            myxmlNode = myxmlNode.NextSibling
                            Return False
                        End If
                    Else
                        myxmlNode = myxmlNode.NextSibling
                    End If
                Next
            Catch exy As System.Exception
                Throw New PermissionException(exy)
            End Try
        End With

    End Function

    Public Sub SetPermission(ByVal astrSettingName As String, ByVal boolVal As Boolean)
        Dim myxmlNode As Xml.XmlNode
        Dim myRoleNode As Xml.XmlNode
        Dim i As Integer

        With Me.XmlDocument
            i = 0
            Try

                myRoleNode = .FirstChild
                myxmlNode = myRoleNode.FirstChild
                For i = 1 To myRoleNode.ChildNodes.Count
                    If myxmlNode.Attributes.ItemOf("name").Value = astrSettingName Then

                        If boolVal = True Then
                            myxmlNode.Attributes.ItemOf("value").Value = "on"
                        ElseIf boolVal = False Then
                            myxmlNode.Attributes.ItemOf("value").Value = "off"
                        End If
                        ' This keeps the text in step with the document, which matters because
                        ' Clone copies only XmlText. An unknown name changes nothing and raises no
                        ' error.
                        _xml = .InnerXml
                        Exit Sub
                    Else
                        myxmlNode = myxmlNode.NextSibling

                    End If
                Next
            Catch exy As System.Exception
                Throw New PermissionException(exy)
            End Try
       End With

    End Sub

    Public Property XmlText() As String
        Get
            Return _xml
        End Get
        Set(ByVal Value As String)
            _xml = Value
            ' Reload the XML
            If Not _xmlDoc Is Nothing Then
                Try
                    _xmlDoc.LoadXml(_xml)
                Catch exy As System.Exception
                    Throw New PermissionException(exy)
                End Try
            End If
        End Set
    End Property

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The clone gets only the text and builds its own document on first use, so later edits to
        ' either copy stay separate.
        Dim clonedPermissionSet As PermissionSet = New PermissionSet()
        With clonedPermissionSet
            .XmlText = Me.XmlText
        End With
        Return clonedPermissionSet
    End Function

End Class
