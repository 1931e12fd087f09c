Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Values the BLLs hand to their SQL for a date a DTO or caller left unset (Date.MinValue).
    ''' </summary>
    Friend Module SqlValues

        ''' <summary>The date, or Nothing (NULL) when it is not set.</summary>
        Friend Function DateOrNull(ByVal dDate As Date) As Object
            Return If(dDate = Date.MinValue, Nothing, CObj(dDate))
        End Function

        ''' <summary>The date, or now when it is not set.</summary>
        Friend Function DateOrNow(ByVal dDate As Date) As Date
            Return If(dDate = Date.MinValue, Now, dDate)
        End Function

    End Module

End Namespace
