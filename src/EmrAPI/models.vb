' Defines the request and response shapes exchanged with the EMR API. Requests carry a hospital
' code, paging values and a search term. Each list response wraps its items one level down, so a
' caller reads them as data.departmentList, data.doctorList, data.patientTypeList or
' data.progressNotes. Response envelopes start with success False and create their data and
' errorinfo objects up front, so reading those members on a new instance does not hit Nothing. The
' diet booking types carry one booking header with a list of per-item lines.
Namespace EmrAPI

    ''' <summary>
    ''' Response envelope for departments; success stays False until it is set, so an instance that
    ''' was never filled reads as a failure.
    ''' </summary>
    Public Class DepartmentList
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New DepartmentListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class DepartmentListWrap
        Public Property departmentList As New List(Of Department)
    End Class

    ''' <summary>
    ''' Paging starts at page 1 with 50 items per page; hospitalCode and searchTerm have no
    ''' initializer and stay Nothing unless set.
    ''' </summary>
    Public Class PatientTypeListRequest
        Public Property hospitalCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
    End Class

    Public Class PatientType
        Public Property pttypeName As String
        Public Property ptCode As String
    End Class

    Public Class PatientTypeList
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New PatientTypeListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class PatientTypeListWrap
        Public Property patientTypeList As New List(Of PatientType)
    End Class

    Public Class DoctorListRequest
        Public Property hospitalCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
        ''' <summary>
        ''' Unlike searchTerm, these two filters default to an empty string rather than Nothing.
        ''' </summary>
        Public Property doCode As String = ""
        Public Property departmentCode As String = ""
    End Class

    Public Class Doctor
        Public Property doctorName As String
        Public Property doCode As String
        Public Property qualification As String
    End Class

    Public Class DoctorList
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New DoctorListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class DoctorListWrap
        Public Property doctorList As New List(Of Doctor)
    End Class

    ''' <summary>
    ''' Every string field starts empty, but hospital is Nothing until assigned, so callers must
    ''' check it before reading its members.
    ''' </summary>
    Public Class UserInfo
        Public Property name As String = ""
        Public Property userName As String = ""
        Public Property userType As String = ""
        Public Property userToken As String = ""
        Public Property userId As String = ""
        Public Property email As String = ""
        Public Property mobNo As String = ""
        Public Property defaultDoctorCode As String = ""
        Public Property hospital As Hospital
    End Class


    ''' <summary>
    ''' One diet booking header, with dates held as strings. Fields without an initializer, such as
    ''' hospitalCode, BookedToDate, cancelDate and the stop and end dates, stay Nothing unless set,
    ''' while DietList starts as an empty list.
    ''' </summary>
    Public Class DietBooking
        Public Property hospitalCode As String
        Public Property ipNo As String
        Public Property patientId As String
        Public Property BookedDate As String = ""
        Public Property chkDateDiet As String = ""
        Public Property BookedToDate As String
        Public Property cancelDate As String
        Public Property UserCode As String = ""
        Public Property DietBookSlNo As String = ""
        Public Property OutLetCode As String = ""
        Public Property DietEntryState As String = ""
        Public Property DietType As String = ""
        Public Property DietRemarks As String = ""
        Public Property DietList As New List(Of DietItemList)
        ''' <summary>
        ''' The yes/no flags here are strings that default to N. NeedDisposable and DietChange below
        ''' are Booleans instead, defaulting to True and False.
        ''' </summary>
        Public Property NpoRestart As String = "N"
        Public Property DocodeNp As String = "N"
        Public Property DBC_STOP As String = ""
        Public Property DBC_STOPUSER As String = ""
        Public Property DBD_STOPDATE As String
        Public Property DBN_ORDER As String = ""
        Public Property Dietcodemast As String = ""
        Public Property NeedDisposable As Boolean = True
        Public Property DietChange As Boolean = False
        Public Property DietCanCelDate As String = ""
        Public Property TOTALCALORIE As String = ""
        Public Property AddDietTodaymast As Boolean = False
        Public Property ChangePlan As String = "N"
        Public Property CpCurdate As String
        Public Property Bedcode As String = ""
        Public Property NSUSCODE As String = ""
        Public Property NSEDDATE As String
        Public Property USEREDDATE As String

    End Class
    ''' <summary>
    ''' One line of a booking's DietList; Qty is a string, and Chargeable defaults to True, so an
    ''' item counts as chargeable unless it is cleared.
    ''' </summary>
    Public Class DietItemList
        Public Property DietBookedToPerson As String = ""
        Public Property DietCode As String = ""
        Public Property SupplyTimeCode As String = ""
        Public Property ExtraFoodCode As String = ""
        Public Property Qty As String = ""
        Public Property Chargeable As Boolean = True
        Public Property DietBookOrders As String = ""
        Public Property DgCode As String = ""
        Public Property AddDietToday As Boolean = False
        Public Property ItemRemarks As String = ""
        Public Property ListDbState As String = ""


    End Class
    ''' <summary>
    ''' Unlike the department, patient type and doctor envelopes, this one and
    ''' ProgressNotesListResponse have no message property; data starts as an empty DietBooking.
    ''' </summary>
    Public Class DietBookingResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New DietBooking
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class ProgressNotesListRequest
        Public Property hospitalCode As String
        Public Property patientId As String
        Public Property ipNo As String
        Public Property doCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
        Public Property noteType As String
    End Class

    Public Class ProgressNotesListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New ProgressNotesListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' progressNotes has no initializer, so it is Nothing until filled, unlike the other list wraps
    ''' whose lists start empty.
    ''' </summary>
    Public Class ProgressNotesListWrap
        Public Property PACLink As String
        Public Property progressNotes As List(Of ProgressNote)
    End Class

End Namespace
