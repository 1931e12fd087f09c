Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class IPDischargeBLL

        ''' <summary>The discharge date of the IP number as text, "" while the patient is admitted.</summary>
        Public Function CheckDischarge(ByVal sIpNo As String) As String
            ' The row is found only while IPC_STATUS is set, so an admitted patient or an unknown
            ' IP number gives no value, which appending "" turns into the empty string. The date
            ' reads as day/month/year followed by 24-hour hours and minutes.
            Return DataAccess.ExecuteScalar("SELECT to_char(IPD_DISC, 'DD/MM/YYYY HH24:MI') FROM IPADMISSION WHERE IP_NO = @p0 AND IPC_STATUS IS NOT NULL", sIpNo & "") & ""
        End Function

        ''' <summary>The open reference (cv_slno) of the admission, if any.</summary>
        Public Function CheckCVno(ByVal sPatientId As String, ByVal sIpNo As String) As DataTable
            ' Only references not yet closed are kept, where a missing CVC_CLOSE counts as 'N'.
            ' The join to IPADMISSION keeps a reference only when the IP number belongs to the
            ' given patient. The highest cv_slno comes first, so row 0 is the latest open
            ' reference.
            Return DataAccess.GetDataTable("SELECT C.CV_SLNO AS ""cv_slno"" FROM IPCONSULTVISIT C JOIN IPADMISSION I ON I.IP_NO = C.IP_NO " &
                                           "WHERE I.PT_NO = @p0 AND C.IP_NO = @p1 AND COALESCE(C.CVC_CLOSE, 'N') = 'N' ORDER BY C.CV_SLNO DESC", sPatientId & "", sIpNo & "")
        End Function

        ''' <summary>The medicines prescribed on the discharge summary, in the columns the discharge prescription list reads.</summary>
        Public Function GetDischargeMedicines(ByVal sIpNo As String, ByVal sPatientId As String, ByVal lDsSlNo As Long, ByVal sMode As String) As DataTable
            ' Only lines of this IP number and this discharge summary serial (DS_SLNO) that are
            ' not cancelled are read, in IMD_SLNO order. Some values appear under two names:
            ' IMD_SLNO as ItemSlno and Dr_slno, the dosage as Dosage and QTY, and the period as
            ' Period and DURATION. This lets a reader of either name find them. A missing period
            ' or total is read as 0, and a missing period type as D.
            Return DataAccess.GetDataTable("SELECT M.IMD_SLNO AS ""ItemSlno"", M.IMD_SLNO AS ""Dr_slno"", M.IT_CODE AS ""ITEMCODE"", M.IMC_MEDNAME AS ""MedicineName"", " &
                                           "M.GN_CODE AS ""GenericCode"", G.GNC_DESC AS ""GenericName"", M.IMC_STRENGTH AS ""Strength"", M.IMN_DOSAGE AS ""Dosage"", M.IMN_DOSAGE AS ""QTY"", " &
                                           "DS.DSC_DESC AS ""Frequency"", M.DS_CODE AS ""FrequencyCode"", COALESCE(M.IMN_PERIOD, 0) AS ""Period"", COALESCE(M.IMN_PERIOD, 0) AS ""DURATION"", " &
                                           "COALESCE(M.IMC_PERIODTYPE, 'D') AS ""PeriodType"", M.IMC_PERIODTYPE AS ""PeriodTypeDesc"", R.MR_DESC AS ""Route"", M.MR_CODE AS ""RouteCode"", " &
                                           "U.UNC_DESC AS ""UOM"", M.UN_CODE AS ""UOMCODE"", M.RM_CODE AS ""REMARKCODE"", M.IMC_REMARKS AS ""REMARKS"", COALESCE(M.IMN_TOTALQTY, 0) AS ""Total_Qty"", " &
                                           "0 AS ""ITN_QTY"", M.IMN_MRP AS ""MRP"", 'Y' AS ""DSC_ONLINEYESNO"", M.IMC_CATEGORY AS ""CATAGORY"", COALESCE(M.IMC_MULTIFREQ, 'N') AS ""MULTIFREQUENCY"", " &
                                           "COALESCE(M.IMC_BILLED, 'N') AS ""Billed"", COALESCE(M.IMC_CANCEL, 'N') AS ""Cancelled"", to_char(M.IMD_PRESCDATE, 'DD/MM/YYYY HH12:MI:SS AM') AS ""PrescDate"", " &
                                           "to_char(M.IMD_PRESCDATE, 'DD/MM/YYYY HH12:MI:SS AM') AS ""MedDate"", M.IMC_PRIORITY AS ""RequestPriority"" " &
                                           "FROM IPPRESCMED M LEFT JOIN GENERIC G ON G.GN_CODE = M.GN_CODE LEFT JOIN DOSAGE DS ON DS.DS_CODE = M.DS_CODE LEFT JOIN MEDROUTE R ON R.MR_CODE = M.MR_CODE " &
                                           "LEFT JOIN UNIT U ON U.UN_CODE = M.UN_CODE WHERE M.IP_NO = @p0 AND M.DS_SLNO = @p1 AND COALESCE(M.IMC_CANCEL, 'N') = 'N' ORDER BY M.IMD_SLNO",
                                           sIpNo & "", lDsSlNo)
        End Function

        ''' <summary>Saves the prescription on the discharge summary of the IP number; false when it has none.</summary>
        Public Function SaveDischargePrescription(ByVal oPresc As IPPrescriptionDto, ByVal oConsult As IPConsultDto, ByVal o1 As Object, ByVal o2 As Object) As Boolean
            ' The serial of the IP number's discharge summary comes from DischargeSummaryBLL; 0
            ' means the admission has no summary.
            Dim iDsSlNo As Integer = DischargeSummaryBLL.DsSlNo(oConsult.VisitSlNo)
            ' Without a summary nothing is written, and the caller gets False.
            If iDsSlNo = 0 Then Return False
            ' The summary serial is handed on with the prescription. GetDischargeMedicines later
            ' reads the lines by that DS_SLNO.
            Return IPPrescriptionBLL.SaveMedicines(oPresc, oConsult, iDsSlNo)
        End Function

    End Class

End Namespace
