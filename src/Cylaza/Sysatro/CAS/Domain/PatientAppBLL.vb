Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PatientAppBLL

        ''' <summary>The settings of the patients' app (MOBAPPSETTINGS row PatientApp).</summary>
        Public Function GetPatientAppSettings() As DataTable
            ' Returns zero rows when no 'PatientApp' row exists. A null MSC_ENABLEADMITONLY reads
            ' as 'N'.
            Return DataAccess.GetDataTable("SELECT MSC_APPID AS ""MSC_APPID"", COALESCE(MSC_ENABLEADMITONLY, 'N') AS ""MSC_ENABLEADMITONLY"" FROM MOBAPPSETTINGS WHERE MSC_APPID = 'PatientApp'")
        End Function

    End Class

End Namespace
