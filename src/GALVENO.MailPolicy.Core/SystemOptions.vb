' Defines the settings groups: system, disclaimer, Exchange, Active Directory, licensing and
' reporting. Each is a plain property bag marked for both binary and data-contract serialization.
' Property initializers give defaults only when the object is built by its constructor. A
' data-contract read skips constructors, so a member missing from the input stays Nothing, zero or
' False.
Imports System.Runtime.Serialization

<Serializable()> _
<DataContract()> _
Public Class SystemOptions
  <DataMember()> _
  Public Property Processes() As Integer
End Class

<Serializable()> _
<DataContract()> _
Public Class DisclaimerOptions
  <DataMember()> _
  Public Property Path() As String
End Class

<Serializable()> _
<DataContract()> _
Public Class ExchangeOptions
  <DataMember()> _
  Public Property AutoDiscoverUrl() As String = String.Empty
End Class

<Serializable()> _
<DataContract()> _
Public Class ActiveDirectoryOptions
  ''' <summary>
  ''' Has no initializer, unlike the string members below, so it is Nothing until assigned.
  ''' </summary>
  <DataMember()> _
  Public Property InternalEmails() As List(Of String)
  <DataMember()> _
  Public Property ADRoots() As List(Of String)

  <DataMember()> _
  Public Property SchemaUser() As String = String.Empty
  <DataMember()> _
  Public Property SchemaUserPassword() As String = String.Empty
  <DataMember()> _
  Public Property SchemaUserDomain() As String = String.Empty
  <DataMember()> _
  Public Property SchemaUserDomainController() As String = String.Empty

  <DataMember()> _
  Public Property MaxDistribGroupMembersCount() As Integer
End Class

<Serializable()> _
<DataContract()> _
Public Class LicensingOptions
  ''' <summary>
  ''' The licensing defaults describe an unlicensed install: quantity 1, the MailPolicy product type
  ''' and a placeholder user name.
  ''' </summary>
  <DataMember()> _
  Public Property LicensedProductType() As ProductType = ProductType.MailPolicy

  <DataMember()> _
  Public Property LicensedSerial() As String = "@@@@@-@@@@@-@@@@@-@@@@@"
  <DataMember()> _
  Public Property LicensedUser() As String = "Trial User"
  <DataMember()> _
  Public Property LicensedQuantity() As Integer = 1
  ''' <summary>
  ''' The XmlElement attribute names and types the element for XmlSerializer. DataMember covers the
  ''' data-contract path.
  ''' </summary>
  <DataMember(), System.Xml.Serialization.XmlElement("LicensedMaintenanceDate", GetType(DateTime))> _
  Public Property LicensedMaintenanceDate() As DateTime = New DateTime(2007, 1, 1)
  <DataMember()> _
  Public Property LicensedMaintenanceDuration() As Integer

  <DataMember()> _
  Public Property IsDemoMode() As Boolean
  <DataMember()> _
  Public Property TrialDaysLeft() As Integer
  <DataMember()> _
  Public Property IsTrialVersion() As Boolean

  <DataMember()> _
  Public Property IsSupportExpired() As Boolean

  <DataMember()> _
  Public Property MaxVersionToSupport() As String
  <DataMember()> _
  Public Property ValidToDate() As DateTime
End Class

#Region " Reporting "

<Serializable(), DataContract()> _
Public Class ReportingOptions
  <DataMember()> _
  Public Property ErrorReportEmail() As String = String.Empty
  <DataMember()> _
  Public Property ReportsAttachOriginal As Boolean = False
  <DataMember()> _
  Public Property SendReports() As Boolean = False

  <DataMember()> _
  Public Property ReportFromEmail() As String = "NOREPLY@mailvendor.example"
  <DataMember()> _
  Public Property ReportEmail() As String = String.Empty
  <DataMember()> _
  Public Property ReportPerMessage() As Integer = 0

  ''' <summary>
  ''' Starts as an empty list rather than Nothing. It is paired with ReportOnlySendersEnabled, which
  ''' defaults to False.
  ''' </summary>
  <DataMember()> _
  Public Property ReportOnlySenders() As List(Of String) = New List(Of String)
  <DataMember()> _
  Public Property ReportOnlySendersEnabled() As Boolean = False
End Class

#End Region
