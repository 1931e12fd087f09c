Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Values the BLLs hand to their SQL for a date a DTO or caller left unset (Date.MinValue),
    ''' and for text a caller escaped (' as '') as for SQL written as text.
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

        ''' <summary>The text with each '' turned back into '; Nothing stays Nothing.</summary>
        Friend Function Unescaped(ByVal sText As String) As String
            Return sText?.Replace("''", "'")
        End Function

    End Module

End Namespace
