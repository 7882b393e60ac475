Imports System.ServiceModel
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports Expand.Core.Licensing

Namespace Communication.Services

''' <summary>
''' Name makes clients see this contract as "Server" rather than ICoreService, and Namespace fixes
''' its XML namespace, so changing either breaks clients built against the current contract.
''' ProtectionLevel None means WCF neither signs nor encrypts messages at this contract level.
''' </summary>
<ServiceContract(ProtectionLevel:=Net.Security.ProtectionLevel.None, name:="Server", Namespace:="http://expand/core")> _
Public Interface ICoreService
    Inherits IBaseService

    ''' <summary>
    ''' An operation is exposed only while it keeps OperationContract. WCF uses parameter names as
    ''' message element names, so renaming a parameter also changes the wire contract.
    ''' </summary>
    <OperationContract()> _
    Function GetMainUserInfo(ByVal userId As Integer) As String

    <OperationContract()> _
    Function BroadcastAnnouncementViaEmail(ByVal AnnouncementId As Integer) As BroadcastResultEnum

    <OperationContract()> _
    Function CheckVersion(ByVal VersionNumber As Int64) As ClientUpdateInfo

    ''' <summary>
    ''' OperationContract does not set IsOneWay, so this Sub is still request-reply: the caller
    ''' blocks until the server returns or faults.
    ''' </summary>
    <OperationContract()> _
    Sub FinaliseSession(ByVal ExpandIdentity As String)

    <OperationContract()> _
    Function GetClientStatus(ByVal HardwareID As String) As SiteClientStatusEnum

    ''' <summary>
    ''' GetCurrentDate and GetCurrentUtcOffset are separate operations, so a client that needs both
    ''' makes two round trips.
    ''' </summary>
    <OperationContract()> _
    Function GetCurrentDate() As Date

    <OperationContract()> _
    Function GetCurrentSessionGuid() As Guid

    <OperationContract()> _
    Function GetCurrentUtcOffset() As TimeSpan

    <OperationContract()> _
    Function GetDealerLicenseUsage() As Integer

    <OperationContract()> _
    Function DoLongRunningThing(ByVal sleep As Integer) As String


    <OperationContract()> _
    Function ResetMainUserInfo(ByVal userId As Integer) As String

    <OperationContract()> _
    Function GetLicense() As Expand.Core.Licensing.License

    <OperationContract()> _
    Function GetServerVersion() As String

    ''' <summary>
    ''' Each lock and awaiting-user operation names an object by a DataTypeName string plus an
    ''' integer ID. The same pair must be passed to IsObjectLocked, SetObjectLock and the
    ''' awaiting-user calls for them to refer to the same object.
    ''' </summary>
    <OperationContract()> _
    Function IsObjectLocked(ByVal DataTypeName As String, ByVal ID As Integer) As LockObjectResult

    ''' <summary>
    ''' LockObject picks the direction: True asks for the lock and False releases it. Both
    ''' directions return a LockObjectResult.
    ''' </summary>
    <OperationContract()> _
    Function SetObjectLock(ByVal DataTypeName As String, ByVal ID As Integer, ByVal LockObject As Boolean) As LockObjectResult

    <OperationContract()> _
    Function GetAwaitingUsers(ByVal DataTypeName As String, ByVal ID As Integer) As AwaitingUsersResult

    <OperationContract()> _
    Function SetAwaitingUser(ByVal DataTypeName As String, ByVal ID As Integer, ByVal Reason As String) As AwaitingUsersResult

    ''' <summary>
    ''' AllWaitingUsers chooses between clearing every waiting user for the object and the narrower
    ''' case.
    ''' </summary>
    <OperationContract()> _
    Function ClearAwaitingUser(ByVal DataTypeName As String, ByVal ID As Integer, ByVal AllWaitingUsers As Boolean) As AwaitingUsersResult

    <OperationContract()> _
    Function GetUserId(ByVal Username As String) As Integer

    <OperationContract()> _
    Function GetUserLicenseUsage() As Expand.Data.UserUsageInfo

    ''' <summary>
    ''' The earlier sale status goes in as a plain Integer next to the sale id.
    ''' </summary>
    <OperationContract()> _
    Sub ProcessSaleStatusChange(ByVal saleId As Integer, ByVal saleStatusFrom As Integer)

    ''' <summary>
    ''' All eight arguments, the password among them, are plain Strings. The outcome comes back as a
    ''' RegisterClientResultEnum member, declared below.
    ''' </summary>
    <OperationContract()> _
    Function RegisterClient(ByVal HardwareID As String, ByVal WindowsUsername As String, ByVal WindowsComputerName As String, ByVal IPAddress As String, ByVal Fullname As String, ByVal Description As String, ByVal Username As String, ByVal Password As String) As RegisterClientResultEnum

    <OperationContract()> _
    Function ResetPassword(ByVal Username As String, ByVal Password As String, ByVal Token As String) As ResetPasswordResultInfo

    ''' <summary>
    ''' The email travels as an opaque byte array, so the contract does not define its format.
    ''' </summary>
    <OperationContract()> _
    Function SendEmail(ByVal EmailData As Byte()) As Boolean

    <OperationContract()> _
    Function SendUserAuthToken(ByVal Username As String) As SendUserAuthTokenResultInfo

    <OperationContract()> _
    Function GetAutoCreateOption() As AutoCreateOption

    ''' <summary>
    ''' ServiceKnownType lists the concrete XPO statement and criteria classes so
    ''' DataContractSerializer can rebuild each ModificationStatement and its nested operator tree.
    ''' A derived class that is missing from this list fails at deserialization. WCF sees the
    ''' ParamArray as a plain array.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(InsertStatement))> _
    <ServiceKnownType(GetType(DeleteStatement))> _
    <ServiceKnownType(GetType(UpdateStatement))> _
    <ServiceKnownType(GetType(ContainsOperator))> _
    <ServiceKnownType(GetType(BetweenOperator))> _
    <ServiceKnownType(GetType(BinaryOperator))> _
    <ServiceKnownType(GetType(UnaryOperator))> _
    <ServiceKnownType(GetType(InOperator))> _
    <ServiceKnownType(GetType(GroupOperator))> _
    <ServiceKnownType(GetType(OperandValue))> _
    <ServiceKnownType(GetType(ParameterValue))> _
    <ServiceKnownType(GetType(OperandProperty))> _
    <ServiceKnownType(GetType(AggregateOperand))> _
    <ServiceKnownType(GetType(FunctionOperator))> _
    <ServiceKnownType(GetType(NotOperator))> _
    <ServiceKnownType(GetType(NullOperator))> _
    <ServiceKnownType(GetType(QueryOperand))> _
    <ServiceKnownType(GetType(QuerySubQueryContainer))> _
    <ServiceKnownType(GetType(ConstantValue))> _
    Function ModifyDataLegacy(ByVal ParamArray dmlStatements() As ModificationStatement) As ModificationResult

    ''' <summary>
    ''' A ServiceKnownType on an operation applies only to that operation, which is why each
    ''' operation repeats the whole list. Here the SQL goes in as a String and the affected-row
    ''' result comes back as an Integer.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(InsertStatement))> _
    <ServiceKnownType(GetType(DeleteStatement))> _
    <ServiceKnownType(GetType(UpdateStatement))> _
    <ServiceKnownType(GetType(ContainsOperator))> _
    <ServiceKnownType(GetType(BetweenOperator))> _
    <ServiceKnownType(GetType(BinaryOperator))> _
    <ServiceKnownType(GetType(UnaryOperator))> _
    <ServiceKnownType(GetType(InOperator))> _
    <ServiceKnownType(GetType(GroupOperator))> _
    <ServiceKnownType(GetType(OperandValue))> _
    <ServiceKnownType(GetType(ParameterValue))> _
    <ServiceKnownType(GetType(OperandProperty))> _
    <ServiceKnownType(GetType(AggregateOperand))> _
    <ServiceKnownType(GetType(FunctionOperator))> _
    <ServiceKnownType(GetType(NotOperator))> _
    <ServiceKnownType(GetType(NullOperator))> _
    <ServiceKnownType(GetType(QueryOperand))> _
    <ServiceKnownType(GetType(QuerySubQueryContainer))> _
    <ServiceKnownType(GetType(ConstantValue))> _
    Function ExecuteNonQuery(ByVal sql As String) As Integer

    <OperationContract()> _
    <ServiceKnownType(GetType(InsertStatement))> _
    <ServiceKnownType(GetType(DeleteStatement))> _
    <ServiceKnownType(GetType(UpdateStatement))> _
    <ServiceKnownType(GetType(ContainsOperator))> _
    <ServiceKnownType(GetType(BetweenOperator))> _
    <ServiceKnownType(GetType(BinaryOperator))> _
    <ServiceKnownType(GetType(UnaryOperator))> _
    <ServiceKnownType(GetType(InOperator))> _
    <ServiceKnownType(GetType(GroupOperator))> _
    <ServiceKnownType(GetType(OperandValue))> _
    <ServiceKnownType(GetType(ParameterValue))> _
    <ServiceKnownType(GetType(OperandProperty))> _
    <ServiceKnownType(GetType(AggregateOperand))> _
    <ServiceKnownType(GetType(FunctionOperator))> _
    <ServiceKnownType(GetType(NotOperator))> _
    <ServiceKnownType(GetType(NullOperator))> _
    <ServiceKnownType(GetType(QueryOperand))> _
    <ServiceKnownType(GetType(QuerySubQueryContainer))> _
    <ServiceKnownType(GetType(ConstantValue))> _
    Function ExecuteQuery(ByVal sql As String) As SelectedData

    ''' <summary>
    ''' The return type is Object, so the runtime type of the returned value must be one the
    ''' serializer can handle.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(InsertStatement))> _
    <ServiceKnownType(GetType(DeleteStatement))> _
    <ServiceKnownType(GetType(UpdateStatement))> _
    <ServiceKnownType(GetType(ContainsOperator))> _
    <ServiceKnownType(GetType(BetweenOperator))> _
    <ServiceKnownType(GetType(BinaryOperator))> _
    <ServiceKnownType(GetType(UnaryOperator))> _
    <ServiceKnownType(GetType(InOperator))> _
    <ServiceKnownType(GetType(GroupOperator))> _
    <ServiceKnownType(GetType(OperandValue))> _
    <ServiceKnownType(GetType(ParameterValue))> _
    <ServiceKnownType(GetType(OperandProperty))> _
    <ServiceKnownType(GetType(AggregateOperand))> _
    <ServiceKnownType(GetType(FunctionOperator))> _
    <ServiceKnownType(GetType(NotOperator))> _
    <ServiceKnownType(GetType(NullOperator))> _
    <ServiceKnownType(GetType(QueryOperand))> _
    <ServiceKnownType(GetType(QuerySubQueryContainer))> _
    <ServiceKnownType(GetType(ConstantValue))> _
    Function ExecuteScalar(ByVal sql As String) As Object

    ''' <summary>
    ''' Unlike the modification lists, this one leaves out Insert, Delete and UpdateStatement. It
    ''' adds the select statement and result types, including the Expand-prefixed classes used by
    ''' the parameter and return type.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(ContainsOperator))> _
    <ServiceKnownType(GetType(BetweenOperator))> _
    <ServiceKnownType(GetType(BinaryOperator))> _
    <ServiceKnownType(GetType(UnaryOperator))> _
    <ServiceKnownType(GetType(InOperator))> _
    <ServiceKnownType(GetType(GroupOperator))> _
    <ServiceKnownType(GetType(OperandValue))> _
    <ServiceKnownType(GetType(ParameterValue))> _
    <ServiceKnownType(GetType(OperandProperty))> _
    <ServiceKnownType(GetType(AggregateOperand))> _
    <ServiceKnownType(GetType(FunctionOperator))> _
    <ServiceKnownType(GetType(NotOperator))> _
    <ServiceKnownType(GetType(NullOperator))> _
    <ServiceKnownType(GetType(QueryOperand))> _
    <ServiceKnownType(GetType(QuerySubQueryContainer))> _
    <ServiceKnownType(GetType(ConstantValue))> _
    <ServiceKnownType(GetType(ExpandSelectedData))> _
    <ServiceKnownType(GetType(ExpandSelectStatementResult))> _
    <ServiceKnownType(GetType(ExpandSelectStatement))> _
    <ServiceKnownType(GetType(SelectStatement))> _
    <ServiceKnownType(GetType(SelectStatementResult))> _
    <ServiceKnownType(GetType(SelectStatementResultRow))> _
    Function SelectDataLegacy(ByVal ParamArray selects() As ExpandSelectStatement) As ExpandSelectedData

    ''' <summary>
    ''' The declared return type ExpandSelectedDataV3 is known implicitly, so only
    ''' ExpandSelectStatementV3 and the base select types are listed. The legacy Expand classes are
    ''' not listed.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(ContainsOperator))> _
    <ServiceKnownType(GetType(BetweenOperator))> _
    <ServiceKnownType(GetType(BinaryOperator))> _
    <ServiceKnownType(GetType(UnaryOperator))> _
    <ServiceKnownType(GetType(InOperator))> _
    <ServiceKnownType(GetType(GroupOperator))> _
    <ServiceKnownType(GetType(OperandValue))> _
    <ServiceKnownType(GetType(ParameterValue))> _
    <ServiceKnownType(GetType(OperandProperty))> _
    <ServiceKnownType(GetType(AggregateOperand))> _
    <ServiceKnownType(GetType(FunctionOperator))> _
    <ServiceKnownType(GetType(NotOperator))> _
    <ServiceKnownType(GetType(NullOperator))> _
    <ServiceKnownType(GetType(QueryOperand))> _
    <ServiceKnownType(GetType(QuerySubQueryContainer))> _
    <ServiceKnownType(GetType(ConstantValue))> _
    <ServiceKnownType(GetType(ExpandSelectStatementV3))> _
    <ServiceKnownType(GetType(SelectStatement))> _
    <ServiceKnownType(GetType(SelectStatementResult))> _
    <ServiceKnownType(GetType(SelectStatementResultRow))> _
    Function SelectDataV3(ByVal ParamArray selects() As ExpandSelectStatementV3) As ExpandSelectedDataV3

    ''' <summary>
    ''' ModifyData and SelectData carry statements and results as byte arrays, so they need no known
    ''' types. Both ends must agree on how the bytes are encoded, and the Compress flag is sent with
    ''' each call.
    ''' </summary>
    <OperationContract()> _
    Function ModifyData(ByVal Compress As Boolean, ByVal dmlStatements As Byte()) As Byte()

    <OperationContract()> _
    Function SelectData(ByVal Compress As Boolean, ByVal selects As Byte()) As Byte()

    ''' <summary>
    ''' DBColumn, DBIndex and DBPrimaryKey are listed so the objects held inside each DBTable can be
    ''' deserialized.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(DBColumn))> _
    <ServiceKnownType(GetType(DBIndex))> _
    <ServiceKnownType(GetType(DBPrimaryKey))> _
    Function UpdateSchema(ByVal dontCreateIfFirstTableNotExist As Boolean, ByVal ParamArray tables() As DBTable) As UpdateSchemaResult

    <OperationContract()> _
    Sub ProcessTelstraInvoiceImport(ByVal invoiceId As Integer)
