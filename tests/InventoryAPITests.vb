''' <summary>InventoryAPI (InventoryAPI/InventoryAPI.svc): the asset items of the goods received.</summary>
Public Class InventoryAPITests

    ''' <summary>
    ''' Only this one operation is tested, so the constant is the full path rather than a base.
    ''' </summary>
    Private Const Url As String = "/InventoryAPI/InventoryAPI.svc/v1/get_grn_asset_items"

    <Fact>
    Public Sub GrnAssetItemsOfTheHospitalInTheRange()
        Dim appToken = Unique("APP"), userToken = Unique("UT"), hospital = Unique("H"), bill = Unique("PU"), asset = Unique("IT"), other = Unique("IT")
        ' The app token and the user token share the app id EMRApp. A mismatched pair is refused,
        ' as the next test shows.
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) VALUES ('EMRApp', @p0)", appToken)
        Sql("INSERT INTO USERTOKEN (UT_APPID, UT_TOKEN, US_CODE) VALUES ('EMRApp', @p0, 'U1')", userToken)
        Sql("INSERT INTO MAINCATEGORY (MC_CODE, MCC_DESC) VALUES (@p0, 'EQUIPMENT')", asset)
        ' Only the first item has ITC_ASSET 'Y'. The purchase holds both items, yet the answer
        ' must list only the asset.
        Sql("INSERT INTO ITEM (IT_CODE, ITC_DESC, MC_CODE, ITC_ASSET) VALUES (@p0, 'ECG Machine', @p0, 'Y'), (@p1, 'Gloves', @p0, 'N')", asset, other)
        ' The bill date falls inside the November range and outside the December range queried
        ' below.
        Sql("INSERT INTO PURCHASEMAST (PU_SLNO, MH_CODE, PUD_BILLDATE, PUN_AMOUNT) VALUES (@p0, @p1, '2019-11-06', 2531)", bill, hospital)
        Sql("INSERT INTO PURCHASEDETL (PU_SLNO, IT_CODE, PDN_QTY, PDN_RATE, PDN_TAXAMT) VALUES (@p0, @p1, 2, 1200, 115), (@p0, @p2, 10, 1, 0)", bill, asset, other)
        Dim headers = New With {.appToken = appToken, .userToken = userToken}

        ' Dates are sent as day/month/year and the hospital code picks the bill's MH_CODE. The
        ' tokens travel as headers.
        Dim answer = Json("POST", Url, New With {.fromDate = "01/11/2019", .toDate = "30/11/2019", .hospitalCode = hospital}, headers)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Dim item = Assert.Single(answer("data")("itemList"))
        Assert.Equal("ECG Machine", item("itemName").ToString())
        ' The stored ISO bill date comes back in day/month/year form.
        Assert.Equal("06/11/2019", item("billDate").ToString())
        Assert.Empty(Json("POST", Url, New With {.fromDate = "01/12/2019", .toDate = "31/12/2019", .hospitalCode = hospital}, headers)("data")("itemList"))

        ' ISO text in fromDate is refused with its own message, which shows the service only reads
        ' day-first dates.
        Dim badDate = Json("POST", Url, New With {.fromDate = "2019-11-01", .toDate = "30/11/2019", .hospitalCode = hospital}, headers)
        Assert.Equal("Invalid From Date.", badDate("errorinfo")("message").ToString())
        ' An empty hospital code is refused even though the dates and tokens are valid.
        Dim noHospital = Json("POST", Url, New With {.fromDate = "01/11/2019", .toDate = "30/11/2019", .hospitalCode = ""}, headers)
        Assert.Equal("Invalid Hospital Code.", noHospital("errorinfo")("message").ToString())
        ' An app token that is not on file gives error code "101", compared as text.
        Dim badToken = Json("POST", Url, New With {.fromDate = "01/11/2019", .toDate = "30/11/2019", .hospitalCode = hospital}, New With {.appToken = "WRONG", .userToken = userToken})
        Assert.Equal("101", badToken("errorinfo")("code").ToString())
    End Sub

    <Fact>
    Public Sub TheUserTokenMustBeOfTheAppOfTheAppToken()
        ' Two apps each get their own user token. Only a pair belonging to the same app is
        ' accepted.
        Dim emrApp = Unique("APP"), emrUser = Unique("UT"), misApp = Unique("APP"), misUser = Unique("UT")
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) VALUES ('EMRApp', @p0), ('MISApp', @p1)", emrApp, misApp)
        Sql("INSERT INTO USERTOKEN (UT_APPID, UT_TOKEN, US_CODE) VALUES ('EMRApp', @p0, 'U1'), ('MISApp', @p1, 'U2')", emrUser, misUser)
        ' The hospital has no purchases; the first call only has to report success, so the tokens
        ' are what is being tested.
        Dim body = New With {.fromDate = "01/11/2019", .toDate = "30/11/2019", .hospitalCode = Unique("H")}
        Assert.True(Json("POST", Url, body, New With {.appToken = emrApp, .userToken = emrUser})("success").Value(Of Boolean))
        Assert.Equal("101", Json("POST", Url, body, New With {.appToken = misApp, .userToken = emrUser})("errorinfo")("code").ToString())
        Assert.Equal("101", Json("POST", Url, body, New With {.appToken = emrApp, .userToken = misUser})("errorinfo")("code").ToString())
    End Sub

End Class
