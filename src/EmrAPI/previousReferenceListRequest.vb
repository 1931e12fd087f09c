' The input for listing a patient's earlier references is a plain holder of patient, doctor,
' inpatient number, hospital, department and a check value. ipNo and dpCode start as empty
' strings, while the other fields start as Nothing. A consumer therefore sees "" for those two
' when unset and null for the rest.
Imports System
Namespace EmrAPI
   Public Class previousReferenceListRequest

    Private _patientId As String
      Public Property patientId() As String
         Get
            Return _patientId
         End Get
         Set(value As String)
            _patientId = value
         End Set
      End Property

      Private _doCode As String
      Public Property doCode() As String
         Get
            Return _doCode
         End Get
         Set(ByVal value As String)
            _doCode = value
         End Set
      End Property
      ''' <summary>
      ''' Defaults to "" rather than Nothing, so string comparisons on an unset value do not meet a
      ''' null.
      ''' </summary>
      Private _ipNo As String = ""
      Public Property ipNo() As String
         Get
            Return _ipNo
         End Get
         Set(ByVal value As String)
            _ipNo = value
         End Set
      End Property
      Private _hospitalCode As String
      Public Property hospitalCode() As String
         Get
            Return _hospitalCode
         End Get
         Set(ByVal value As String)
            _hospitalCode = value
         End Set
      End Property
      Private _dpCode As String = ""
      Public Property dpCode() As String
         Get
            Return _dpCode
         End Get
         Set(ByVal value As String)
            _dpCode = value
         End Set
      End Property
    ''' <summary>
    ''' No default, so an unset check value arrives as Nothing.
    ''' </summary>
    Private _check As String
    Public Property check() As String
      Get
        Return _check
      End Get
      Set(ByVal value As String)
        _check = value
      End Set
    End Property
  End Class
End Namespace
