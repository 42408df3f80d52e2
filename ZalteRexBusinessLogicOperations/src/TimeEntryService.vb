' Manages time entries. It works out the week around a date, saves, updates and removes entries
' through the TimeEntry mapper, and derives which projects and users a caller may see entries for.
' GetWeek relies on FillCorrectStartEndDates to find the week's first day. Adding an entry also
' updates its task's progress and raises a change notification. The permission-based methods check
' each allowed project's XML for ViewAllTimeEntries and ViewOwnTimeEntries.
Imports ZalteRex.Common
Imports ZalteRex.DataFacade
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade.PagingUtility
Imports ZalteRex.PermissionSystem
Imports ZalteRex.PermissionSystem.Service

Imports Solvetix.Core
Imports Solvetix.Core.Interfaces


#If (COMPACTFX = 0) Then

Public Class TimeEntryService

       Public Shared ReadOnly Property Mapper() As DataFacade.Operations.DACTimeEntries
           Get
               Return DirectCast(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(TimeEntry)), DataFacade.Operations.DACTimeEntries)
           End Get
       End Property

       ''' <summary>
       ''' Scans the selected date and the six days after it for the first whose DayOfWeek number
       ''' equals the configured first week day. A match on the selected date itself starts the week
       ''' there. A later match is next week's start, so seven days are taken off. With Monday
       ''' configured and a Wednesday selected, i=5 finds the next Monday, subtracting 7 gives the
       ''' Monday before, and endDate is the following Sunday. If the setting matches no DayOfWeek
       ''' value, both ByRef dates keep what the caller passed.
       ''' </summary>
       Public Shared Sub FillCorrectStartEndDates(ByVal selectedDate As DateTime, ByRef startDate As DateTime, ByRef endDate As DateTime)
           Dim _FistWeekDay As Integer = Convert.ToInt32(Common.Configuration.FirstWeekDay)
           For i As Integer = 0 To 6

               Dim dt As DateTime = selectedDate.AddDays(i)

               If Convert.ToInt32(dt.DayOfWeek) = _FistWeekDay Then
                   startDate = selectedDate.AddDays(i)
                   If i <> 0 Then startDate = startDate.AddDays(-7)
                   endDate = startDate.AddDays(6)
                   Exit For
               End If
           Next
       End Sub

       ''' <summary>
       ''' Returns seven rows from the week start, with day names abbreviated by the current
       ''' culture. The columns are added without a type, so they are string columns and each date
       ''' is stored as text.
       ''' </summary>
       Public Shared Function GetWeek(ByVal selectedDate As DateTime) As DataTable
           Dim startDate As DateTime = DateTime.MinValue
           Dim endDate As DateTime = DateTime.MinValue
           Dim dt As New DataTable
           dt.Columns.Add("Day")
           dt.Columns.Add("Date")
           Dim i As Integer


           FillCorrectStartEndDates(selectedDate, startDate, endDate)

           For i = 0 To 6
               Dim dr As DataRow = dt.NewRow
               dr("Day") = Convert.ToDateTime(startDate.AddDays(i)).ToString("ddd")
               dr("Date") = startDate.AddDays(i)
               dt.Rows.Add(dr)
           Next
           Return dt
       End Function

       Public Shared Function UpdateTimeEntry(ByVal aiTEID As Integer, ByVal aiProjID As Integer, ByVal aiTaskID As Integer, ByVal astrDescription As String, ByVal adtEntryDate As DateTime, ByVal adDuration As Decimal, ByVal billable As Boolean) As Boolean
           Dim te As TimeEntry = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(TimeEntry)).Find(aiTEID), TimeEntry)

           With te
               .EntryLogID = aiTEID
               .ProjectID = aiProjID
               .TaskID = aiTaskID
               ' The category does not come from the caller; it is read from the entry's task.
               .CategoryID = .EntryTask.CategoryID
               .Description = astrDescription
               .EntryDate = adtEntryDate
               .Duration = adDuration
               .Billable = billable
           End With
           ' Only an Update result returns True; anything else throws, so the method never returns
           ' False.
           If Mapper.Save(te) = DataFacade.Operations.DACTimeEntries.SaveResultEnum.Update Then
               Return True
           End If

           Throw New TimeEntryServiceException
       End Function


	Public Shared Function AddTimeEntry(ByVal aiUserID As Integer, ByVal aiProjID As Integer, ByVal aiTaskID As Integer, ByVal astrDescription As String, ByVal adtEntryDate As DateTime, ByVal adDuration As Decimal, ByVal percent As Integer) As TimeEntry
           Dim te As New TimeEntry
           With te
               .UserID = aiUserID
               .ProjectID = aiProjID
               .TaskID = aiTaskID
               .CategoryID = .EntryTask.CategoryID
               .Description = astrDescription
               .EntryDate = adtEntryDate
               .Duration = adDuration
               ' New entries are always billable. The percent argument goes to the task, not to
               ' the entry.
               .Billable = True
           End With
		' The task is touched only after the entry has been inserted.
		If Mapper.Save(te) = DataFacade.Operations.DACTimeEntries.SaveResultEnum.Insert Then

               Dim tsk As Task = CType(TaskService.Mapper.Find(aiTaskID), Task)
               ' The clone is taken before PercentCompleted is set, so old keeps the task's
               ' progress before this entry and OnChanged sees the change.
               Dim old As Task = CType(tsk.Clone, Task)
               tsk.PercentCompleted = percent
               ' Reaching 100 percent also moves the task to its type's default completed status;
               ' other values leave the status unchanged.
               If (percent = 100) Then
                   tsk.Status = TaskService.GetDefaultCompletedStatus(tsk.TaskType)
               End If

               Dim usr As User = CType(UserService.Mapper.Find(aiUserID), User)

               TaskService.UpdateTask(usr, tsk)

               ' The notification runs after UpdateTask and is given both the pre-change clone and
               ' the updated task.
               Link.Instance.OnChanged(usr, old, tsk)

			Return te
		End If

		Throw New TimeEntryServiceException
	End Function

       Public Shared Sub RemoveTimeEntry(ByVal timeEntryID As Integer)
           Dim te As TimeEntry = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(TimeEntry)).Find(timeEntryID), TimeEntry)
           Mapper.Delete(te)
       End Sub

       ''' <summary>
       ''' Returns a comma-separated list of project IDs where the user may view all time entries,
       ''' or an empty string if there are none. A comma follows each match except the table's last
       ''' row, so a trailing comma appears when the last row does not match. For rows 4, 7 and 9
       ''' with only 4 and 7 matching, the loop builds "4,7," and the step below returns "4,7".
       ''' </summary>
       Public Shared Function BuildProjectIDS(ByRef usr As User) As String
           Dim dsProjects As DataSet
           dsProjects = PermissionService.GetAllowedProjectsWithPermissions(usr)
           Dim i As Integer = 1
           Dim str As String = ""
           For Each drP As DataRow In dsProjects.Tables(0).Rows
               Dim ps As PermissionSet = PermissionSet.FromXml(CStr(drP("security")))
               If ps.GetPermission("ViewAllTimeEntries") Then
                   str &= CStr(drP("ProjectID"))
                   If (i <> dsProjects.Tables(0).Rows.Count) Then str &= ","
               End If
               i = i + 1
           Next
           If (str.EndsWith(",")) Then str = str.Remove(str.Length - 1, 1)
           Return str
       End Function

       ''' <summary>
       ''' Built the same way as BuildProjectIDS, but selects projects that grant
       ''' ViewOwnTimeEntries.
       ''' </summary>
       Public Shared Function BuildProjectIDSForOwn(ByRef usr As User) As String
           Dim dsProjects As DataSet
           dsProjects = PermissionService.GetAllowedProjectsWithPermissions(usr)
           Dim i As Integer = 1
           Dim str As String = ""
           For Each drP As DataRow In dsProjects.Tables(0).Rows
               Dim ps As PermissionSet = PermissionSet.FromXml(CStr(drP("security")))
               If ps.GetPermission("ViewOwnTimeEntries") Then
                   str &= CStr(drP("ProjectID"))
                   If (i <> dsProjects.Tables(0).Rows.Count) Then str &= ","
               End If
               i = i + 1
           Next
           If (str.EndsWith(",")) Then str = str.Remove(str.Length - 1, 1)
           Return str
       End Function

       ''' <summary>
       ''' Collects each qualifying member of the user's allowed projects once, counting only
       ''' members who are enabled or allowed by includeDisabled. With ViewAllTimeEntries, a member
       ''' is included if they already have a time entry or may create one in that project.
       ''' Otherwise, ViewOwnTimeEntries includes only the querying user. If nobody qualifies, the
       ''' querying user is returned alone. The profiler item is closed in Finally, even when an
       ''' exception escapes.
       ''' </summary>
       Public Shared Function GetTimeEntryUserListForUser(ByRef usr As User, ByVal includeDisabled As Boolean) As UserCollection
           Try
               Profiler.StartItem("GetTimeEntryUserListForUser")
               Dim pColl As UserCollection = New UserCollection
               Dim dtProjs As DataTable = PermissionService.GetAllowedProjectsWithPermissions(usr).Tables(0)

               Dim projColl As ProjectCollection = CType(ProjectService.Mapper.GetList(), ProjectCollection)
               Dim proj As Project
               Dim ps As PermissionSet
               Dim projMember As ProjectMember
               Dim usrColl As UserCollection
               For Each dr As DataRow In dtProjs.Rows
                   proj = projColl.FindProjectByID(CInt(dr("ProjectID")))
                   ps = PermissionSet.FromXml(CStr(dr("Security")))
                   usrColl = proj.Members
                   For Each projMember In usrColl
                       If Not pColl.Exists(CType(projMember, User)) And (projMember.Enabled Or includeDisabled) Then
                           If ps.GetPermission("ViewAllTimeEntries") And (CType(projMember, User).HasTimeEntry Or PermissionService.ProjectCanCreateRight(projMember, ObjectTypeEnum.TimeEntry, proj)) Then
                               pColl.Add(projMember)
                           Else
                               If ps.GetPermission("ViewOwnTimeEntries") And projMember.UserID = usr.UserID Then
                                   pColl.Add(projMember)
                               End If
                           End If
                       End If
                   Next
               Next

               If pColl.Count = 0 Then
                   pColl.Add(usr)
               End If

               Return pColl

           Finally
               Profiler.StopItem("GetTimeEntryUserListForUser")
           End Try
       End Function


       ''' <summary>
       ''' Joins entries with their project, their category (matched on both category and project),
       ''' their task and the user who entered them. It keeps only entries whose ProjectID is in the
       ''' user's authorized list, which is bound to the ? placeholder. The inner joins drop entries
       ''' that lack any of those rows.
       ''' </summary>
       Public Shared Function RequestList(ByVal queryUser As User) As DataTable
           Dim DS As DataSet = StorageProxy.Storage.ExecuteCommand("TextCommand", "SELECT dbo.TT_EntryLog.EntryDate, dbo.TT_Projects.Name AS ProjectName, dbo.TT_Projects.ProjectID, dbo.TT_EntryLog.TaskID, dbo.TT_Categories.Name AS CategoryName, dbo.TT_EntryLog.Duration, dbo.TT_EntryLog.Description, dbo.TT_EntryLog.Billable, dbo.TT_EntryLog.EntryLogID, dbo.TT_Tasks.Title AS TaskTitle, dbo.TT_EntryLog.UserID AS EnteredBy, us.DisplayName AS EnteredByName, TT_Tasks.PercentCompleted As Progress FROM         dbo.TT_EntryLog INNER JOIN dbo.TT_Projects ON dbo.TT_EntryLog.ProjectID = dbo.TT_Projects.ProjectID INNER JOIN dbo.TT_Categories ON dbo.TT_EntryLog.CategoryID = dbo.TT_Categories.CategoryID AND  dbo.TT_Projects.ProjectID = dbo.TT_Categories.ProjectID INNER JOIN dbo.TT_Tasks ON dbo.TT_EntryLog.TaskID = dbo.TT_Tasks.TaskID INNER JOIN dbo.TT_Users us ON us.UserID = dbo.TT_EntryLog.UserID WHERE TT_EntryLog.ProjectID IN ?", _
                                           New Object() {PermissionService.GetAuthorizedProjectList(queryUser)})
           Return DS.Tables(0)
       End Function
End Class
#End If
