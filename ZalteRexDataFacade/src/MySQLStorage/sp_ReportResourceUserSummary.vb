Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_ReportResourceUserSummary : Inherits SQLDataCommand

	Public Sub New()
		MyBase.New("sp_ReportResourceUserSummary")
	End Sub

	Private _isShowAll As Boolean

	''' <summary>
	''' Params: (0) UserID, (1) start and (2) end date, both inclusive, (3) ProjectID list, (4)
	''' show-all flag. Output has one row per project and task with summed Duration.
	''' </summary>
	Private Sub GetReport() Handles MyBase.OnExecute
		Dim query As String
		' CBool(Params(4)) picks the query. When it is True, every log entry of the user in the
		' range and listed projects counts. When it is False, the TT_ProjectMembers join also
		' requires a membership row for the same user in the entry's project, so entries in
		' projects where that row is missing are left out.
		If Cbool(Params(4)) Then
			' Title, name and company are also in GROUP BY so they can be selected next to the
			' sum. The LEFT OUTER JOIN keeps projects without a customer row, with CompanyName
			' then null.
			query = "SELECT Sum(lg.Duration) AS TotalDuration, lg.ProjectID, lg.TaskID, pj.Name as ProjectTitle, ts.Title AS TaskTitle, " + _
				"cd.CompanyName " + _
				"FROM TT_EntryLog AS lg INNER Join TT_Projects AS pj ON pj.ProjectID=lg.ProjectID" + _
				" INNER Join TT_Users AS us ON us.UserID=lg.UserID" + _
				" INNER Join TT_Tasks AS ts ON ts.TaskID=lg.TaskID" + _
				" LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID" + _
				" WHERE lg.UserID=? AND lg.EntryDate >= ? AND lg.EntryDate <= ? AND lg.ProjectID IN ?" + _
				" GROUP BY lg.ProjectID, lg.TaskID, ts.Title, pj.Name, cd.CompanyName" + _
				" ORDER BY lg.ProjectID, lg.TaskID"
		Else
			query = "SELECT Sum(lg.Duration) AS TotalDuration, lg.ProjectID, lg.TaskID, pj.Name as ProjectTitle, ts.Title AS TaskTitle, " + _
				"cd.CompanyName " + _
				"FROM TT_EntryLog AS lg INNER Join TT_Projects AS pj ON pj.ProjectID=lg.ProjectID" + _
				" INNER Join TT_ProjectMembers AS mb ON mb.ProjectID=lg.ProjectID" + _
				" INNER Join TT_Users AS us ON us.UserID=lg.UserID" + _
				" INNER Join TT_Tasks AS ts ON ts.TaskID=lg.TaskID" + _
				" LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID" + _
				" WHERE lg.UserID=? AND lg.EntryDate >= ? AND lg.EntryDate <= ? AND mb.UserID=lg.UserID AND lg.ProjectID IN ?" + _
				" GROUP BY lg.ProjectID, lg.TaskID, ts.Title, pj.Name, cd.CompanyName" + _
				" ORDER BY lg.ProjectID, lg.TaskID"
		End If
		
		' Drops Params(4), the flag, so the remaining values line up with the placeholders.
		ReDim Preserve Params(UBound(Params)-1)
		' The four remaining values fill the placeholders in text order: user, start date, end
		' date, project list.
		Me.SetOutput(Provider.ExecuteDataSet(Provider.GetGenericCommand(query, Params)))
	End Sub
End Class
End Namespace
