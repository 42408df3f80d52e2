' Reports one user's logged time per project and task type within a date range, with the
' customer's company name when the project has one. When the show-all flag is off, only projects
' where a second user, given in Params(5), is a member are counted. Each branch passes a fixed
' list of converted values rather than Params itself.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_ReportResourceUserOnTaskTypesPerProject : Inherits SQLDataCommand

	Public Sub New()
		MyBase.New("sp_ReportResourceUserOnTaskTypesPerProject")
	End Sub

	Private Sub GetReport() Handles MyBase.OnExecute
		Dim query As String
		Dim res1 as New DataSet
		' CInt, CDate and CBool run before the branch, so all six parameters must be present and
		' convertible even on the show-all path, which never uses Params(5). A value that cannot
		' be converted throws InvalidCastException.
		Dim iQUserID as Integer=CInt(Params(0))
		Dim dStartDate as Date=CDate(Params(1))
		Dim dEndDate as Date=CDate(Params(2))
		' The project ID list is passed through unconverted to fill the IN marker.
		Dim vQProjectIDs as Object=Params(3)
		Dim isShowAll as Boolean=CBool(Params(4))
		Dim iUserID as Integer=CInt(Params(5))
		Dim rProvider as ZalteRex.Common.IResourceProvider=ZalteRex.Common.Configuration.ResourceProvider
		If (isShowAll) then
			' The inner joins to TT_Tasks and DD_TaskTypes drop entries whose task or task type
			' has no row. The LEFT OUTER JOIN leaves CompanyName null for projects without
			' customer details.
			query = "SELECT Sum(lg.Duration) AS TotalDuration, lg.ProjectID, pj.Name AS ProjectTitle, cd.CompanyName, dtt.TypeName as TaskType" + _
					" FROM TT_EntryLog AS lg INNER Join TT_Projects AS pj ON pj.ProjectID=lg.ProjectID" + _
					" INNER Join TT_Tasks AS ts ON ts.TaskID=lg.TaskID" + _
					" INNER JOIN DD_TaskTypes dtt ON dtt.ID = ts.TaskType" + _
					" LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID" + _
					" WHERE lg.UserID=? AND lg.EntryDate >= ? AND lg.EntryDate <= ? AND lg.ProjectID IN ?" + _
					" GROUP BY dtt.TypeName, lg.ProjectID, pj.Name, cd.CompanyName" + _
					" ORDER BY lg.ProjectID"

			Me.SetOutput(Provider.ExecuteDataSet(Provider.GetGenericCommand(query, iQUserID,dStartDate,dEndDate,vQProjectIDs)))
		Else
			query = "SELECT Sum(lg.Duration) AS TotalDuration, lg.ProjectID, pj.Name AS ProjectTitle, cd.CompanyName, dtt.TypeName as TaskType" + _
				" FROM TT_EntryLog AS lg INNER Join TT_Projects AS pj ON pj.ProjectID=lg.ProjectID" + _
				" INNER Join TT_ProjectMembers AS mb ON mb.ProjectID=lg.ProjectID" + _
				" INNER Join TT_Tasks AS ts ON ts.TaskID=lg.TaskID" + _
				" INNER JOIN DD_TaskTypes dtt ON dtt.ID = ts.TaskType" + _
				" LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID" + _
				" WHERE lg.UserID=? AND lg.EntryDate >= ? AND lg.EntryDate <= ? AND lg.ProjectID IN ?" + _
				" AND mb.UserID = ?" + _
				" GROUP BY dtt.TypeName, lg.ProjectID, pj.Name, cd.CompanyName" + _
				" ORDER BY lg.ProjectID"

			Me.SetOutput(Provider.ExecuteDataSet(Provider.GetGenericCommand(query, iQUserID,dStartDate,dEndDate,vQProjectIDs,iUserID)))
		End If
	End Sub
End Class
End Namespace
