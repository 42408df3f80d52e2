Imports System.Xml

''' <summary>
''' Reads projects from a Microsoft Project XML file (root Project, with or without the
''' http://schemas.microsoft.com/project namespace): the project's title, subject and dates, its
''' tasks (UID, Name, Notes, OutlineNumber, OutlineLevel, Start, Finish, Duration in hours), its
''' resources (UID, Name, StandardRate) and the assignments of resources to tasks.
''' </summary>
Public Class ImportXMLParser

    ''' <summary>
    ''' One ImportProject per Project element of the document, its tasks nested by outline.
    ''' </summary>
    Public Function Parse(ByVal doc As XmlDocument) As ArrayList
        ' Projects are added to result in the order their Project elements appear, one per
        ' element.
        Dim result As New ArrayList
        Dim roots As New ArrayList
        If Not doc.DocumentElement Is Nothing Then
            ' A document whose root is Project yields one project. Otherwise only the direct
            ' Project children of the root are read, and deeper Project elements are not searched.
            If doc.DocumentElement.LocalName = "Project" Then roots.Add(doc.DocumentElement) Else roots.AddRange(Children(doc.DocumentElement, "Project"))
        End If
        For Each root As XmlElement In roots
            Dim prj As New ImportProject
            prj.Title = Text(root, "Title")
            ' When Title is empty, the Name element is used instead. For example, Title "" and
            ' Name "Plan" give Name "Plan".
            prj.Name = IIf(prj.Title <> "", prj.Title, Text(root, "Name"))
            prj.Description = Text(root, "Subject")
            prj.CreationDate = ToDate(Text(root, "CreationDate"))
            prj.StartDate = ToDate(Text(root, "StartDate"))
            prj.EndDate = ToDate(Text(root, "FinishDate"))

            ' Keyed by UID and holding only the tasks actually kept, so the assignment loop below
            ' can drop assignments that point at skipped or unknown tasks.
            Dim taskUids As New Hashtable
            For Each node As XmlElement In Children(Child(root, "Tasks"), "Task")
                Dim task As New ImportTask
                task.IsNull = Text(node, "IsNull") = "1"
                ' Tasks flagged IsNull "1", or lacking a UID or OutlineNumber, never reach the
                ' project or taskUids.
                If task.IsNull OrElse Text(node, "UID") = "" OrElse Text(node, "OutlineNumber") = "" Then Continue For
                ' CInt throws on non-numeric UID text, which ends the whole Parse. OutlineLevel
                ' goes through Val instead, which yields 0 for text that is not a number.
                task.Uid = CInt(Text(node, "UID"))
                If Text(node, "Name") <> "" Then task.Name = Text(node, "Name")
                task.Description = Text(node, "Notes")
                task.OutlineNumber = Text(node, "OutlineNumber")
                task.OutlineLevel = CInt(Val(Text(node, "OutlineLevel")))
                task.StartDate = ToDate(Text(node, "Start"))
                task.EndDate = ToDate(Text(node, "Finish"))
                ' Duration is an xs:duration string. For example, PT16H0M0S gives 16 hours, and
                ' PT7H30M0S gives 7.5 hours, which Math.Round's default to-even rounding makes 8.
                If Text(node, "Duration") <> "" Then task.Duration = CInt(Math.Round(XmlConvert.ToTimeSpan(Text(node, "Duration")).TotalHours))
                ' The task at outline number 0 hands its duration to the project, and it is still
                ' added as an ordinary task.
                If task.OutlineNumber = "0" Then prj.Duration = task.Duration
                prj.AddTask(task)
                taskUids(task.Uid) = task
            Next

            ' Serves the resources the way taskUids serves the tasks: assignments are only
            ' accepted when their ResourceUID is a key here.
            Dim resUids As New Hashtable
            For Each node As XmlElement In Children(Child(root, "Resources"), "Resource")
                If Text(node, "UID") = "" OrElse Text(node, "Name") = "" Then Continue For
                Dim user As New ImportUser
                user.Uid = CInt(Text(node, "UID"))
                ' Val reads the leading numeric part of the rate, so a missing StandardRate
                ' becomes 0.
                user.Initialize(Text(node, "Name"), CDec(Val(Text(node, "StandardRate"))))
                prj.AddResource(user)
                resUids(user.Uid) = user
            Next

            For Each node As XmlElement In Children(Child(root, "Assignments"), "Assignment")
                Dim assign As New ImportAssignment
                ' Val turns missing or non-numeric UIDs into 0, so such an assignment passes only
                ' if a task and a resource with UID 0 were both kept.
                assign.taskuid = CInt(Val(Text(node, "TaskUID")))
                assign.useruid = CInt(Val(Text(node, "ResourceUID")))
                If taskUids.ContainsKey(assign.taskuid) AndAlso resUids.ContainsKey(assign.useruid) Then prj.AddAssign(assign)
            Next

            ' Called only after every task, resource and assignment of this root has been added.
            prj.NormalizeTasks()
            result.Add(prj)
        Next
        Return result
    End Function

    Private Shared Function Child(ByVal parent As XmlNode, ByVal name As String) As XmlElement
        ' A missing parent gives Nothing, so absent Tasks, Resources or Assignments sections
        ' become empty lists in Children rather than errors.
        If parent Is Nothing Then Return Nothing
        For Each node As XmlNode In parent.ChildNodes
            ' Only direct children are searched, and the first match by local name wins whatever
            ' its namespace.
            If node.NodeType = XmlNodeType.Element AndAlso node.LocalName = name Then Return CType(node, XmlElement)
        Next
        Return Nothing
    End Function

    Private Shared Function Children(ByVal parent As XmlNode, ByVal name As String) As ArrayList
        Dim list As New ArrayList
        If Not parent Is Nothing Then
            For Each node As XmlNode In parent.ChildNodes
                If node.NodeType = XmlNodeType.Element AndAlso node.LocalName = name Then list.Add(node)
            Next
        End If
        Return list
    End Function

    Private Shared Function Text(ByVal parent As XmlNode, ByVal name As String) As String
        Dim node As XmlElement = Child(parent, name)
        ' Absence and empty text both come back as "", which is why callers test for "" to mean
        ' "not given".
        If node Is Nothing Then Return ""
        Return node.InnerText.Trim()
    End Function

    Private Shared Function ToDate(ByVal value As String) As Date
        ' An empty value becomes Date.MinValue, which MSProjectImport's DateText turns back into
        ' "". Malformed text makes XmlConvert throw.
        If value = "" Then Return Date.MinValue
        Return XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.Unspecified)
    End Function

End Class
