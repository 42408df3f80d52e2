' Sums logged Duration per user display name and project for entries dated within an inclusive
' range, limited to a list of projects. Params is the start date, the end date, then the project
' ID list.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_ReportResourceSummaryRange : Inherits SQLDataCommand

	Public Sub New()
		MyBase.New("sp_ReportResourceSummaryRange")
	End Sub

	Private Sub GetReport() Handles MyBase.OnExecute
		Dim query As String
		' Grouping is by DisplayName rather than UserID, so users who share a display name are
		' totalled together.
		query = "	SELECT lg.ProjectID AS ProjectID, Sum(Duration) AS TotalDuration, pj.Name AS ProjectName, us.DisplayName as UserDisplayName" + " " +
				"FROM TT_EntryLog AS lg INNER Join TT_Projects AS pj ON pj.ProjectID = lg.ProjectID" + " " +
				"INNER Join TT_Users AS us ON us.UserID = lg.UserID" + " " +
				"WHERE lg.EntryDate >= ? AND lg.EntryDate <= ?" + " " +
				"AND lg.ProjectID IN ?" + " " +
				"GROUP BY us.DisplayName, lg.ProjectID, pj.Name " +
				"ORDER BY us.DisplayName"
	
		Me.SetOutput(Provider.ExecuteDataSet(Provider.GetGenericCommand(query, Params)))
	End Sub
End Class
End Namespace
