Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class ServiceEntryDto

        ''' <summary>
        ''' Strings here have no initializer and are Nothing until set; the Doubles start at 0,
        ''' IsInsured False, and the three Date members Date.MinValue.
        ''' </summary>
        Public Property BD_Code As String
        Public Property DA_Code As String
        Public Property DC_Code As String
        Public Property DoctorCode As String
        Public Property EquipCode As String
        Public Property INS_Slno As String
        ''' <summary>
        ''' IP_coPayamt and IP_CoPayPercnt are stored apart and nothing here derives one from the
        ''' other, so both must be set to agree, e.g. 20 percent of a 500 service is 100.
        ''' </summary>
        Public Property IP_coPayamt As Double
        Public Property IP_CoPayPercnt As Double
        Public Property IP_No As String
        Public Property IsInsured As Boolean
        Public Property MultiHospitalCode As String
        Public Property OU_Code As String
        ''' <summary>
        ''' packageRate is text, unlike ServiceRate, so it must be parsed before any sum with it.
        ''' </summary>
        Public Property packageRate As String
        Public Property PreviousDiscAmount As Double
        Public Property ProcedureCode As String
        Public Property ProcedureHour As String
        Public Property ProcedureMinimumHour As String
        Public Property ProcedureUsedFromDate As Date
        Public Property ProcedureUsedToDate As Date
        Public Property RC_Code As String
        Public Property RECADDED As String
        Public Property RPC_Scheme As String
        Public Property ScCode As String
        Public Property Service_Equip As String
        Public Property Service_FinYear As String
        Public Property ServiceCancel As String
        Public Property ServiceConcession As Double
        Public Property ServiceDate As Date
        ''' <summary>
        ''' ServiceDiscPersnt, ServiceConcession and PreviousDiscAmount are separate values; no net
        ''' amount is computed in this class.
        ''' </summary>
        Public Property ServiceDiscPersnt As Double
        Public Property ServiceNo As String
        Public Property ServiceQty As Double
        Public Property ServiceRate As Double
        Public Property ServiceSlno As String
        Public Property svc_package As String
        Public Property svc_pkcode As String
        Public Property svc_taxPer As Double
        Public Property svc_tot_tax As Double
        Public Property svn_taxcode As String
        ''' <summary>
        ''' The split tax amounts are Doubles, while tot_taxch and tot_taxcr are Strings, so totals
        ''' need conversion before any arithmetic with the splits.
        ''' </summary>
        Public Property SVN_TAXSPLIT1 As String
        Public Property SVN_TAXSPLIT1CH As Double
        Public Property SVN_TAXSPLIT1CR As Double
        Public Property SVN_TAXSPLIT2 As String
        Public Property SVN_TAXSPLIT2CH As Double
        Public Property SVN_TAXSPLIT2CR As Double
        Public Property SVN_TAXSPLITPER As Double
        Public Property taxon_net As String
        Public Property tot_taxch As String
        Public Property tot_taxcr As String
        Public Property US_Code As String

    End Class

End Namespace
