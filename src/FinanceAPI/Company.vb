Namespace FinanceAPI
	' Branch, Ledger, CostCentre and Books are data contracts: their base must be serializable too.
	<Serializable>
	Public Class Model
		Public Sub New()

		End Sub
	End Class

	Public Class Company
		Inherits Model

		Public Property Code As Integer
		''' <summary>
		''' Text fields start as empty strings, not Nothing; Code starts at 0.
		''' </summary>
		Public Property Name As String = ""
		Public Property Shortname As String = ""
		Public Property Address1 As String = ""
		Public Property Address2 As String = ""
		Public Property Address3 As String = ""
	End Class
End Namespace
