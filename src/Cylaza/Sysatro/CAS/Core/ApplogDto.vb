Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Where an entry was made from (APPLOG): the client machine and the module.
    ''' </summary>
    Partial Public Class ApplogDto
        Public Property APC_MACHINE As String = ""
        Public Property APC_MODULEFROM As String = ""
    End Class

End Namespace
