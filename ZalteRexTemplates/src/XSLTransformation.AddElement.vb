Partial Public Class XSLTransformation

    ''' <summary>
    ''' Writes obj as an element named elementName: a string or value as text (through Parse), a
    ''' collection as one child per item named by the item's type, any other object as one child per
    ''' readable property. Object-valued properties are followed only while level is above 0.
    ''' </summary>
    Protected Function AddElement(ByVal xmlDoc As System.Xml.XmlDocument, ByVal elementName As String, ByVal obj As Object, ByVal level As Integer) As System.Xml.XmlElement
        Dim element As System.Xml.XmlElement = xmlDoc.CreateElement(elementName)
        If obj Is Nothing Then Return element
        Dim objType As Type = obj.GetType()
        If TypeOf obj Is String OrElse objType.IsValueType Then
            element.InnerText = Parse(obj)
        ElseIf TypeOf obj Is IEnumerable AndAlso Not objType.IsArray Then
            For Each item As Object In CType(obj, IEnumerable)
                If Not item Is Nothing Then element.AppendChild(AddElement(xmlDoc, item.GetType().Name, item, level))
            Next
        ElseIf objType.Namespace Is Nothing OrElse Not objType.Namespace.StartsWith("System") Then
            For Each prop As System.Reflection.PropertyInfo In objType.GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
                If prop.CanRead AndAlso prop.GetIndexParameters().Length = 0 Then
                    Dim value As Object
                    Try
                        value = prop.GetValue(obj, Nothing)
                    Catch ex As System.Reflection.TargetInvocationException
                        ' A property that cannot be read for this object is left out.
                        Continue For
                    End Try
                    If value Is Nothing OrElse TypeOf value Is String OrElse value.GetType().IsValueType OrElse level > 0 Then
                        element.AppendChild(AddElement(xmlDoc, prop.Name, value, level - 1))
                    End If
                End If
            Next
        End If
        Return element
    End Function

End Class
