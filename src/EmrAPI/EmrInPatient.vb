' These are plain data classes that define the JSON shapes for an inpatient-facing API. Request
' classes carry a hospital code plus patient filters or paging values. Response classes share one
' envelope: a success flag starting at False, an apiVersion string, a data payload, an errorinfo
' object and, in most of them, a message. Payloads nest wrapper classes that hold the lists, so a
' caller reads, for example, InPatientList.data.inpatientList. No class holds logic, and every
' member is a public auto-property, which Newtonsoft.Json maps by property name under default
' settings.
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CylazaFx40.Mediware.CAS.Business
Imports CylazaFx40.Mediware.CAS.Core
Imports CylazaFx40.Mediware.CAS.Domain
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports CylazaFx40.Mediware.CAS.SqlDataLayer
Imports Cylaza.Sysatro.RestAPI.EmrAPI.RestAPIConstants
Imports Cylaza.Sysatro.RestAPI.CommonAPI

Namespace EmrAPI

    ''' <summary>
    ''' ipno and patientId start as empty strings while the other string members start as Nothing,
    ''' so with default serializer settings a fresh instance writes those two as "" and the rest as
    ''' null.
    ''' </summary>
    Public Class InPatient
        Public Property ipno As String = ""
        Public Property patientId As String = ""
        Public Property patientName As String
        Public Property nursingStation As NursingStation
        Public Property bedNo As String
        Public Property admitDate As String
        Public Property age As String
        Public Property gender As String
        Public Property nationality As String
        Public Property reason As String
        Public Property doctor As Doctor
        Public Property department As Department
        Public Property patientType As PatientType
        Public Property status As String
    End Class

    ''' <summary>
    ''' inpatientList is created with the object, so items can be added right away. The four patient
    ''' counts are held as strings, not numbers.
    ''' </summary>
    Public Class InPatientListWrap
        Public Property inpatientList As New List(Of InPatient)
        Public Property admittedPatients As String
        Public Property transferedPatients As String
        Public Property dischargedPatients As String
        Public Property referencedPatients As String
    End Class

    ''' <summary>
    ''' data and errorinfo are created at construction and success starts False, so an envelope
    ''' returned unfilled reports failure with an empty list rather than null members.
    ''' </summary>
    Public Class InPatientList
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New InPatientListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' code stays 0 and message stays Nothing until assigned.
    ''' </summary>
    Public Class ErrorInfo
        Public Property code As Integer
        Public Property message As String
    End Class

    ''' <summary>
    ''' None of these filters has a default, so any value left out of an incoming body stays
    ''' Nothing.
    ''' </summary>
    Public Class InPatientRequest
        Public Property hospitalCode As String
        Public Property patientId As String
        Public Property ipNo As String
        Public Property doCode As String
    End Class

    Public Class AppMenu
        Public Property menuId As String
        Public Property menuName As String
        Public Property menuOrder As String
        Public Property menuGroupName As String
        Public Property menuGroupOrder As String
    End Class

    ''' <summary>
    ''' Unlike the inpatient and hospital wrappers, appMenu is not created with the object, so code
    ''' must assign a list before adding to it.
    ''' </summary>
    Public Class AppMenuWrap
        Public Property appMenu As List(Of AppMenu)
    End Class

    ''' <summary>
    ''' Newtonsoft builds the object with its defaults and then overwrites only the members present
    ''' in the JSON. A body that sends only hospitalCode therefore arrives with listCount 50 and
    ''' pageIndex 1.
    ''' </summary>
    Public Class AppMenuRequest
        Public Property hospitalCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
    End Class

    Public Class AppMenuResponse
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New AppMenuWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' This combines the patient filters of InPatientRequest with the same paging defaults of 50
    ''' items on page 1.
    ''' </summary>
    Public Class NurseNotesListRequest
        Public Property hospitalCode As String
        Public Property patientId As String
        Public Property ipNo As String
        Public Property doCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
    End Class

    Public Class User
        Public Property userCode As String
        Public Property userName As String
    End Class

    ''' <summary>
    ''' precautionAlert defaults to False when absent. The note text is kept twice, as raw notes and
    ''' as formattedNotes.
    ''' </summary>
    Public Class NurseNote
        Public Property hospitalCode As String
        Public Property ipNo As String
        Public Property patientId As String
        Public Property notesID As String
        Public Property notesDate As String
        Public Property notes As String
        Public Property formattedNotes As String
        Public Property planOfAction As String
        Public Property precautionAlert As Boolean
        Public Property createdUser As User
    End Class

    ''' <summary>
    ''' nurseNotes is Nothing until assigned, as with AppMenuWrap.
    ''' </summary>
    Public Class NurseNotesListWrap
        Public Property nurseNotes As List(Of NurseNote)
    End Class

    ''' <summary>
    ''' This list envelope has no message member, unlike InPatientList.
    ''' </summary>
    Public Class NurseNotesListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New NurseNotesListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' data starts as an empty NurseNote, so its strings read Nothing and precautionAlert reads
    ''' False until filled.
    ''' </summary>
    Public Class NurseNoteResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New NurseNote
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' This pairs a single patient with its menu list, and both stay Nothing until set.
    ''' </summary>
    Public Class InPatientData
        Public Property inpatient As InPatient
        Public Property appMenu As List(Of AppMenu)
    End Class

    Public Class InPatientResponse
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New InPatientData
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' The login envelope creates its UserInfo payload at construction, following the same pattern
    ''' as the other responses.
    ''' </summary>
    Public Class LoginInfo
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property message As String = ""
        Public Property data As New UserInfo
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class Hospital
        Public Property hospitalName As String
        Public Property hospitalCode As String
    End Class

    Public Class HospitalList
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New HospitalListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' hospitalList is created empty, like inpatientList.
    ''' </summary>
    Public Class HospitalListWrap
        Public Property hospitalList As New List(Of Hospital)
    End Class

    ''' <summary>
    ''' It uses the same paging defaults of 50 items on page 1 as the other list requests.
    ''' </summary>
    Public Class NsListRequest
        Public Property hospitalCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
    End Class

    ''' <summary>
    ''' InPatient.nursingStation uses this code and name pair.
    ''' </summary>
    Public Class NursingStation
        Public Property nsName As String
        Public Property nsCode As String
    End Class

    Public Class NsList
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New NsListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' nsList is created empty, so stations can be appended without assigning a list first.
    ''' </summary>
    Public Class NsListWrap
        Public Property nsList As New List(Of NursingStation)
    End Class

    Public Class DepartmentListRequest
        Public Property hospitalCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
    End Class

    ''' <summary>
    ''' InPatient.department uses this pair, whose code member is spelled dpCode.
    ''' </summary>
    Public Class Department
        Public Property depName As String
        Public Property dpCode As String
    End Class

End Namespace
