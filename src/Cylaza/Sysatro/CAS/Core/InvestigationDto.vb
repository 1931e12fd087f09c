Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class InvestigationDto

        ''' <summary>The kinds of items an investigation list holds (PROCEDUREMAST.PD_TYPE), and All.</summary>
        Public Enum InvestigationType
            All = 0
            Laboratory = 1
            Radiology = 2
            InvestigativeProcedure = 3
            TreatmentProcedure = 4
            Template = 5
            Procedure = 6
        End Enum

    End Class

End Namespace
