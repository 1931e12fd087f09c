Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members PatientAPI (and MediwareAPI) call.
    Partial Public Class HospitalBLL

        ''' <summary>
        ''' The hospitals of MULTIHOSPITAL with their address lines and contacts: HospitalCode,
        ''' HospitalName, HospitalShortName, HospitalAddress, HospitalAddress1 to HospitalAddress4,
        ''' HospitalPhone, HospitalEmail.
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Return DataAccess.GetDataTable("SELECT MH_CODE AS ""HospitalCode"", MHC_DESC AS ""HospitalName"", MHC_ALIAS AS ""HospitalShortName"", MHC_ADDRESS AS ""HospitalAddress"", " &
                                           "MHC_ADDRESS1 AS ""HospitalAddress1"", MHC_ADDRESS2 AS ""HospitalAddress2"", MHC_ADDRESS3 AS ""HospitalAddress3"", MHC_ADDRESS4 AS ""HospitalAddress4"", " &
                                           "MHC_PHONE AS ""HospitalPhone"", MHC_EMAIL AS ""HospitalEmail"" FROM MULTIHOSPITAL ORDER BY MH_CODE")
        End Function

    End Class

End Namespace
