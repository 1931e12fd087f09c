' Declares a one-operation WCF contract. A RequestBody posted as bare JSON to
' /v1/get_grn_asset_items returns a ResponseData containing GRN asset item data.
Imports Cylaza.Sysatro.RestAPI.InventoryAPI
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace InventoryAPI

	<ServiceContract()>
Public Interface IInventoryAPI

		''' <summary>
		''' get grn_asset data
		''' </summary>
		<WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
			ResponseFormat:=WebMessageFormat.Json, _
			UriTemplate:="/v1/get_grn_asset_items")> _
		<OperationContract()> _
		Function getGRNAssetItemsList(ByVal requestBody As RequestBody) As ResponseData


	End Interface
End Namespace
