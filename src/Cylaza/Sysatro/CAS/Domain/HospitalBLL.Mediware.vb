Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members MediwareAPI calls.
    Partial Public Class HospitalBLL

        ''' <summary>
        ''' The hospitals of MULTIHOSPITAL that match the criteria (fields as RetrieveAsDt's), with
        ''' their code and name.
        ''' </summary>
        Public Function Retrieve(ByVal oCriteria As Criteria) As List(Of HospitalDto)
            Dim lst As New List(Of HospitalDto)
            For Each dr As DataRow In RetrieveAsDt(oCriteria, "").Rows
                lst.Add(New HospitalDto With {.MultiHospitalCode = dr("HospitalCode") & "", .HospitalName = dr("HospitalName") & ""})
            Next
            Return lst
        End Function

    End Class

End Namespace
