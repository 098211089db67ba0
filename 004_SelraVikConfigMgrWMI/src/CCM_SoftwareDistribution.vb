''' <summary>
''' Holds one software distribution record as plain auto-implemented properties on top of the
''' members inherited from CCM_Policy, with no behaviour of its own. The properties fall into three
''' prefixed groups, ADV_, PKG_ and PRG_, and nothing here ties one group's values to another's, so
''' any consistency between them has to be kept by the code that fills the object. Each property
''' keeps its type default until it is assigned: Nothing for strings and arrays, False, 0, or
''' DateTime.MinValue.
''' </summary>
Public Class CCM_SoftwareDistribution
    Inherits CCM_Policy

    ''' <summary>
    ''' Each DateTime in the ADV_ group is paired with a Boolean named ...IsGMT. Nothing here sets
    ''' the DateTime's Kind from that flag, so the flag is the only record of how the time should be
    ''' read, and the two must be assigned together.
    ''' </summary>
    Public Property ADV_ActiveTime As DateTime
    Public Property ADV_ActiveTimeIsGMT As Boolean
    Public Property ADV_ADF_Published As Boolean
    Public Property ADV_ADF_RunNotification As Boolean
    Public Property ADV_AdvertisementID As String
    Public Property ADV_ExpirationTime As DateTime
    Public Property ADV_ExpirationTimeIsGMT As Boolean
    Public Property ADV_FirstRunBehavior As String
    Public Property ADV_MandatoryAssignments As Boolean
    Public Property ADV_ProgramWindowIsGMT As Boolean
    ''' <summary>
    ''' One ProgramWindowIsGMT flag covers both the start and the stop time, so both ends of the
    ''' window must use the same time basis.
    ''' </summary>
    Public Property ADV_ProgramWindowStartTime As DateTime
    Public Property ADV_ProgramWindowStopTime As DateTime
    Public Property ADV_RCF_InstallFromCDOptions As String
    Public Property ADV_RCF_InstallFromLocalDPOptions As String
    Public Property ADV_RCF_InstallFromRemoteDPOptions As String
    Public Property ADV_RCF_PostponeToAC As Boolean
    Public Property ADV_RebootLogoffNotification As Boolean
    Public Property ADV_RebootLogoffNotificationCountdownDuration As Int32
    Public Property ADV_RebootLogoffNotificationFinalWindow As Int32
    Public Property ADV_RepeatRunBehavior As String
    Public Property ADV_RetryCount As Int32
    Public Property ADV_RetryInterval As Int32
    Public Property ADV_RunNotificationCountdownDuration As Int32
    Public Property PKG_ContentSize As Int32
    Public Property PKG_Language As String
    Public Property PKG_Manufacturer As String
    Public Property PKG_MIFChecking As Boolean
    Public Property PKG_MifFileName As String
    Public Property PKG_MIFName As String
    Public Property PKG_MIFPublisher As String
    Public Property PKG_MIFVersion As String
    Public Property PKG_Name As String
    Public Property PKG_PackageID As String
    Public Property PKG_PSF_ContainsSourceFiles As Boolean
    Public Property PKG_SourceHash As String
    Public Property PKG_SourceVersion As String
    Public Property PKG_version As String
    ''' <summary>
    ''' PRG_Category and the three return-code properties below are arrays, so an unset one is
    ''' Nothing rather than empty, and callers must check for that before iterating.
    ''' </summary>
    Public Property PRG_Category As String()
    Public Property PRG_CommandLine As String
    Public Property PRG_Comment As String
    Public Property PRG_CustomLogoffReturnCodes As Int32()
    Public Property PRG_CustomRebootReturnCodes As Int32()
    Public Property PRG_CustomSuccessReturnCodes As Int32()
    Public Property PRG_DependentPolicy As Boolean
    Public Property PRG_DependentProgramPackageID As String
    Public Property PRG_DependentProgramProgramID As String
    Public Property PRG_DiskSpaceReq As String
    Public Property PRG_DriveLetter As String
    Public Property PRG_ForceDependencyRun As Boolean
    Public Property PRG_HistoryLocation As String
    Public Property PRG_MaxDuration As Int32
    Public Property PRG_PRF_AfterRunning As String
    Public Property PRG_PRF_Disabled As Boolean
    Public Property PRG_PRF_InstallsApplication As Boolean
    Public Property PRG_PRF_MappedDriveRequired As Boolean
    Public Property PRG_PRF_PersistMappedDrive As Boolean
    Public Property PRG_PRF_RunNotification As Boolean
    Public Property PRG_PRF_RunWithAdminRights As Boolean
    Public Property PRG_PRF_ShowWindow As String
    Public Property PRG_PRF_UserInputRequired As Boolean
    Public Property PRG_PRF_UserLogonRequirement As String
    Public Property PRG_ProgramID As String
    Public Property PRG_ProgramName As String
    Public Property PRG_Requirements As String
    Public Property PRG_ReturnCodesSource As String
    Public Property PRG_WorkingDirectory As String


End Class
