Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' One item of a diet booking, held in InPatDietBookingDto.DietList; its strings start as
    ''' Nothing.
    ''' </summary>
    Public Class DietItem

        Public Property DietBookedToPerson As String
        Public Property ExtraFoodCode As String
        ''' <summary>
        ''' Qty is a String, so a caller must convert it before any numeric check or arithmetic.
        ''' </summary>
        Public Property Qty As String
        Public Property SupplyTimeCode As String
        Public Property DietBookOrders As String
        Public Property DgCode As String
        Public Property Chargeable As Boolean
        ''' <summary>
        ''' AddDietToday belongs to the item and is separate from the booking's AddDietTodaymast; it
        ''' starts as False, as Chargeable does.
        ''' </summary>
        Public Property AddDietToday As Boolean
        Public Property ItemRemarks As String
        Public Property ListDbState As String

    End Class

End Namespace