End Interface

''' <summary>
''' DataContractSerializer writes these enums by member name. Renaming a member breaks existing
''' clients, and an older client cannot read a member it does not know. Values run from 0 in
''' declaration order, for example Registered = 4, so reordering changes any stored numbers.
''' </summary>
Public Enum RegisterClientResultEnum
    DataMissing

    LoginFailure

    SettingsMissing

    SystemUserMissing

    Registered

    Authorised

    Denied
End Enum

''' <summary>
''' NotRegistered is 0, the default of an unset value; Registered, Authorised and Banned are 1, 2
''' and 3.
''' </summary>
Public Enum SiteClientStatusEnum
    NotRegistered
    Registered
    Authorised
    Banned
End Enum

''' <summary>
''' Four failure members come before Success, which is therefore 4; the brackets only escape the
''' identifier.
''' </summary>
Public Enum ResetPasswordResultEnum
    FailedTokenInvalid
    FailedTokenExpired
    FailedInvalidUser
    FailedPasswordInvalid
    [Success]
End Enum

''' <summary>
''' The two success members are 0 and 1 and the four failures follow, so a test such as value &lt; 2
''' depends on this order.
''' </summary>
Public Enum SendUserAuthTokenResultEnum
    SuccessViaSMS
    SuccessViaEmail

    FailedNoContact
    FailedTechnical
    FailedNoMobileEmailNotSupported
    FailedUsernameInvalid
End Enum

End Namespace
