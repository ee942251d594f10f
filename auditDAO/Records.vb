Imports auditDAO.Attributes

Namespace Records

    ''' <summary>
    ''' Basis aller Datensätze: Schlüssel ID
    ''' </summary>
    Public MustInherit Class Record
        ''' <summary>
        ''' Every record type inherits this key; the code shown sets it with Guid.NewGuid before
        ''' each insert and matches on it to update a single row.
        ''' </summary>
        <KeyColumn, Column> Public ID As Guid
    End Class

    <Table("SystemInfos")>
    Public Class SystemInfo
        Inherits Record
        ''' <summary>
        ''' Holds "Database" or "Service"; lookups filter on Kind and take the first row, so one row
        ''' per Kind is assumed.
        ''' </summary>
        <Column> Public Kind As String
        <Column> Public Version As String
        <Column> Public ChangedAt As DateTime
    End Class

    ''' <summary>
    ''' Each type listed here carries a DependentParent field naming User, and each DependentParent
    ''' naming User is listed here; a new link type needs both sides.
    ''' </summary>
    <Table("Users"), DependentChilds(GetType(UsergroupUser), GetType(UserAbsence), GetType(VendortemplateUser), GetType(AssessmentUser), GetType(TimeEntry))>
    Public Class User
        Inherits Record
        <Column> Public WinLogin As String
        <Column> Public Name As String
        ''' <summary>
        ''' Read-only for record updates, so ProcessCustomerUsers changes it through a Query with
        ''' SetValues instead of UpdateObjects on the record.
        ''' </summary>
        <ReadOnlyCA(True), Column> Public Roles As String
        <Column> Public Active As Boolean
        <Column> Public Passwort As String
    End Class

    <Table("Usergroups"), DependentChilds(GetType(UsergroupUser), GetType(AssessmentUser))>
    Public Class Usergroup
        Inherits Record
        <Column> Public Name As String
    End Class

    <Table("UsergroupUsers")>
    Public Class UsergroupUser
        Inherits Record
        <DependentParent(GetType(Usergroup)), Column> Public UsergroupID As Guid
        <DependentParent(GetType(User)), Column> Public UserID As Guid
    End Class

    <Table("UserAbsences")>
    Public Class UserAbsence
        Inherits Record
        <DependentParent(GetType(User)), Column> Public UserID As Guid
        <DependentParent(GetType(AbsenceReason)), Column> Public AbsenceReasonID As Guid
        <Column> Public DateFrom As DateTime
        <Column> Public DateTo As DateTime
    End Class

    <Table("AbsenceReasons"), DependentChilds(GetType(UserAbsence))>
    Public Class AbsenceReason
        Inherits Record
        <Column> Public Name As String
    End Class

    <Table("Vendortemplates"), DependentChilds(GetType(VendortemplateUser))>
    Public Class Vendortemplate
        Inherits Record
        <Column> Public Name As String
    End Class

    <Table("VendortemplateUsers")>
    Public Class VendortemplateUser
        Inherits Record
        <DependentParent(GetType(Vendortemplate)), Column> Public VendortemplateID As Guid
        <DependentParent(GetType(User)), Column> Public UserID As Guid
    End Class

    <Table("Templates")>
    Public Class Template
        Inherits Record
        <Column> Public Name As String
        <Column> Public Version As String
        <Column> Public InstalledAt As DateTime
    End Class

    <Table("Assessments"), DependentChilds(GetType(AssessmentUser), GetType(TimeEntry))>
    Public Class Assessment
        Inherits Record
        ''' <summary>
        ''' Values of Status; PRG17_UpdateAssessmentStatuus sets STATUS_ARCHIVED on every assessment
        ''' that has an Archives row.
        ''' </summary>
        Public Const STATUS_OPEN As Integer = 0
        Public Const STATUS_CLOSED As Integer = 1
        Public Const STATUS_ARCHIVED As Integer = 2
        <Column> Public Name As String
        <Column> Public TemplateID As Guid
        ''' <summary>
        ''' Guid.Empty means no subject yet; DB144_UpdateAssessmentSubjects gives each such
        ''' assessment a new Subject of the same name.
        ''' </summary>
        <Column> Public SubjectID As Guid
        <Column> Public Status As Integer
        <Column> Public StatisticTotal As Integer
        <Column> Public StatisticDone As Integer
        <Column> Public CreatedAt As DateTime
    End Class

    <Table("AssessmentUsers")>
    Public Class AssessmentUser
        Inherits Record
        <DependentParent(GetType(Assessment)), Column> Public AssessmentID As Guid
        <DependentParent(GetType(User)), Column> Public UserID As Guid
        ''' <summary>
        ''' ProcessAssessmentCustomerUsers skips any link whose UserID is Guid.Empty and never reads
        ''' this field.
        ''' </summary>
        <DependentParent(GetType(Usergroup)), Column> Public UsergroupID As Guid
        <Column> Public StatisticTotal As Integer
        <Column> Public StatisticDone As Integer
    End Class

    <Table("Subjects")>
    Public Class Subject
        Inherits Record
        <Column> Public Name As String
        <Column> Public Description As String
    End Class

    <Table("Appointments")>
    Public Class Appointment
        Inherits Record
        <Column> Public Title As String
        <Column> Public StartAt As DateTime
        <Column> Public EndAt As DateTime
        <Column> Public AppointmentLabelID As Guid
        <Column> Public UserID As Guid
    End Class

    <Table("AppointmentLabels")>
    Public Class AppointmentLabel
        Inherits Record
        <Column> Public Name As String
        <Column> Public Color As Integer
    End Class

    <Table("TimeEntries")>
    Public Class TimeEntry
        Inherits Record
        <DependentParent(GetType(User)), Column> Public UserID As Guid
        <DependentParent(GetType(Assessment)), Column> Public AssessmentID As Guid
        <Column> Public EntryDate As DateTime
        <Column> Public Duration As Double
        <Column> Public Remark As String
    End Class

    <Table("Datasets")>
    Public Class Dataset
        Inherits Record
        ''' <summary>
        ''' Names the assessment or template the set came from, Guid.Empty for none;
        ''' PRG19_UpdateDatasetsParentId clears any value that names neither.
        ''' </summary>
        <Column> Public ParentId As Guid
        <Column> Public SetKind As String
        <Column> Public Name As String
        ''' <summary>
        ''' For SetKind "ValueSet" this is the ID as text, the file name under actionsets;
        ''' PRG17_UpdateValueDatasetFilenames renames older files to it.
        ''' </summary>
        <Column> Public Filename As String
        <Column> Public ChangedAt As DateTime
    End Class

    <Table("Archives")>
    Public Class Archive
        Inherits Record
        ''' <summary>
        ''' No DependentParent here, and Archive is not among Assessment's DependentChilds;
        ''' PRG17_RestoreArchivedAssessments rebuilds an assessment from an Archive row whose
        ''' Assessments row is gone, if ArchivesDir holds its AssessmentID plus ".zip".
        ''' </summary>
        <Column> Public AssessmentID As Guid
        <Column> Public Name As String
        <Column> Public Filename As String
        <Column> Public ArchivedAt As DateTime
    End Class

    <Table("ExternalReferences")>
    Public Class ExternalReference
        Inherits Record
        <Column> Public Name As String
        <Column> Public Url As String
        <Encrypted(True), Column> Public AccessKey As String
    End Class

End Namespace
