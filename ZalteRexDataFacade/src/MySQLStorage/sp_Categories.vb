Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities


Namespace MySQLStorage

#Region " Commands "

'''	<summary>
'''	Adds task categories to projects.
'''	<b>Params:</b>
'''		<i>0</i> [CategoryDescriptorEntry()]: the categories to add.
'''	</summary>
Public Class sp_AddProjectCategories

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_AddProjectCategories")
    End Sub

    ''' <summary>
    ''' Runs one insert per entry, and an empty array inserts nothing.
    ''' </summary>
    Private Sub AddCategories() Handles MyBase.OnExecute
        Dim categories As CategoryDescriptorEntry() = CType(CType(Params, Object())(0), CategoryDescriptorEntry())
        Dim Query As String = "INSERT INTO TT_Categories(ProjectID, Name, Abbreviation, EstDuration) VALUES(?, ?, ?, ?); SELECT @@IDENTITY"
        Dim category As CategoryDescriptorEntry
        Dim pars As Object()
        For i As Integer = 0 To categories.Length - 1
            category = categories(i)
            ' Values follow the column order ProjectID, Name, Abbreviation, EstDuration.
            pars = New Object() {category.ProjectID, category.Name, category.Abbr, category.EstDuration}
            ' The insert is run as a scalar, and the identity it selects is read as the category ID.
            categories(i).CategoryID = CInt(Provider.ExecuteScalar(Provider.GetGenericCommand(Query, pars)))
        Next
    End Sub

End Class

#End Region

End Namespace

''' <summary>
''' One task category of a project, with its abbreviation and estimated duration.
''' </summary>
Public Structure CategoryDescriptorEntry
    Public CategoryID As Integer
    Public ProjectID As Integer
    Public Name As String
    Public Abbr As String
    Public EstDuration As Decimal

    Public Sub New(ByVal catID As Integer, ByVal projID As Integer, ByVal nm As String, ByVal abb As String, ByVal estD As Decimal)
        CategoryID = catID
        ProjectID = projID
        Name = nm
        Abbr = abb
        EstDuration = estD
    End Sub
End Structure
