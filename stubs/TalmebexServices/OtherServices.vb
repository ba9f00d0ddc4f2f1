' Stand-in for the central TALMEBEX services: the security, clinic, operation, scheduler, error
' logging, EBT host and system administration proxies. What each receives is kept in the server
' folder under Received\service\kind (see ServerFolder.vb).
Imports TALMEBEX.ServicesStandIn
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.Operations.BusinessObjects
Imports TALMEBEX.Services.Scheduler.BusinessObjects
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects

Namespace TALMEBEX.SecurityProxyService.Services

    ''' <summary>
    ''' Sessions.txt: one session a line, its ID and status (A active, I inactive).
    ''' </summary>
    Public Class SecurityProxyService

        Public Function IsSessionExist(ByVal sessionId As Guid) As Boolean
            Return Records("Sessions.txt").Any(Function(r) New Guid(r(0)) = sessionId AndAlso r(1) = "A")
        End Function

        Public Sub DeactivateSession(ByVal sessionId As Guid)
            SyncLock Lock
                Dim sessions As List(Of String()) = Records("Sessions.txt")
                For Each session As String() In sessions.Where(Function(r) New Guid(r(0)) = sessionId)
                    session(1) = "I"
                Next
                WriteRecords("Sessions.txt", sessions)
            End SyncLock
        End Sub

    End Class

End Namespace

Namespace ClinicProxyService

    Public Class ClinicProxyService

        Public Function SaveBenefitFamily(ByVal entity As BenefitFamilyDatasetEntity, ByVal isEBTState As Boolean, ByVal isConnected As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity
            Return Saved("BenefitFamily", entity)
        End Function

        Public Function RetrieveParticipants(ByVal entity As BenefitFamilyDatasetEntity, ByVal ffMemberIds As Integer(), ByVal stfpId As Guid, ByVal isEBTState As Boolean, ByVal isConnected As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity
            Return Saved("RetrieveParticipants", entity)
        End Function

        Public Sub SaveCertificationSnapshot(ByVal entity As CertificationSnapshotDataSetEntity)
            Saved("CertificationSnapshot", entity)
        End Sub

        Public Sub SaveEBTCard(ByVal entity As EBTCardDataSetEntity)
            Saved("EBTCard", entity)
        End Sub

        Friend Shared Function Saved(Of T As DataSetEntityBase)(ByVal kind As String, ByVal entity As T) As T
            Store("ClinicService", kind, entity.SessionID, entity)
            If entity.ServiceMessages Is Nothing Then entity.ServiceMessages = New String() {}
            Return entity
        End Function

    End Class

End Namespace

Namespace OperationProxyService.Services

    Public Class OperationProxyService

        Public Sub SaveNonSerializedInventory(ByVal entity As NonSerializedInventoryDatasetEntity)
            Store("OperationService", "NonSerializedInventory", entity.SessionID, entity)
        End Sub

        Public Sub SaveSerializedInventory(ByVal entity As SerializedInventoryDatasetEntity)
            Store("OperationService", "SerializedInventory", entity.SessionID, entity)
        End Sub

        Public Sub SaveOutreachLog(ByVal entity As OutreachLogDatasetEntity)
            Store("OperationService", "OutreachLog", entity.SessionID, entity)
        End Sub

        Public Sub SaveStaff(ByVal entity As StaffDatasetEntity)
            Store("OperationService", "Staff", entity.SessionID, entity)
        End Sub

        Public Sub SaveTimeStudyStaff(ByVal entity As TimeStudyStaffDatasetEntity)
            Store("OperationService", "TimeStudyStaff", entity.SessionID, entity)
        End Sub

    End Class

End Namespace

Namespace SchedulerProxyService.Services

    Public Class SchedulerProxyService

        Public Function SaveSchedulerByClinicIDAndDateRange(ByVal clinicId As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal entity As SchedulerDataSetEntity) As SchedulerDataSetEntity
            Return Saved("SchedulerByDateRange", entity)
        End Function

        Public Function SaveSchedulerByClinicID(ByVal clinicId As Integer, ByVal entity As SchedulerDataSetEntity) As SchedulerDataSetEntity
            Return Saved("SchedulerByClinic", entity)
        End Function

        Private Shared Function Saved(ByVal kind As String, ByVal entity As SchedulerDataSetEntity) As SchedulerDataSetEntity
            Store("SchedulerService", kind, entity.SessionID, entity)
            If entity.ServiceMessages Is Nothing Then entity.ServiceMessages = New String() {}
            Return entity
        End Function

    End Class

End Namespace

Namespace ErrorLoggingProxyService

    Public Class ErrorLoggingProxyService

        Public Sub SaveException(ByVal entity As TALMEBEX.Services.ErrorLogging.BusinessObjects.ErrorLogDataSetEntity)
            Store("ErrorLoggingService", "Exception", entity.SessionID, entity)
        End Sub

    End Class

End Namespace

Namespace XeroxEBTHostProxyService

    Public Class XeroxEBTHostProxyService

        Public Sub CreateEBA(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As TALMEBEX.Services.XeroxEBTHost.BusinessObjects.EBAEntity)
            Store("XeroxEBTHost", "CreateEBA", sessionId, entity)
        End Sub

        Public Sub UpdateEBA(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As TALMEBEX.Services.XeroxEBTHost.BusinessObjects.EBAEntity)
            Store("XeroxEBTHost", "UpdateEBA", sessionId, entity)
        End Sub

        Public Sub AddCardHolder(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As TALMEBEX.Services.XeroxEBTHost.BusinessObjects.CardHolderAddEntity)
            Store("XeroxEBTHost", "AddCardHolder", sessionId, entity)
        End Sub

        Public Sub UpdateCardHolder(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As TALMEBEX.Services.XeroxEBTHost.BusinessObjects.CardHolderUpdateEntity)
            Store("XeroxEBTHost", "UpdateCardHolder", sessionId, entity)
        End Sub

        Public Sub AdjustBenefits(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As TALMEBEX.Services.XeroxEBTHost.BusinessObjects.BenefitEntity)
            Store("XeroxEBTHost", "AdjustBenefits", sessionId, entity)
        End Sub

    End Class

End Namespace

Namespace CDPEBTHostProxyService

    ''' <summary>
    ''' The CDP host takes the compressed entity as the laptop stored it.
    ''' </summary>
    Public Class CDPEBTHostProxyService

        Public Sub AddEBA(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As Byte())
            Store("CDPEBTHost", "AddEBA", sessionId, entity)
        End Sub

        Public Sub UpdateEBA(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As Byte())
            Store("CDPEBTHost", "UpdateEBA", sessionId, entity)
        End Sub

        Public Sub AddCardholderCard(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As Byte())
            Store("CDPEBTHost", "AddCardHolder", sessionId, entity)
        End Sub

        Public Sub UpdateCardholderCard(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As Byte())
            Store("CDPEBTHost", "UpdateCardHolder", sessionId, entity)
        End Sub

        Public Sub AdjustBenefits(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As Byte())
            Store("CDPEBTHost", "AdjustBenefits", sessionId, entity)
        End Sub

        Public Sub AddUpdatePIN(ByVal sessionId As Guid, ByVal source As Integer, ByVal entity As Byte())
            Store("CDPEBTHost", "AddUpdatePIN", sessionId, entity)
        End Sub

    End Class

End Namespace

Namespace SystemAdminProxyService

    Public Class SystemAdminProxyService

        ''' <summary>
        ''' Archives the delta under DiffgramArchive, with its processed date when it has one.
        ''' </summary>
        Public Sub SaveDisconnectedDiffgram(ByVal diffgram As SALaptopDiffgram)
            Store("SystemAdminService", "DiffgramArchive", Guid.Empty, diffgram)
        End Sub

    End Class

End Namespace
