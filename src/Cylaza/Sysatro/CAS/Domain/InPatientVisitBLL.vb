Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The daily visits of doctors to in-patients (IPVISIT, VSN_SLNO), of a visit type
    ''' (VISITYPE), charged at the doctor's rate (DOCTORVISITRATE) with the tax of the type.
    ''' </summary>
    Partial Public Class InPatientVisitBLL

        ''' <summary>
        ''' The shared SELECT for GetPatientVisitList and getVisitDetails. It ends in a space so
        ''' callers can append "WHERE …" directly. The LEFT JOINs keep a visit even when its type,
        ''' doctor, user or tax row is missing; those description columns then come back null.
        ''' NETAMOUNT is the rate minus the discount amount, with nulls counted as 0, and tax is not
        ''' subtracted: a rate of 500 with a discount of 50 gives 450. DA_CODE and DC_CODE are each
        ''' returned under two aliases.
        ''' </summary>
        Private Const VISIT_SQL As String = "SELECT V.VSN_SLNO AS ""VISITSLNO"", V.VS_CODE AS ""VISITCODE"", T.VSC_DESC AS ""VISITDESC"", T.VSC_ALIAS AS ""VISITALIAS"", " &
            "V.DO_CODE AS ""DOCCODE"", D.DOC_NAME AS ""DOCNAME"", V.PT_NO AS ""PATIENTCODE"", V.IP_NO AS ""INPATIENTNO"", V.VSD_DATE AS ""VISITDATE"", " &
            "V.VSN_RATE AS ""VISITRATE"", V.VSN_DISCPER AS ""DISCOUNTPRSNT"", V.VSN_DISCAMT AS ""DISCOUNTAMT"", V.VSN_COPAYAMT AS ""COPAYAMT"", V.VSN_COPAYPER AS ""COPAYPERSNT"", " &
            "COALESCE(V.VSN_RATE, 0) - COALESCE(V.VSN_DISCAMT, 0) AS ""NETAMOUNT"", COALESCE(V.VSN_TOTTAX, 0) AS ""TAXAMOUNT"", COALESCE(V.VSC_CANCEL, 'N') AS ""VISITCANCEL"", " &
            "V.VSC_CONSULT AS ""CONSULT"", COALESCE(V.INS_SLNO, '') AS ""INSURNSSLNO"", V.RPC_SCHEME AS ""RPCSCHEME"", V.SVC_PACKAGE AS ""SVC_PACKAGE"", V.VSC_PKCODE AS ""VSC_PKCODE"", " &
            "V.DA_CODE AS ""AUTHORITY"", V.DA_CODE AS ""AUTHORITY1"", V.DC_CODE AS ""CATEGORY"", V.DC_CODE AS ""DC_CODE"", U.USC_NAME AS ""USERNAME"", V.TX_CODE AS ""TX_CODE"", " &
            "X.TXC_DESC AS ""TXC_DESC"", V.VSN_TAXPER AS ""VSN_TAXPER"", V.VSN_TAXCH AS ""VSN_TAXCH"", V.VSN_TAXCR AS ""VSN_TAXCR"", V.VSD_DATE AS ""VSD_DATE"" FROM IPVISIT V " &
            "LEFT JOIN VISITYPE T ON T.VS_CODE = V.VS_CODE LEFT JOIN DOCTOR D ON D.DO_CODE = V.DO_CODE LEFT JOIN USERS U ON U.US_CODE = V.US_CODE LEFT JOIN TAX X ON X.TX_CODE = V.TX_CODE "

        ''' <summary>The visit types; sWhere is a condition on VISITYPE written by the caller, empty for all.</summary>
        Public Function GetVisitTypeAsDt(ByVal sWhere As String) As DataTable
            ' sWhere is appended verbatim after " WHERE ", not bound as a parameter, so it must be
            ' valid SQL over VISITYPE. Nothing or an empty string lists every type.
            Return DataAccess.GetDataTable("SELECT VISITYPE.VS_CODE AS ""VS_CODE"", VISITYPE.VSC_DESC AS ""VSC_DESC"", VISITYPE.VSC_ALIAS AS ""VSC_ALIAS"" FROM VISITYPE" &
                                           If(String.IsNullOrEmpty(sWhere), "", " WHERE " & sWhere) & " ORDER BY VISITYPE.VSC_DESC")
        End Function

        ''' <summary>The visits on the IP number (cancelled ones too), latest first.</summary>
        Public Function GetPatientVisitList(ByVal sIpNo As String) As DataTable
            ' Appending "" turns a Nothing IP number into an empty string, which matches only
            ' visits whose IP_NO is empty. Visits on the same date come out with the higher serial
            ' first.
            Return DataAccess.GetDataTable(VISIT_SQL & "WHERE V.IP_NO = @p0 ORDER BY V.VSD_DATE DESC, V.VSN_SLNO DESC", sIpNo & "")
        End Function

        ''' <summary>The visit VisitSlno with its doctor, rates, discount and tax.</summary>
        Public Function getVisitDetails(ByVal oDto As InPatientVisitDto) As InPatientVisitDto
            ' Both the column and the parameter are compared as text, so a non-numeric VisitSlno
            ' matches nothing instead of failing on a cast.
            Dim dt As DataTable = DataAccess.GetDataTable(VISIT_SQL & "WHERE V.VSN_SLNO::text = @p0", oDto.VisitSlno & "")
            ' With no matching visit the DTO is handed back untouched, so the caller sees only the
            ' values it already had.
            If dt.Rows.Count = 0 Then Return oDto
            Dim dr As DataRow = dt.Rows(0)
            With oDto
                .InPatientNo = dr("INPATIENTNO") & ""
                .PatientCode = dr("PATIENTCODE") & ""
                .DoctorCode = dr("DOCCODE") & ""
                .DoctorName = dr("DOCNAME") & ""
                .VisitCode = dr("VISITCODE") & ""
                ' Val of the text form reads null as "" and so as 0. It also parses only the
                ' leading numeric part, with '.' as the decimal point.
                .VisitRate = Val(dr("VISITRATE") & "")
                .DiscountPerecnt = Val(dr("DISCOUNTPRSNT") & "")
                .DiscountAmount = Val(dr("DISCOUNTAMT") & "")
                .CoPayAmount = Val(dr("COPAYAMT") & "")
                .CoPayPersent = Val(dr("COPAYPERSNT") & "")
                .InsurSlNo = dr("INSURNSSLNO") & ""
                .VisitConsult = dr("CONSULT") & ""
                .RpcSchem = dr("RPCSCHEME") & ""
                .SVC_PACKAGE = dr("SVC_PACKAGE") & ""
                .VSC_PKCODE = dr("VSC_PKCODE") & ""
                .Da_Code = dr("AUTHORITY") & ""
                .DC_Code = dr("DC_CODE") & ""
                .TaxCode = dr("TX_CODE") & ""
                .TaxDesc = dr("TXC_DESC") & ""
                .TaxPer = Val(dr("VSN_TAXPER") & "")
                ' TotTax comes from TAXAMOUNT, which the SQL already coalesces to 0. The charge
                ' and credit parts read the raw columns, so for them null also ends up as 0
                ' through Val.
                .TotTax = Val(dr("TAXAMOUNT") & "")
                .TotTaxCh = Val(dr("VSN_TAXCH") & "")
                .TotTaxCr = Val(dr("VSN_TAXCR") & "")
                ' A null visit date leaves the DTO's existing VisitDate in place.
                If Not IsDBNull(dr("VSD_DATE")) Then .VisitDate = dr("VSD_DATE")
            End With
            Return oDto
        End Function

        ''' <summary>The tax of a visit type (VSC_TAXCODE) with its rate.</summary>
        Public Function GetTaxDetailsForDoctor(ByVal sDoctorCode As String, ByVal sVisitCode As String) As DataTable
            ' The tax is looked up only by visit type. The LEFT JOIN keeps a type that has no tax
            ' code, returning null description and rate; an unknown visit type returns no rows.
            Return DataAccess.GetDataTable("SELECT T.VSC_TAXCODE AS ""VSC_TAXCODE"", X.TXC_DESC AS ""TXC_DESC"", X.TXN_SALPER AS ""TXN_SALPER"", T.VSN_TAXSPLITPER AS ""VSN_TAXSPLITPER"" " &
                                           "FROM VISITYPE T LEFT JOIN TAX X ON X.TX_CODE = T.VSC_TAXCODE WHERE T.VS_CODE = @p0", sVisitCode & "")
        End Function

        ''' <summary>
        ''' The doctor's charge for the visit type and the discount and co-pay of the scheme of the
        ''' admission (SCHEME), all as text.
        ''' </summary>
        Public Function DocVisitCharge(ByVal sDoctorCode As String, ByVal sIpNo As String, ByVal sVisitCode As String) As DataTable
            ' Joining from (SELECT 1) yields at least one row even when there is no rate,
            ' admission or scheme; those values then become 0. Both percentages apply to the full
            ' rate: a rate of 600 with 10% discount and 20% co-pay gives DiscountAmount 60.00 and
            ' CoPayAmount 120.00. SchemeVisitFee is Y only when the admission's scheme exists in
            ' SCHEME. The authority and category columns are always empty strings.
            Return DataAccess.GetDataTable("SELECT COALESCE(R.DVN_RATE, 0)::text AS ""VisitCharge"", COALESCE(S.SCN_DISCPER, 0)::text AS ""DiscountPersent"", " &
                                           "ROUND(COALESCE(R.DVN_RATE, 0) * COALESCE(S.SCN_DISCPER, 0) / 100, 2)::text AS ""DiscountAmount"", COALESCE(S.SCN_COPAYPER, 0)::text AS ""CoPayPersent"", " &
                                           "ROUND(COALESCE(R.DVN_RATE, 0) * COALESCE(S.SCN_COPAYPER, 0) / 100, 2)::text AS ""CoPayAmount"", '' AS ""DaCode"", '' AS ""DisAuthorty"", " &
                                           "'' AS ""DcCode"", '' AS ""DisCategory"", CASE WHEN S.SC_CODE IS NULL THEN 'N' ELSE 'Y' END AS ""SchemeVisitFee"" " &
                                           "FROM (SELECT 1) O LEFT JOIN DOCTORVISITRATE R ON R.DO_CODE = @p0 AND R.VS_CODE = @p2 " &
                                           "LEFT JOIN IPADMISSION I ON I.IP_NO = @p1 LEFT JOIN SCHEME S ON S.SC_CODE = I.SC_CODE", sDoctorCode & "", sIpNo & "", sVisitCode & "")
        End Function

        Private Shared Function Values(ByVal oDto As InPatientVisitDto, ByVal sHospitalCode As String) As Object()
            Return {oDto.InPatientNo, oDto.PatientCode, oDto.DoctorCode, oDto.VisitCode, DateOrNow(oDto.VisitDate), oDto.VisitRate, oDto.DiscountPerecnt,
                    oDto.DiscountAmount, oDto.Da_Code, oDto.DC_Code, oDto.CoPayPersent, oDto.CoPayAmount, oDto.VisitConsult, oDto.UserCode, sHospitalCode, oDto.OutletCode,
                    oDto.BedCode, oDto.SVC_PACKAGE, oDto.VSC_PKCODE, oDto.VSN_HOSRATE, oDto.RpcSchem, oDto.TaxCode, oDto.TaxPer, oDto.TotTax, oDto.TotTaxCh, oDto.TotTaxCr,
                    CInt(Val(oDto.VisitSlno & ""))}
        End Function

        ''' <summary>
        ''' Adds the visit; with a credit limit patient (sCreditPatient) its discount is taken from
        ''' his discount balance. "True" when it was saved.
        ''' </summary>
        Public Function insertIPVisit(ByVal oDto As InPatientVisitDto, ByVal sHospitalCode As String, ByVal sCreditPatient As String) As String
            ' INSERT … SELECT takes INS_SLNO from the admission row, reusing @p0, rather than from
            ' oDto.InsurSlNo; with no such admission the subquery gives null. The serial in the
            ' last slot is not used here.
            Dim n As Integer = DataAccess.ExecuteNonQuery("INSERT INTO IPVISIT (IP_NO, PT_NO, DO_CODE, VS_CODE, VSD_DATE, VSN_RATE, VSN_DISCPER, VSN_DISCAMT, DA_CODE, DC_CODE, VSN_COPAYPER, " &
                                                          "VSN_COPAYAMT, VSC_CONSULT, US_CODE, MH_CODE, OU_CODE, BD_CODE, SVC_PACKAGE, VSC_PKCODE, VSN_HOSRATE, RPC_SCHEME, TX_CODE, VSN_TAXPER, " &
                                                          "VSN_TOTTAX, VSN_TAXCH, VSN_TAXCR, INS_SLNO) SELECT @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, " &
                                                          "@p16, @p17, @p18, @p19, @p20, @p21, @p22, @p23, @p24, @p25, (SELECT INS_SLNO FROM IPADMISSION WHERE IP_NO = @p0)", Values(oDto, sHospitalCode))
            ' The credit patient's discount balance is touched only when exactly one row went in
            ' and a credit patient code was given.
            If n = 1 AndAlso Not String.IsNullOrEmpty(sCreditPatient) Then NSPatientSearchBLL.UseDiscount(sCreditPatient, oDto.DiscountAmount)
            ' The Boolean is returned as its text form, "True" or "False".
            Return (n = 1).ToString()
        End Function

        ''' <summary>Changes the visit VisitSlno (not cancelled); the discount balance follows the change of discount. "True" when it was saved.</summary>
        Public Function EditPatientVisit(ByVal oDto As InPatientVisitDto, ByVal sCreditPatient As String) As String
            ' The stored discount is read before the update so that only the difference moves the
            ' balance. For a missing visit it reads as 0.
            Dim dOldDiscount As Double = Val(DataAccess.ExecuteScalar("SELECT VSN_DISCAMT FROM IPVISIT WHERE VSN_SLNO = @p0", CInt(Val(oDto.VisitSlno & ""))) & "")
            ' The hospital slot (@p14) is unused here, so an empty string is passed. PT_NO,
            ' MH_CODE, OU_CODE, BD_CODE and INS_SLNO stay as stored. The IP_NO and not-cancelled
            ' conditions make a cancelled visit, or one of another admission, update no rows.
            Dim n As Integer = DataAccess.ExecuteNonQuery("UPDATE IPVISIT SET DO_CODE = @p2, VS_CODE = @p3, VSD_DATE = @p4, VSN_RATE = @p5, VSN_DISCPER = @p6, VSN_DISCAMT = @p7, DA_CODE = @p8, " &
                                                          "DC_CODE = @p9, VSN_COPAYPER = @p10, VSN_COPAYAMT = @p11, VSC_CONSULT = @p12, US_CODE = @p13, SVC_PACKAGE = @p17, VSC_PKCODE = @p18, " &
                                                          "VSN_HOSRATE = @p19, RPC_SCHEME = @p20, TX_CODE = @p21, VSN_TAXPER = @p22, VSN_TOTTAX = @p23, VSN_TAXCH = @p24, VSN_TAXCR = @p25 " &
                                                          "WHERE VSN_SLNO = @p26 AND IP_NO = @p0 AND COALESCE(VSC_CANCEL, 'N') = 'N'", Values(oDto, ""))
            ' The balance gets the difference: an old discount of 50 changed to 80 passes +30, and
            ' changed to 20 passes -30.
            If n = 1 AndAlso Not String.IsNullOrEmpty(sCreditPatient) Then NSPatientSearchBLL.UseDiscount(sCreditPatient, oDto.DiscountAmount - dOldDiscount)
            Return (n = 1).ToString()
        End Function

        ''' <summary>
        ''' Cancels the visit with the reason, by the session's user (UserCode); with a credit limit
        ''' patient (sCreditPatient) its discount goes back to his discount balance. "True" when it was cancelled.
        ''' </summary>
        Public Function CancelPatientVisit(ByVal sOutletCode As String, ByVal sVisitSlNo As String, ByVal sPatientCode As String, ByVal sDescription As String,
                                           ByVal sReason As String, ByVal sCreditPatient As String) As String
            ' The discount is read before cancelling so it can be returned afterwards.
            Dim dDiscount As Double = Val(DataAccess.ExecuteScalar("SELECT VSN_DISCAMT FROM IPVISIT WHERE VSN_SLNO = @p0", CInt(Val(sVisitSlNo & ""))) & "")
            ' The cancel user comes from the session's "UserCode". Outside a web request
            ' HttpContext.Current is Nothing, so this line throws. The VSC_CANCEL condition makes
            ' a second cancel of the same visit affect no rows.
            Dim n As Integer = DataAccess.ExecuteNonQuery("UPDATE IPVISIT SET VSC_CANCEL = 'Y', VSC_CANCELREASON = @p1, VSC_CANCELUSER = @p2, VSD_CANCELDATE = now() " &
                                                          "WHERE VSN_SLNO = @p0 AND COALESCE(VSC_CANCEL, 'N') = 'N'", CInt(Val(sVisitSlNo & "")), Unescaped(sReason) & "",
                                                          System.Web.HttpContext.Current.Session("UserCode") & "")
            ' The discount goes back as a negative amount, and only when this call did the
            ' cancelling, so it cannot be returned twice.
            If n = 1 AndAlso Not String.IsNullOrEmpty(sCreditPatient) Then NSPatientSearchBLL.UseDiscount(sCreditPatient, -dDiscount)
            Return (n = 1).ToString()
        End Function

    End Class

End Namespace
