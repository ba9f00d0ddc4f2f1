' Stand-in for the central TALMEBEX services: the business objects that the sync client sends and
' receives. Each carries only the members that the client uses; all are serialisable so that they
' travel in the compressed payload format.

Namespace TALMEBEX.Services.Synchronization.BusinessObjects

    <Serializable()>
    Public Class LaptopData
        Public Property StatusCode As Byte
        Public Property LaptopID As Guid
    End Class

    <Serializable()>
    Public Class DataInformation
        Public Property TotalChunks As Integer
        Public Property Data As Byte()
        Public Property CallID As Guid
    End Class

End Namespace

Namespace TALMEBEX.SyncProxyService.Services

    Public Enum LaptopDataStatusCode As Byte
        LaptopValid = 0
        InvalidActivationCode = 1
        MissingNDTAuthorizationKey = 2
        UnknownNDTServer = 3
        ValidationFailed = 4
    End Enum

End Namespace

Namespace TALMEBEX.Services.Base.BusinessObjects

    ''' <summary>
    ''' What every uploaded data set entity carries: the session it is saved under, whether it was
    ''' made offline, and the messages the service returns with it.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class DataSetEntityBase
        Public Property SessionID As Guid
        Public Property Disconnected As Boolean
        Public Property ServiceMessages As String()
    End Class

End Namespace

Namespace TALMEBEX.Services.ClinicServices.BusinessObjects

    <Serializable()>
    Public Class BenefitFamilyDatasetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
        Public Property FFMemberIds As Integer()
        Public Property StfpId As Guid
    End Class

    <Serializable()>
    Public Class CertificationSnapshotDataSetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
    End Class

    <Serializable()>
    Public Class EBTCardDataSetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
    End Class

End Namespace

Namespace TALMEBEX.Services.Operations.BusinessObjects

    <Serializable()>
    Public Class NonSerializedInventoryDatasetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
    End Class

    <Serializable()>
    Public Class SerializedInventoryDatasetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
    End Class

    <Serializable()>
    Public Class OutreachLogDatasetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
    End Class

    <Serializable()>
    Public Class StaffDatasetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
    End Class

    <Serializable()>
    Public Class TimeStudyStaffDatasetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
    End Class

End Namespace

Namespace TALMEBEX.Services.Scheduler.BusinessObjects

    <Serializable()>
    Public Class SchedulerDataSetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
        Public Property ClinicId As Integer
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property FromDelta As Boolean
    End Class

End Namespace

Namespace TALMEBEX.Services.ErrorLogging.BusinessObjects

    <Serializable()>
    Public Class ErrorLogDataSetEntity
        Inherits Base.BusinessObjects.DataSetEntityBase
    End Class

End Namespace

Namespace TALMEBEX.Services.XeroxEBTHost.BusinessObjects

    <Serializable()> Public Class EBAEntity
    End Class

    <Serializable()> Public Class CardHolderAddEntity
    End Class

    <Serializable()> Public Class CardHolderUpdateEntity
    End Class

    <Serializable()> Public Class BenefitEntity
    End Class

End Namespace

Namespace TALMEBEX.Services.CDPEBTHost.BusinessObjects

    <Serializable()> Public Class EBAEntity
    End Class

    <Serializable()> Public Class CardHolderAddEntity
    End Class

    <Serializable()> Public Class CardholderUpdateEntity
    End Class

    <Serializable()> Public Class BenefitEntity
    End Class

    <Serializable()> Public Class AddUpdatePINEntity
    End Class

End Namespace

Namespace TALMEBEX.Services.SystemAdministration.BusinessObjects

    <Serializable()>
    Public Class SALaptopDiffgram
        Public Property ID As Guid
        Public Property DatasetNm As String
        Public Property DatasetVersion As String
        Public Property Diffgram As Byte()
        Public Property InsertDt As Date
        Public Property UpdateDt As Date
        Public Property ProcessedDt As Date?
        Public Property LaptopMachNm As String
        Public Property FFIDGrouping As Integer?
        Public Property LS_ID As Guid
        Public Property isNew As Boolean
    End Class

End Namespace
