Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

' The availability scans GetAppAvailability and GetAppAvailabilityWithFee call, after the scans
' PatientAPI (appdayview, apptoken_nextavailabledayview) and ChatbotAPI hold for their own types.
Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Time mode: scans at most 7 days from BookingDate (dd/MM/yyyy; today when empty or not a
    ''' date) and returns the doctor's free slots on the first day that has any, BookingDate set to
    ''' that day. Days before the portal's grace days and hospital holidays are passed over. Each
    ''' schedule of the day gives one entry: SessionCode the schedule, SessionName its hours,
    ''' StartTime and EndTime (HH:mm), TimeSlots the free slots ("hh:mm tt", comma-separated, the
    ''' form CreateAppointment takes) and NoOfTokens their number. A slot is taken by a booked
    ''' appointment, a block (type P or A) or the schedule's break. Leave over any slot ends the
    ''' scan with "Doctor on leave." AdvFrom is not used.
    ''' </summary>
    Private Shared Function AppDayView(ByVal BookingDate As String, ByVal HospitalCode As String, ByVal DoctorCode As String, ByVal AdvFrom As String) As AppAvailability
        Dim G As New GenFunction
        Dim apiavail As New AppAvailability
        Dim reqDate As Date
        Try
            If BookingDate = "" OrElse Not G.ConvertToDate(BookingDate, reqDate, "dd/MM/yyyy") Then reqDate = Date.Today
            Dim minDate As Date = MinBookingDate()
            apiavail.DoctorCode = DoctorCode
            apiavail.BookingDate = G.GetDateString(reqDate, "dd/MM/yyyy")
            apiavail.ReturnMessage = "There is no schedule found for this week.Please select another date."
            Dim dtHolidays As DataTable = New AppointmentBLL().GetHospitalHolidays(HospitalCode.Trim)
            For k As Integer = 1 To 7
                Dim dDay As Date = reqDate.AddDays(k - 1)
                If dDay < minDate OrElse IsHoliday(dtHolidays, dDay) Then Continue For
                Dim dtSchedule As DataTable = New ScheduleBLL().GetScheduleForDoctor(DoctorCode, dDay, dDay, HospitalCode)
                Dim dtApp As DataTable = New AppointmentBLL().GetAppointmentAsDtForApi(DoctorCode, dDay, dDay, HospitalCode)
                Dim dtBlock As DataTable = New AppBlockBLL().GetAppSlotBlockingForDoctor(HospitalCode, DoctorCode, dDay, dDay)
                Dim dtLeave As DataTable = New AppointmentBLL().GetDoctorsLeaveFortheDayForApi(DoctorCode, dDay, HospitalCode.Trim)
                For Each sch As DataRow In dtSchedule.Rows
                    Dim nSlot As Integer = CInt(sch("slotduation"))
                    If nSlot <= 0 Then Continue For
                    Dim slots As New List(Of String)
                    Dim fromtime As Date = sch("fromtime")
                    While fromtime <= CDate(sch("totime"))
                        Dim nTime As Double = Val(fromtime.ToString("HHmm", CultureInfo.InvariantCulture))
                        If dtLeave.Select(nTime & " >= [st_time] and " & nTime & " <= [en_time]").Length > 0 Then
                            apiavail.Success = False
                            apiavail.TokenList.Clear()
                            apiavail.BookingDate = G.GetDateString(dDay, "dd/MM/yyyy")
                            apiavail.ReturnMessage = "Doctor on leave."
                            Return apiavail
                        End If
                        Dim nStep As Integer = 1
                        Dim blocks() As DataRow = dtBlock.Select(nTime & " >= [ab_appnfrom] and " & nTime & " <= [ab_appnto] and [APC_BLOCKTYPE] IN ('P','A')")
                        Dim booked() As DataRow = dtApp.Select("[apbk_appcancel]='N' and " & nTime & " >= [apbk_appnfrom] and " & nTime & " <= [apbk_appnto]")
                        If blocks.Length > 0 Then
                            nStep = DateDiff(DateInterval.Minute, blocks(0)("ab_appfrom"), blocks(0)("ab_appto")) \ nSlot + 1
                        ElseIf fromtime >= CDate(sch("breakstarttime")) AndAlso fromtime < CDate(sch("breakendtime")) Then
                            nStep = DateDiff(DateInterval.Minute, sch("breakstarttime"), sch("breakendtime")) \ nSlot
                        ElseIf booked.Length > 0 Then
                            nStep = DateDiff(DateInterval.Minute, booked(0)("ApBK_AppFrom"), booked(0)("ApBK_AppTo")) \ nSlot + 1
                        Else
                            slots.Add(fromtime.ToString("hh:mm tt", CultureInfo.InvariantCulture))
                        End If
                        If nStep < 1 Then nStep = 1
                        fromtime = fromtime.AddMinutes(nSlot * nStep)
                    End While
                    If slots.Count > 0 Then
                        Dim oSlots As New AvailableTokens
                        oSlots.SessionCode = sch("schedulecode").ToString
                        oSlots.StartTime = CDate(sch("fromtime")).ToString("HH:mm", CultureInfo.InvariantCulture)
                        oSlots.EndTime = CDate(sch("totime")).ToString("HH:mm", CultureInfo.InvariantCulture)
                        oSlots.SessionName = oSlots.StartTime & " - " & oSlots.EndTime
                        oSlots.TimeSlots = String.Join(",", slots)
                        oSlots.NoOfTokens = slots.Count
                        apiavail.TokenList.Add(oSlots)
                    End If
                Next
                If apiavail.TokenList.Count > 0 Then
                    apiavail.Success = True
                    apiavail.BookingDate = G.GetDateString(dDay, "dd/MM/yyyy")
                    apiavail.ReturnMessage = If(k = 1, "", "No time slots on the requested date; the next available date is given.")
                    Return apiavail
                End If
            Next
            apiavail.Success = False
            Return apiavail
        Catch ex As Exception
            G.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            apiavail.Success = False
            apiavail.ReturnMessage = "Error occured while getting availability."
            Return apiavail
        End Try
    End Function

    ''' <summary>
    ''' Token mode: the tokens of the first day, of at most 7 from BookingDate (dd/MM/yyyy; today
    ''' when empty or not a date), that has any, as AppToken_DayView gives them for that day, with
    ''' BookingDate set to it. Days before the portal's grace days are passed over.
    ''' </summary>
    Private Shared Function AppToken_NextAvailableDayView(ByVal BookingDate As String, ByVal HospitalCode As String, ByVal DoctorCode As String, ByVal AdvFrom As String) As AppAvailability
        Dim G As New GenFunction
        Dim reqDate As Date
        If BookingDate = "" OrElse Not G.ConvertToDate(BookingDate, reqDate, "dd/MM/yyyy") Then reqDate = Date.Today
        Dim minDate As Date = MinBookingDate()
        Dim apiavail As AppAvailability = Nothing
        For k As Integer = 1 To 7
            Dim dDay As Date = reqDate.AddDays(k - 1)
            If dDay < minDate Then Continue For
            apiavail = AppToken_DayView(G.GetDateString(dDay, "dd/MM/yyyy"), HospitalCode, DoctorCode, AdvFrom)
            If apiavail.Success Then Return apiavail
        Next
        If IsNothing(apiavail) Then apiavail = New AppAvailability
        apiavail.Success = False
        apiavail.DoctorCode = DoctorCode
        apiavail.BookingDate = G.GetDateString(reqDate, "dd/MM/yyyy")
        If apiavail.ReturnMessage <> "Error occured while getting availability." Then
            apiavail.ReturnMessage = "There is no schedule found for this week.Please select another date."
        End If
        Return apiavail
    End Function

    ''' <summary>
    ''' The first day that may be booked: today plus the portal's PSN_APPGRACEDAY; any day when no
    ''' hospital has portal settings.
    ''' </summary>
    Private Shared Function MinBookingDate() As Date
        Dim dt As DataTable = New PortalUserBLL().GetMobPortalParameterforAPI()
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then Return Date.Today.AddDays(CInt(dt.Rows(0)("PSN_APPGRACEDAY")))
        Return Date.MinValue
    End Function

    Private Shared Function IsHoliday(ByVal dtHolidays As DataTable, ByVal dDay As Date) As Boolean
        If IsNothing(dtHolidays) Then Return False
        For Each dr As DataRow In dtHolidays.Rows
            If CDate(dr("hod_date")).Date = dDay.Date Then Return True
        Next
        Return False
    End Function

End Class
