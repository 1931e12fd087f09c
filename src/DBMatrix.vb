' Declares plain data-holder classes with no methods, grouped by region. Each "Info" class, and
' UserProfileDetails, pairs a Success flag and a ReturnMessage with one or more lists of row
' objects. Nothing here shares state or needs a call order; instances are only filled and read.
' Every row value is a String, including dates, counts and flags, so parsing is left to whoever
' fills or reads them. Some list properties start as empty lists and others start as Nothing.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports CYLAZA_FX40.SQLDataLayer.clsSQLDataLayer

#Region "Appointment History"

Public Class AppointmentHistoryInfo
    Public Property Success As Boolean
    Public Property ReturnMessage As String

    ''' <summary>
    ''' This property has no initializer, so it stays Nothing until assigned, and looping over it
    ''' unassigned throws a NullReferenceException.
    ''' </summary>
    Public Property AppHistoryList As List(Of AppointmentHistoryDetails)
End Class

Public Class AppointmentHistoryDetails
    Public Property AppSlNo As String
    Public Property AppDate As String
    Public Property AppTime As String
    Public Property AppToken As String
    Public Property AppSession As String
    Public Property Doctor As String
    Public Property PaientId As String
    Public Property Patient As String
    Public Property Status As String
End Class

#End Region

#Region "User Profile"
''' <summary>
''' Holds single profile values beside two lists; MemberInfoList and InsuranceList also start as
''' Nothing rather than empty.
''' </summary>
Public Class UserProfileDetails
    Public Property Success As Boolean
    Public Property ReturnMessage As String
    Public Property PatientName As String
    Public Property DisplayName As String
    Public Property PatientMobile As String
    Public Property PatientEmail As String
    Public Property RegDate As String
    Public Property RegMode As String
    Public Property PatientNo As String
    Public Property Doctor As String
    Public Property FamilyName As String
    Public Property CivilCardNo As String
    Public Property MemberInfoList As List(Of MemberInfoDetails)
    Public Property InsuranceList As List(Of InsuranceDetails)

End Class
''' <summary>
''' Row type for UserProfileDetails.InsuranceList; it repeats the policy fields of PolicyMaster next
''' to the insurer code and name.
''' </summary>
Public Class InsuranceDetails
    Public Property SlNo As String
    Public Property InsuranceCode As String
    Public Property InsuranceName As String
    Public Property PolicyCode As String
    Public Property PolicyName As String
    Public Property PolicyOP As String
    Public Property PolicyIP As String
End Class

Public Class MemberInfoDetails
    Public Property Slno As String
    Public Property MemberSlno As String
    Public Property PatientNo As String
    Public Property SalutaionCode As String
    Public Property Salutation As String
    Public Property Name As String
    Public Property Address As String
    Public Property Mobile As String
    Public Property Email As String
    Public Property Gender As String
    Public Property DOB As String
    Public Property Relationship As String
    Public Property Active As String
End Class
#End Region

#Region "Consultation"
Public Class ConsultationInfo
    Public Property Success As Boolean

    Public Property ReturnMessage As String
    ''' <summary>
    ''' An auto-implemented property declared As New starts as an empty list, so rows can be added
    ''' or looped over without a Nothing check.
    ''' </summary>
    Public Property ConsultationList As New List(Of ConsultationList)
End Class

Public Class ConsultationList

    Public Property PatientNo As String
    Public Property PatientName As String
    Public Property VisitNo As String
    Public Property VisitDate As String
    Public Property Doctor As String


    Public Property Treatmentpath As String

End Class

#End Region

#Region "Radiology"
Public Class RadiologyInfo
    Public Property Success As Boolean

    Public Property ReturnMessage As String
    ''' <summary>
    ''' This list also starts empty; within this class, the type argument RadiologyBillList names
    ''' the row class, not this property.
    ''' </summary>
    Public Property RadiologyBillList As New List(Of RadiologyBillList)
End Class
Public Class RadiologyBillList
    Public Property BillNo As String
    Public Property BillDate As String
    Public Property PatientNo As String
    Public Property PatientName As String
    Public Property ResultPath As String
End Class
#End Region

#Region "Immunization"
Public Class ImmunizationInfo
    Public Property Success As Boolean
    Public Property ReturnMessage As String
    Public Property ImmunizationList As New List(Of ImmunizationList)
End Class
''' <summary>
''' DaysNo, Enddays and SortOrder are strings, so comparing them as text orders "10" before "9"
''' unless they are converted to numbers first.
''' </summary>
Public Class ImmunizationList
    Public Property Age As String
    Public Property Vaccination As String
    Public Property DaysNo As String
    Public Property ImmSlno As String
    Public Property Group As String
    Public Property VaccType As String
    Public Property SortOrder As String
    Public Property Enddays As String

    ''' <summary>
    ''' Given and due dates are strings too, and their format is whatever the filler supplies.
    ''' </summary>
    Public Property GivenDate As String
    Public Property GivenRemarks As String
    Public Property NurseRemarks As String
    Public Property DueDate As String
    Public Property EndDueDate As String

End Class
#End Region

#Region "Insurance"
Public Class InsuranceInfo
    Public Property Success As Boolean
    Public Property ReturnMessage As String
    ''' <summary>
    ''' Starts as Nothing, unlike the Consultation, Radiology and Immunization lists.
    ''' </summary>
    Public Property InsuranceList As List(Of InsuranceMaster)
End Class
Public Class InsuranceMaster
    Public Property InsuranceCode As String
    Public Property InsuranceName As String
End Class
Public Class PolicyInfo
    Public Property Success As Boolean
    Public Property ReturnMessage As String
    ''' <summary>
    ''' Starts as Nothing as well; each PolicyMaster row carries both IP and OP values as strings.
    ''' </summary>
    Public Property PolicyList As List(Of PolicyMaster)
End Class
Public Class PolicyMaster
    Public Property PolicyCode As String
    Public Property PolicyName As String
    Public Property PolicyIP As String
    Public Property PolicyOP As String
End Class


#End Region
