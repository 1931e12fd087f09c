Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class NurseStationDto

        ''' <summary>
        ''' Both flags are Boolean auto-properties, so each is False until a caller sets it.
        ''' </summary>
        Public Property BlockBillAfterverify As Boolean
        Public Property BLOCKZEROSTOCKMEDICINE As Boolean

    End Class

End Namespace
