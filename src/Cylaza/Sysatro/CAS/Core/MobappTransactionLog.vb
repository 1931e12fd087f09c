Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' One row of MOBAPPTRANSACTIONLOG. The strings start as "", since the callers trim them.
    ''' </summary>
    Public Class MobappTransactionLog
        ''' <summary>
        ''' Because every property starts as "", a newly created log row holds no Nothing values;
        ''' assigning Nothing to a property removes that guarantee for that property.
        ''' </summary>
        Public Property headerData As String = ""
        Public Property APINAME As String = ""
        Public Property DESCRIPTION As String = ""
        Public Property MODULENAME As String = ""
        Public Property SUBMODULE As String = ""
        Public Property AppID As String = ""
        Public Property AppVersion As String = ""
        Public Property CLIENTOS As String = ""
        Public Property DeviceName As String = ""
        Public Property MH_CODE As String = ""
        Public Property DO_CODE As String = ""
        Public Property US_CODE As String = ""
        ''' <summary>
        ''' PUNSLONO and memberId are separate properties; nothing here fills one from the other.
        ''' </summary>
        Public Property PUNSLONO As String = ""
        Public Property memberId As String = ""
        Public Property ptNo As String = ""
    End Class

End Namespace
