Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A health-package booking (PACKAGEBOOKING): Slno its serial, the package on BookDate at
    ''' MultiHospitalCode for the member Memberslno of the portal user PunSlno (patient Ptno, or a
    ''' new patient when Isnewpatient is "Y"), the package's default doctor and outlet, UserCode
    ''' who saves it, PrSlno the registration it made.
    ''' </summary>
    Partial Public Class PackageBookingDTO
        Inherits DTO

        Public Property Slno As String = ""
        Public Property PackageCode As String = ""
        Public Property BookDate As Date
        Public Property Ptno As String = ""
        Public Property Isnewpatient As String = ""
        Public Property PunSlno As String = ""
        Public Property Memberslno As String = ""
        Public Property DefDoctor As String = ""
        Public Property DefOutlet As String = ""
        Public Property PrSlno As String = ""
    End Class

End Namespace
