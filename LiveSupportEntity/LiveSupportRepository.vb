''' <summary>
''' Implements the repository on Entity Framework with one short-lived context per call. Query opens
''' a context, runs the work and disposes it, so every returned entity is detached and later edits
''' reach the database only through Save. Save attaches an entity as Added when its integer key is
''' zero and as Modified otherwise. Delete removes all rows matching a predicate, and
''' DeleteDepartment removes the department's user rows before the department itself.
''' </summary>
Public Class LiveSupportRepository
    Implements ILiveSupportRepository

    Private Function Query(Of T)(work As Func(Of LiveSupportEntities, T)) As T
        Using db As New LiveSupportEntities()
            ' The work must materialize its result (ToList, FirstOrDefault, Any) before returning,
            ' because the context is disposed when Using ends and a deferred query would run
            ' against a disposed context.
            Return work(db)
        End Using
    End Function

    ' Adds the entity when it is new, else updates it
    Private Function Save(Of T As Class)(entity As T, isNew As Boolean) As Boolean
        Return Query(Function(db)
                         ' Modified marks every scalar property as changed, so an update writes
                         ' all columns from the passed object and a field left unset overwrites
                         ' the stored value.
                         db.Entry(entity).State = If(isNew, EntityState.Added, EntityState.Modified)
                         ' SaveChanges returns the number of affected rows, so True means at least
                         ' one row was written.
                         Return db.SaveChanges() > 0
                     End Function)
    End Function

    Public Function GetSetting(name As String) As Setting Implements ILiveSupportRepository.GetSetting
        ' Null when no setting has the name; if names repeat, whichever row the database returns
        ' first is used.
        Return Query(Function(db) db.Settings.FirstOrDefault(Function(s) s.Name = name))
    End Function

    Public Function GetAllSettings() As List(Of Setting) Implements ILiveSupportRepository.GetAllSettings
        Return Query(Function(db) db.Settings.ToList())
    End Function

    Public Function SaveSetting(setting As Setting) As Boolean Implements ILiveSupportRepository.SaveSetting
        ' Key 0 means not yet stored: SettingID 0 inserts a row, SettingID 5 updates row 5.
        Return Save(setting, setting.SettingID = 0)
    End Function

    Public Function GetDepartmentList() As List(Of Department) Implements ILiveSupportRepository.GetDepartmentList
        ' Include is required because proxies are off; without it DepartmentUsers would stay the
        ' empty list that Department creates.
        Return Query(Function(db) db.Departments.Include("DepartmentUsers").OrderBy(Function(d) d.DepartmentID).ToList())
    End Function

    Public Function GetAllDepartments() As List(Of Department) Implements ILiveSupportRepository.GetAllDepartments
        ' Same result as GetDepartmentList: departments with their users, ordered by ID.
        Return GetDepartmentList()
    End Function

    Public Function GetDepartment(id As Integer) As Department Implements ILiveSupportRepository.GetDepartment
        Return Query(Function(db) db.Departments.Include("DepartmentUsers").FirstOrDefault(Function(d) d.DepartmentID = id))
    End Function

    Public Function FindDepartment(id As Integer) As Department Implements ILiveSupportRepository.FindDepartment
        ' Same as GetDepartment; null when no department has the ID.
        Return GetDepartment(id)
    End Function

    Public Function IsDepartmentAlreayExist(id As Integer, name As String) As Boolean Implements ILiveSupportRepository.IsDepartmentAlreayExist
        ' Skipping the given ID lets a department keep its own name on edit: renaming department 3
        ' to Sales clashes only if a row other than 3 is named Sales.
        Return Query(Function(db) db.Departments.Any(Function(d) d.DepartmentID <> id AndAlso d.DepartmentName = name))
    End Function

    Public Function SaveDepartment(department As Department) As Boolean Implements ILiveSupportRepository.SaveDepartment
        Return Save(department, department.DepartmentID = 0)
    End Function

    Private Sub Delete(Of T As Class)(where As Expression(Of Func(Of T, Boolean)))
        Query(Function(db)
                  ' The Where runs inside this context and loads the matching rows so RemoveRange
                  ' can mark them deleted; with no match SaveChanges writes nothing.
                  db.Set(Of T)().RemoveRange(db.Set(Of T)().Where(where))
                  ' The row count is returned only because Query takes a function; this Sub
                  ' discards it.
                  Return db.SaveChanges()
              End Function)
    End Sub

    Public Sub DeleteDepartment(id As Integer) Implements ILiveSupportRepository.DeleteDepartment
        ' The users are removed in their own context and save, so if the second step fails the
        ' department remains without users.
        DeleteUsers(id)
        Delete(Of Department)(Function(d) d.DepartmentID = id)
    End Sub

    Public Sub DeleteUsers(departmentID As Integer) Implements ILiveSupportRepository.DeleteUsers
        Delete(Of DepartmentUser)(Function(u) u.DepartmentID = departmentID)
    End Sub

    Public Function SaveDepartmentUser(departmentUser As DepartmentUser) As Boolean Implements ILiveSupportRepository.SaveDepartmentUser
        Return Save(departmentUser, departmentUser.DepartmentUserID = 0)
    End Function

    Public Function FindChatSession(customerKey As String, operatorKey As String, departmentID As Integer) As ChatSessions Implements ILiveSupportRepository.FindChatSession
        ' All three keys must match; null when none does.
        Return Query(Function(db) db.ChatSessions.FirstOrDefault(Function(c) c.CustomerKey = customerKey AndAlso c.OperatorKey = operatorKey AndAlso c.DepartmentID = departmentID))
    End Function

    Public Function SaveChatSession(chatSession As ChatSessions) As Boolean Implements ILiveSupportRepository.SaveChatSession
        Return Save(chatSession, chatSession.ChatSessionsID = 0)
    End Function

    Public Function GetChatSessionList(customerKey As String) As List(Of ChatSessions) Implements ILiveSupportRepository.GetChatSessionList
        ' Gives an empty list, not null, when the customer has no sessions.
        Return Query(Function(db) db.ChatSessions.Where(Function(c) c.CustomerKey = customerKey).ToList())
    End Function

    Public Sub DeleteChatSession(customerKey As String) Implements ILiveSupportRepository.DeleteChatSession
        ' Removes every session of the customer, across all operators and departments.
        Delete(Of ChatSessions)(Function(c) c.CustomerKey = customerKey)
    End Sub

    ' Adds one to, or takes one from, the open chats of every department row of the operator
    Public Sub UpdateDepartmentUserChatSession(operatorKey As String, increase As Boolean) Implements ILiveSupportRepository.UpdateDepartmentUserChatSession
        Query(Function(db)
                  ' ToList loads the rows so they are tracked and changed in memory. An operator
                  ' listed in two departments has both counts changed, and nothing stops a count
                  ' at 0 from going to -1.
                  For Each u In db.DepartmentUsers.Where(Function(d) d.UserKey = operatorKey).ToList()
                      u.ChatSessions += If(increase, 1, -1)
                  Next
                  ' One save writes every changed count.
                  Return db.SaveChanges()
              End Function)
    End Sub
End Class
