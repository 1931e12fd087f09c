''' <summary>
''' A hospital with a lab outlet, an analyser and a lab user (key K1), and a patient's bill of CBC
''' (sub tests HB, WBC) and GLU, both in one sample taken there on 1 June 2024; the analyser runs HB
''' as HGB and GLU as GLUC.
''' </summary>
Friend Class LabBill
    Public Hospital As String = Unique("H"), Outlet As String = Unique("LB"), Bill As String = Unique("B"), Sample As String = Unique("S"), Patient As String = Unique("P")
    Public Cbc As String = Unique("C"), Glu As String = Unique("G"), Hb As String = Unique("HB"), Wbc As String = Unique("W")
    Public Analyser As String = Unique("").Substring(0, 4), AnalyserId As String = Unique("AN"), User As String = Unique("LIS")

    Public Sub New()
        Sql("INSERT INTO LABAPIUSER (LAU_USERNAME, LAU_AUTHKEY) VALUES (@p0, 'K1')", User)
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC) VALUES (@p0, 'City Hospital')", Hospital)
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, MH_CODE, OUC_TYPE) VALUES (@p0, 'Main Lab', @p1, 'LB')", Outlet, Hospital)
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX, PTN_YEARAGE, PTD_DOB) VALUES (@p0, 'Ravi', 'M', 40, '1984-02-01')", Patient)
        Sql("INSERT INTO BILLMAST (BL_SLNO, MH_CODE, BLD_DATE, BLC_TYPE, PT_NO) VALUES (@p0, @p1, '2024-06-01', 'LB', @p2)", Bill, Hospital, Patient)
        Sql("INSERT INTO PROCEDUREMAST (PD_CODE, PDC_DESC, PDC_ALIAS, PG_CODE, PDN_RATE, PDC_STATUS, PDC_DEDCONS) VALUES (@p0, 'Blood count', 'CBC', 'HAEM', 300, 'A', 'N'), " &
            "(@p1, 'Glucose', 'FBS', 'BIO', 100, 'A', 'N')", Cbc, Glu)
        Sql("INSERT INTO PROCEDURESUB (PD_CODE, TSC_PDCODESUB) VALUES (@p0, @p1), (@p0, @p2)", Cbc, Hb, Wbc)
        Sql("INSERT INTO BILLDETL (BMC_SLNO, BMC_CNT, PD_CODE) VALUES (@p0, '001', @p1), (@p0, '002', @p2)", Bill, Cbc, Glu)
        Sql("INSERT INTO LABSAMPLE (SMC_SLNO, BMC_SLNO, BMC_CNT, SM_CODE, OU_CODE, SMC_DATE, SMD_INSDATE) VALUES (@p0, @p1, '001', 'BLD', @p2, '2024-06-01 09:00', '2024-06-01 09:00'), " &
            "(@p0, @p1, '002', 'BLD', @p2, '2024-06-01 09:00', '2024-06-01 09:00')", Sample, Bill, Outlet)
        Sql("INSERT INTO EQUIPMENT (EQ_CODE, EQC_ANALYZERID, DEVICENAME, INSTANCENAME, IFC_MHCODE) VALUES (@p0, @p1, 'Analyser', 'INST1', @p2)", Analyser, AnalyserId, Hospital)
        Sql("INSERT INTO EQUIPPROCEDURE (EQ_CODE, PD_CODE, EPC_PDCODE, EPC_SMCODE, EPC_SEND) VALUES (@p0, @p1, 'HGB', 'BLD', 'Y'), (@p0, @p2, 'GLUC', 'SER', 'Y')", Analyser, Hb, Glu)
    End Sub
End Class
