' Reads a custom configuration section and stores its settings in shared Configuration properties
' as a side effect; Create itself returns Nothing. Create walks the section's children and
' switches on each element name. Providers are built by reflection through two CreateInstance
' overloads, one looking a type up by name and one taking the first exported type that implements
' a given interface. Relative folders are resolved through FileHelper.GetFilePath, and some
' folders get a trailing backslash. An error that escapes a case stops reading the remaining
' elements and is only traced, so settings read before it stay in place.
Imports System
Imports System.Xml
Imports System.Configuration
Imports System.Web
Imports System.Web.Caching
Imports System.Reflection
Imports System.IO

Public Class EPConfigSectionHandler
    Implements System.Configuration.IConfigurationSectionHandler

#Region "Functions"

    ''' <summary>
    ''' Loads the assembly by simple name and scans its exported types in GetExportedTypes order,
    ''' creating the first one that lists supportedInterface through its parameterless constructor;
    ''' if no type matches, instance is never set and Nothing is returned.
    ''' </summary>
    Private Function CreateInstance(ByVal assemblyName As String, ByVal supportedInterface As Type) As Object
        Dim a As System.Reflection.Assembly
        Dim name As New AssemblyName
        name.Name = assemblyName
        a = AppDomain.CurrentDomain.Load(name)

        Dim Found As Boolean = False
        Dim instance As Object

        For Each exportedType As Type In a.GetExportedTypes
            For Each t As Type In exportedType.GetInterfaces
                If t.Equals(supportedInterface) Then
                    Dim ctor As System.Reflection.ConstructorInfo = exportedType.GetConstructor(New Type() {})
                    instance = ctor.Invoke(New Object() {})
                    Found = True
                    ' This leaves only the interface loop; the Found check below also ends the
                    ' loop over types.
                    Exit For
                End If
            Next
            If Found Then
                Exit For
            End If
        Next

        Return instance
    End Function

    ''' <summary>
    ''' Loads the assembly by simple name, looks up typeName in it and calls its parameterless
    ''' constructor, handing the loaded assembly back through loadedAssembly; a constructor failure
    ''' is rethrown as a ConfigurationException that names the type but does not carry the original
    ''' exception.
    ''' </summary>
    Private Function CreateInstance(ByVal assemblyName As String, ByVal typeName As String, Optional ByRef loadedAssembly As Assembly = Nothing) As Object
        Dim a As System.Reflection.Assembly
        Dim name As New AssemblyName
        name.Name = assemblyName
        a = AppDomain.CurrentDomain.Load(name)

        Dim ctor As System.Reflection.ConstructorInfo = a.GetType(typeName).GetConstructor(New Type() {})
        Dim instance As Object

        Try
            loadedAssembly = a
            instance = ctor.Invoke(New Object() {})
        Catch ex As Exception
            Throw New ConfigurationException("Cannot create instance of the specified type: " & typeName)
        End Try

        Return instance
    End Function

    'Loads configuration from new custom configuration section

    Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As System.Xml.XmlNode) As Object _
    Implements System.Configuration.IConfigurationSectionHandler.Create


        ' Children such as comments have names like "#comment" and match no case; a required
        ' attribute that is absent comes back as Nothing, and reading its Value throws, which ends
        ' the whole loop unless that case has its own Try.
        Try
            For Each child As XmlNode In section.ChildNodes
                Select Case child.Name

                    Case "ResourceProvider"
                        'Creating Resource Provider (loading assembly)
                        If (Not (child.Attributes.GetNamedItem("assembly")) Is Nothing) Then
                            Configuration.ResourceAssembly = System.Reflection.Assembly.Load(child.Attributes("assembly").Value)
                            Configuration.ResourceProvider = CType(Me.CreateInstance(child.Attributes.GetNamedItem("assembly").Value, child.Attributes.GetNamedItem("provider").Value, Configuration.ResourceAssembly), IResourceProvider)
                        Else
                            Configuration.ResourceAssembly = System.Reflection.Assembly.Load(child.Attributes.GetNamedItem("provider").Value.Split(","c)(1))
                            Configuration.ResourceProvider = CType(Activator.CreateInstance(Type.GetType(child.Attributes.GetNamedItem("provider").Value, True, True)), IResourceProvider)
                        End If

                    Case "DemoMode"
                        ' Only the exact, case-sensitive value "yes" turns demo mode on; "Yes" or
                        ' any other value turns it off.
                        If (child.Attributes("value").Value = "yes") Then
                            Configuration.IsDemo = True
                        Else
                            Configuration.IsDemo = False
                        End If

                    Case "FirstDayOfWeek"
                        ' A missing attribute or a value CInt cannot convert leaves FirstWeekDay
                        ' unchanged and does not stop the loop.
                        Try
                            Configuration.FirstWeekDay = CInt(child.Attributes("value").Value)
                        Catch
                            'Ignore
                        End Try

                    Case "Uploading"
                        Configuration.UploadMode = child.Attributes("mode").Value
                        If (Not (child.Attributes("folder")) Is Nothing) Then
                            Configuration.RootFolder = child.Attributes("folder").Value
                        End If
                        ' This is applied after folder, so when both attributes are given the
                        ' relative one wins.
                        If (Not (child.Attributes("folderrel")) Is Nothing) Then
                            Configuration.RootFolder = Solvetix.Core.Configuration.FileHelper.GetFilePath(child.Attributes("folderrel").Value)
                        End If
                        ' If neither attribute is present, the earlier RootFolder is kept; either
                        ' way "C:\Uploads" becomes "C:\Uploads\".
                        If (Not Configuration.RootFolder.EndsWith("\")) Then
                            Configuration.RootFolder &= "\"
                        End If

                    Case "CommandFolder"
                        ' This element and CommandFolderRel set the same property, so whichever
                        ' comes later in the section wins; no trailing backslash is added here.
                        Configuration.CommandFolder = child.Attributes("path").Value

                    Case "CommandFolderRel"
                        Configuration.CommandFolder = Solvetix.Core.Configuration.FileHelper.GetFilePath(child.Attributes("path").Value)

                    Case "CacheProvider"
                        ' Mono reads the section again for each new request path. The provider knows the keys it
                        ' has cached, so the first one is kept.
                        If Configuration.CacheProvider Is Nothing Then Configuration.CacheProvider = CType(Me.CreateInstance(child.Attributes("assembly").Value, child.Attributes("type").Value), ICacheProvider)

                    Case "TemplateFolder"
                        Configuration.TemplateFolder = child.Attributes("path").Value

                    Case "TemplateFolderRel"
                        Configuration.TemplateFolder = Solvetix.Core.Configuration.FileHelper.GetFilePath(child.Attributes("path").Value)

                    Case "Emailer"
                        ' Because the type is found by interface, the first exported IEmailer
                        ' implementation in the assembly is used, and Nothing is stored if there
                        ' is none.
                        Configuration.Emailer = CType(Me.CreateInstance(child.Attributes("assembly").Value, GetType(IEmailer)), IEmailer)

                    Case "ReportsXSLT"
                        Dim folderPath As String = child.Attributes("folderpath").Value
                        ' Rooted paths are kept as given, while a relative one such as
                        ' "Reports\Xslt" is resolved through GetFilePath before the backslash is
                        ' ensured.
                        If Path.IsPathRooted(folderPath) Then
                            Configuration.ReportsXSLTFolder = folderPath
                        Else
                            Configuration.ReportsXSLTFolder = Solvetix.Core.Configuration.FileHelper.GetFilePath(folderPath)
                        End If

                        If Not Configuration.ReportsXSLTFolder.EndsWith("\") Then
                            Configuration.ReportsXSLTFolder &= "\"
                        End If

                        ' display, print and csvexport are optional; each one that is missing
                        ' leaves its earlier value in place.
                        If (Not (child.Attributes("display")) Is Nothing) Then
                            Configuration.ReportsXSLTDisplay = child.Attributes("display").Value
                        End If

                        If (Not (child.Attributes("print")) Is Nothing) Then
                            Configuration.ReportsXSLTPrint = child.Attributes("print").Value
                        End If

                        If (Not (child.Attributes("csvexport")) Is Nothing) Then
                            Configuration.ReportsXSLTCSV = child.Attributes("csvexport").Value
                        End If

                    Case "NotifyPath"
                        ' Its own Try means a missing notifypath attribute leaves NotifyPath
                        ' unchanged instead of ending the loop.
                        Try
                            Configuration.NotifyPath = child.Attributes("notifypath").Value
                        Catch ex As Exception
                        End Try

                    Case "NotificationLogPath"
                        Try
                            Configuration.NotificationLogPath = child.Attributes("logpath").Value
                        Catch ex As Exception
                        End Try

                    Case "TaskListOptions"
                        Try
                            ' If the second value fails to convert, the first has already been
                            ' stored.
                            Configuration.TaskListProjectNameTrimLength = CInt(child.Attributes("ProjectNameTrimLength").Value)
                            Configuration.TaskListTaskNameTrimLength = CInt(child.Attributes("TaskNameTrimLength").Value)
                        Catch ex As Exception
                        End Try

                End Select
            Next
        Catch ex As Exception
            ' The error is only traced, so the application goes on with whatever settings were
            ' read before the failure.
            Trace.WriteLine("Configuration error: " & ex.ToString)
        End Try

    End Function

#End Region

End Class
