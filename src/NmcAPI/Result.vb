Namespace NmcAPI
''' <summary>
''' One result of getDataForStatistics: the facility and period asked for, and its KPIs a module.
''' </summary>
Public Class Result
    Public Property txn_id As String
    Public Property from_date As String
    Public Property to_date As String
    Public Property hf_id_hmis As String
    Public Property hf_id_abdm As String
    Public Property health_facility_name As String
    Public Property module_wise_kpi As List(Of ModuleWiseKpi)
End Class

Public Class ModuleWiseKpi
    Public Property module_code As String
    Public Property module_name As String
    Public Property hmis_code As String
    Public Property opd_count As Integer
    Public Property ipd_count As Integer
    Public Property patient_details As List(Of PatientDetail)
End Class
End Namespace
