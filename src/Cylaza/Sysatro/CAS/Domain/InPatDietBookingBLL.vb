Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>Diet bookings of in-patients: one DIETBOOKING row, its items in DIETBOOKINGDETL.</summary>
    Partial Public Class InPatDietBookingBLL

        ''' <summary>Books the diet with its items; false when the booking has no item.</summary>
        Public Function InsertDietRequest(ByVal oBooking As InPatDietBookingDto, ByVal sMode As String) As Boolean
            ' A header is never written without items; a Nothing or empty list returns False.
            If oBooking.DietList Is Nothing OrElse oBooking.DietList.Count = 0 Then Return False
            ' RETURNING gives the new DB_SLNO used for every item. Each Boolean flag is stored as
            ' "Y" or "N".
            Dim iSlNo As Integer = DataAccess.ExecuteScalar("INSERT INTO DIETBOOKING (IP_NO, PT_NO, MH_CODE, OU_CODE, BD_CODE, DBD_FROMDATE, DBD_TODATE, DBC_TYPE, DBC_REMARKS, " &
                                                            "US_CODE, DBD_USEREDDATE, DBD_NSEDDATE, DBC_TODAY) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12) RETURNING DB_SLNO",
                                                            oBooking.InPatNo, oBooking.PatientNo, oBooking.HospitalCode, oBooking.OutLetCode, oBooking.Bedcode, oBooking.BookedDate,
                                                            DateOrNull(oBooking.BookedToDate), oBooking.DietType, oBooking.DietRemarks, oBooking.UserCode, DateOrNull(oBooking.USEREDDATE), DateOrNull(oBooking.NSEDDATE),
                                                            If(oBooking.AddDietTodaymast, "Y", "N"))
            ' The serial is written back to the DTO so a later UpdateToDietBookingDetailTab call
            ' can find this booking.
            oBooking.DietBookSlNo = iSlNo.ToString()
            For Each oItem As DietItem In oBooking.DietList
                InsertItem(iSlNo, oItem)
            Next
            Return True
        End Function

        ''' <summary>Replaces the items of the booking DietBookSlNo; false when there is no such booking.</summary>
        Public Function UpdateToDietBookingDetailTab(ByVal oBooking As InPatDietBookingDto) As Boolean
            ' Val makes an empty or non-numeric serial 0, which matches no booking.
            Dim iSlNo As Integer = Val(oBooking.DietBookSlNo & "")
            ' Patient, IP number, outlet and bed keep their booked values. Zero rows updated means
            ' no such booking, and no item is touched.
            If DataAccess.ExecuteNonQuery("UPDATE DIETBOOKING SET DBD_FROMDATE = @p1, DBD_TODATE = @p2, DBC_TYPE = @p3, DBC_REMARKS = @p4, US_CODE = @p5, DBC_TODAY = @p6 WHERE DB_SLNO = @p0",
                                          iSlNo, oBooking.BookedDate, DateOrNull(oBooking.BookedToDate), oBooking.DietType, oBooking.DietRemarks, oBooking.UserCode,
                                          If(oBooking.AddDietTodaymast, "Y", "N")) = 0 Then Return False
            ' The items are replaced wholesale, with every old item deleted before the list is
            ' reinserted. An empty list leaves the booking with no items, unlike
            ' InsertDietRequest, and a Nothing list raises an error in the loop after the delete.
            DataAccess.ExecuteNonQuery("DELETE FROM DIETBOOKINGDETL WHERE DB_SLNO = @p0", iSlNo)
            For Each oItem As DietItem In oBooking.DietList
                InsertItem(iSlNo, oItem)
            Next
            Return True
        End Function

        ''' <summary>
        ''' Qty goes through Val, so "" becomes 0. Chargeable and AddDietToday are stored as "Y" or
        ''' "N".
        ''' </summary>
        Private Sub InsertItem(ByVal iSlNo As Integer, ByVal oItem As DietItem)
            DataAccess.ExecuteNonQuery("INSERT INTO DIETBOOKINGDETL (DB_SLNO, DG_CODE, EF_CODE, DBN_QTY, ST_CODE, DBC_ORDERS, DBC_PERSON, DBC_CHARGEABLE, DBC_TODAY, DBC_REMARKS) " &
                                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", iSlNo, oItem.DgCode, oItem.ExtraFoodCode, Val(oItem.Qty & ""), oItem.SupplyTimeCode,
                                       oItem.DietBookOrders, oItem.DietBookedToPerson, If(oItem.Chargeable, "Y", "N"), If(oItem.AddDietToday, "Y", "N"), oItem.ItemRemarks)
        End Sub

    End Class

End Namespace
