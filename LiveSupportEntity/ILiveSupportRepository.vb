''' <summary>
''' Data-access contract for the live support store. Settings are looked up by name, departments
''' come with their user rows, and chat sessions are keyed by customer, operator and department.
''' Saves report success as a Boolean and deletions return nothing. Chat sessions are removed per
''' customer, and UpdateDepartmentUserChatSession takes an operator key with a flag that picks
''' increase or decrease.
''' </summary>
Public Interface ILiveSupportRepository
    Function GetSetting(name As String) As Setting
    Function GetAllSettings() As List(Of Setting)
    Function SaveSetting(setting As Setting) As Boolean

    Function GetDepartmentList() As List(Of Department)
    Function GetAllDepartments() As List(Of Department)
    Function GetDepartment(id As Integer) As Department
    Function FindDepartment(id As Integer) As Department
    Function IsDepartmentAlreayExist(id As Integer, name As String) As Boolean
    Function SaveDepartment(department As Department) As Boolean
    Sub DeleteDepartment(id As Integer)
    Sub DeleteUsers(departmentID As Integer)
    Function SaveDepartmentUser(departmentUser As DepartmentUser) As Boolean

    Function FindChatSession(customerKey As String, operatorKey As String, departmentID As Integer) As ChatSessions
    Function SaveChatSession(chatSession As ChatSessions) As Boolean
    Function GetChatSessionList(customerKey As String) As List(Of ChatSessions)
    Sub DeleteChatSession(customerKey As String)
    Sub UpdateDepartmentUserChatSession(operatorKey As String, increase As Boolean)
End Interface
