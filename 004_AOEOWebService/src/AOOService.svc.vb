Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation

Imports AOEOWebService.AOEOOHostWebServices
Imports System.IO


''' <summary>
''' A WCF contract served over plain HTTP. Each operation is tied to a URI by WebGet (HTTP GET) or
''' WebInvoke (POST here). Query variables in each UriTemplate are bound to method parameters by
''' name, so the order of the parameters in a signature does not need to match their order in the
''' URI.
''' </summary>
<ServiceContract([Namespace]:="")>
Public Interface IAOOService

    ''' <summary>
    ''' The VB Optional defaults apply only to .NET code that calls this interface directly. For
    ''' HTTP callers, every value comes from the query string named in the template.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="ValidateUser?uid={pUserID}&pwd={pPassword}&baseurl={pBaseUrl}&datafileID={pDataFileID}", ResponseFormat:=WebMessageFormat.Json)>
    Function ValidateUser(ByVal pUserID As String, ByVal pPassword As String, Optional ByVal pBaseUrl As String = "", Optional pDataFileID As String = "") As ValidateUser

    ''' <summary>
    ''' ServiceKnownType registers ProjectJobCodeData with the serializer for this operation.
    ''' ProjectID and phaseid come after pwhereclause in the URI, but they bind by name to the
    ''' parameters that come before pWhereClause in the signature.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetProjectJobCodeList?tokenid={pTokenID}&empid={pUserId}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}&ProjectID={pProjectID}&phaseid={pPhaseId}", ResponseFormat:=WebMessageFormat.Json)>
    <ServiceKnownType(GetType(ProjectJobCodeData))>
    Function GetProjectJobCodeList(ByVal pTokenID As String, pUserId As String, pLastUpdated As String, pProjectID As String, pPhaseId As String, Optional pWhereClause As String = "") As List(Of ProjectJobCodeData)

    ''' <summary>
    ''' Unlike GetProjectJobCodeList, pProjectID is Optional here as well as pWhereClause. In the
    ''' URI, both remain ordinary query variables.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetExpenseList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}&ProjectID={pProjectID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetExpenseList(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pProjectID As String = "", Optional pWhereClause As String = "") As List(Of ExpenseData)

    <OperationContract()>
    <WebGet(UriTemplate:="GetProjectList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetProjectList(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of ProjectData)

    ''' <summary>
    ''' Filters by project id (projid) rather than by employee id. It otherwise has the same
    ''' tokenid, lastupdated and pwhereclause shape as the other list reads.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetProjectPhasesList?tokenid={pTokenID}&projid={pProjectID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetProjectPhasesList(ByVal pTokenID As String, pProjectID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of ProjectPhasesData)

    ''' <summary>
    ''' Has the same query layout as GetProjectJobCodeList, with its own known type so that
    ''' ProjectTasksData items serialize in the JSON result.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetProjectTasksList?tokenid={pTokenID}&empid={pUserId}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}&ProjectID={pProjectID}&phaseid={pPhaseId}", ResponseFormat:=WebMessageFormat.Json)>
    <ServiceKnownType(GetType(ProjectTasksData))>
    Function GetProjectTasksList(ByVal pTokenID As String, pUserId As String, pLastUpdated As String, pProjectID As String, pPhaseId As String, Optional pWhereClause As String = "") As List(Of ProjectTasksData)

    <OperationContract()>
    <WebGet(UriTemplate:="GetEmployeeList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetEmployeeList(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of EmployeeData)

    <OperationContract()>
    <WebGet(UriTemplate:="GetTimeEntry?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetTimeEntry(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of TimeEntryData)

    <OperationContract()>
    <WebGet(UriTemplate:="GetExpenseLog?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetExpenseLog(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of ExpenseLogData)

    ''' <summary>
    ''' POST with a JSON body. Token and employee id come from the query string, and pTimeEntryList
    ''' is the only parameter not in the template. It is therefore filled by deserializing the
    ''' request body as a JSON array.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="SaveTimeEntryData?tokenid={pTokenID}&empid={pEmployeeID}", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function SaveTimeEntryData(ByVal pTokenID As String, pEmployeeID As String, pTimeEntryList As List(Of SaveTimeEntry)) As List(Of ReturnStatus)

    ''' <summary>
    ''' Same pattern as SaveTimeEntryData, with baseurl added to the query. The body is read into a
    ''' list of SaveExpenseEntry.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="SaveExpenseEntryData?tokenid={pTokenID}&empid={pEmployeeID}&baseurl={pBaseUrl}", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function SaveExpenseEntryData(ByVal pTokenID As String, pEmployeeID As String, pBaseUrl As String, pExpenseEntryList As List(Of SaveExpenseEntry)) As List(Of ReturnStatus)

    ''' <summary>
    ''' The template has no query variables, so the whole JSON body becomes pAccount and no tokenid
    ''' is read.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="CreateNewAccount", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function CreateNewAccount(pAccount As AccountData) As ReturnStatus

    ''' <summary>
    ''' The Stream parameter receives the raw request body without JSON parsing, which is why no
    ''' RequestFormat is set. entryType binds to an Integer, so its query text must convert to a
    ''' number for the call to go through.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="UploadFile?tokenid={pTokenID}&empid={pEmployeeID}&fileName={pfileName}&linkedRecordID={plinkedRecordID}&entryType={pEntryType}&baseurl={pBaseUrl}", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function UploadFile(ByVal pTokenID As String, pEmployeeID As String, ByVal pfileName As String, plinkedRecordID As String, pEntryType As Integer,
                        pBaseUrl As String,
                        imageStream As Stream) As ReturnStatus

    ''' <summary>
    ''' Returns a Stream with no ResponseFormat. The bytes are written to the response as they are,
    ''' not wrapped in JSON.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="DownloadFile?tokenid={pTokenID}&empid={pEmployeeID}&linkedID={pLinkedFileID}&baseurl={pBaseUrl}")>
    Function DownloadFile(ByVal pTokenID As String, pEmployeeID As String, pLinkedFileID As String, pBaseUrl As String) As Stream

    ''' <summary>
    ''' Reads by linkedRecordID and returns a JSON list of LinkedFile entries.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetLinkedFiles?tokenid={pTokenID}&empid={pEmployeeID}&linkedRecordID={plinkedRecordID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetLinkedFiles(ByVal pTokenID As String, pEmployeeID As String, plinkedRecordID As String) As List(Of LinkedFile)

    ''' <summary>
    ''' GET operation in which linkedID selects the file and operation is bound as an Integer. The
    ''' result is a JSON list of ReturnStatus.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="SaveLinkedFiles?tokenid={pTokenID}&empid={pEmployeeID}&linkedID={pLinkedFileID}&operation={pOperation}", ResponseFormat:=WebMessageFormat.Json)>
    Function SaveLinkedFiles(ByVal pTokenID As String, pEmployeeID As String, pLinkedFileID As String, pOperation As Integer) As List(Of ReturnStatus)

    ''' <summary>
    ''' POST whose JSON body is read into a list of WorkFlowData. Token and employee id come from
    ''' the query string.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="SaveSubmitalInfo?tokenid={pTokenID}&empid={pEmployeeID}", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)>
    Function SaveSubmitalInfo(ByVal pTokenID As String, pEmployeeID As String, pWorkFlowList As List(Of WorkFlowData)) As List(Of ReturnStatus)

    ''' <summary>
    ''' Takes no parameters, and its Stream result is returned as raw bytes like DownloadFile's.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetVersion")>
    Function GetVersion() As Stream

    ''' <summary>
    ''' Takes a token, a parameter id and a default value, and answers with a list of ReturnStatus
    ''' rather than a single value.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetGlobalSettings?tokenid={pTokenID}&paramID={pParamID}&defaultValue={pDefaultValue}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetGlobalSettings(ByVal pTokenID As String, pParamID As String, pDefaultValue As String) As List(Of ReturnStatus)

End Interface
