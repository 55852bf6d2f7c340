''' <summary>What the SHIP job stores: the error on a row with no service level, and the shipment
''' that SaveShipment saves.</summary>
<Collection("stand-ins")>
Public Class ShipmentStoreTests
    ''' <summary>
    ''' Database fixture shared through the collection; each test keeps to its own IDs (30, 3101,
    ''' 3102, 9001).
    ''' </summary>
    Private ReadOnly db As StandIns

    Public Sub New(ByVal standIns As StandIns)
        db = standIns
    End Sub

    <Fact>
    Public Sub ShipRowWithoutServiceLevelGetsErrorTextInCallersDatabaseForPlantWithoutLocation()
        ' The plant P30 has no location row and no service levels, and this test host has no
        ' ConnectionString setting: the batch works in the database its caller names.
        db.SeedShipmentRow("XCARRIER_BATCH_SHIPMENTS", 30, "B30", "P30", "UPS", 2, "10001")
        ' Batch is driven directly: the caller sets connectionstring and loads the request into
        ' xml before calling statBatch.
        Dim batch As New Batch
        batch.connectionstring = StandIns.ConnectionString
        batch.xml.LoadXml(StandIns.Request("SHIP", "B30", "P30", False))
        batch.statBatch()
        ' A row with no service level is expected to get only this error text.
        Assert.Equal("Unable to get service level code", db.Rows("select ERROR_DESC from XCARRIER_BATCH_SHIPMENTS where ID = @p0", 30)(0)(0))
    End Sub

    ''' <summary>
    ''' Runs once against the XCARRIER_ tables with a weight of 2.50, and once against the
    ''' XCARRIER_SUPPLIER_ tables with an empty weight.
    ''' </summary>
    <Theory>
    <InlineData(False, "XCARRIER_", "2.50")>
    <InlineData(True, "XCARRIER_SUPPLIER_", "")>
    Public Sub SaveShipmentLinksPackageItemShipmentBatchRowAndShipRequest(ByVal supplier As Boolean, ByVal prefix As String, ByVal weight As String)
        ' XCARRIER_SHIPREQUESTMASTER has no prefix and is used by both cases, so each case needs
        ' its own batch ID and derived delivery number (R3101 or R3102) to avoid a clash.
        Dim batchId As Integer = If(supplier, 3102, 3101)
        Dim delivery As String = "R" & batchId
        db.Insert(prefix & "BATCH_SHIPMENTS", "ID", batchId, "BATCHNO", "B31", "STATUS", "Open")
        db.Insert("XCARRIER_SHIPREQUESTMASTER", "SHIPREQ_ID", delivery, "STATUS", "Open")
        Dim saver As New SaveShipment
        saver.connectionstring = StandIns.ConnectionString
        ' ISSupplier is a string: "TRUE" is expected to select the supplier tables, and an empty
        ' string the regular ones.
        saver.ISSupplier = If(supplier, "TRUE", "")
        saver.SUPPLIER_PLANTID = "S31"
        saver.BatchAutoID = batchId
        saver.DELIVERY_NUM = delivery
        saver.PLANT_ID = "P31"
        saver.COMPANY_ID = "C31"
        saver.LOGIN_ID = "7"
        saver.CREATED_ON = "2024-03-07"
        saver.CREATED_BY = "7"
        saver.TOTAL_WEIGHT = weight
        saver.TRACKING_NUMBER = "1ZTRACK" & batchId
        saver.PUBLISHED_FREIGHT = "12.40"
        saver.DISCOUNT_FREIGHT = "12.40"
        saver.XMLForDocs = New Xml.XmlDocument
        ' One call is expected to write the package, one package item and the shipment, put the
        ' shipping number on the batch row, and mark the ship request Shipped; the asserts below
        ' check each of these links.
        saver.SaveShipment()

        Assert.True(saver.ECSShippingNo > 0)
        Dim package As DataRow = db.Rows("select * from " & prefix & "PACKAGE_MASTER where HANDLING_UNIT = @p0", saver.HandlingUnit)(0)
        Assert.Equal(saver.ECSShippingNo, CInt(package("SHIPPING_NUM")))
        Assert.Equal(saver.TRACKING_NUMBER, package("TRACKING_NUM"))
        ' Val turns the weight into a number: "2.50" gives 2.5 and "" gives 0, so the supplier
        ' case expects a package weight of 0.
        Assert.Equal(Val(weight), CDbl(package("PACKAGE_WEIGHT")))
        Assert.Equal(1, db.Rows("select * from " & prefix & "PACKAGE_ITEMS where HANDLING_UNIT = @p0", saver.HandlingUnit).Count)
        Dim shipment As DataRow = db.Rows("select * from " & prefix & "SHIPMENTS where SHIPPING_NUM = @p0", saver.ECSShippingNo)(0)
        Assert.Equal(delivery, shipment("DELIVERY_NUM"))
        Assert.Equal(saver.TRACKING_NUMBER, shipment("TRACKING_NUMBER"))
        If supplier Then Assert.Equal("S31", shipment("SUPPLIER_ID"))
        Assert.Equal(saver.ECSShippingNo, CInt(db.Rows("select ECS_SHIPPINGNO from " & prefix & "BATCH_SHIPMENTS where ID = @p0", batchId)(0)(0)))
        Dim shipRequest As DataRow = db.Rows("select * from XCARRIER_SHIPREQUESTMASTER where SHIPREQ_ID = @p0", delivery)(0)
        Assert.Equal("Shipped", shipRequest("STATUS"))
        ' The request's freight is expected to come from the 12.40 set above; the published and
        ' discount values are equal, so either one satisfies this check.
        Assert.Equal(12.4, CDbl(shipRequest("FREIGHT")))
    End Sub

    <Fact>
    Public Sub SaveDocumentsWritesEachDocumentWithItsOwnUrlAndSkipsAnIncompleteOne()
        Dim answer As New Xml.XmlDocument
        ' The second document has no DOCUMENTTYPE and is expected to be skipped; the other two
        ' come from different providers.
        answer.LoadXml("<ShipmentResponse><DOCUMENTS>" &
            "<DOCUMENT><PROVIDER>UPS</PROVIDER><DOCUMENTTYPE>LABEL</DOCUMENTTYPE><DOCUMENTDESCRIPTION>Label</DOCUMENTDESCRIPTION>" &
            "<NUMBEROFFOCUMENTS>1</NUMBEROFFOCUMENTS><DOCUMENTURL>http://docs/label.gif</DOCUMENTURL></DOCUMENT>" &
            "<DOCUMENT><PROVIDER>UPS</PROVIDER><DOCUMENTDESCRIPTION>No type</DOCUMENTDESCRIPTION>" &
            "<NUMBEROFFOCUMENTS>1</NUMBEROFFOCUMENTS><DOCUMENTURL>http://docs/none.pdf</DOCUMENTURL></DOCUMENT>" &
            "<DOCUMENT><PROVIDER>ECS</PROVIDER><DOCUMENTTYPE>SLIP</DOCUMENTTYPE><DOCUMENTDESCRIPTION>Packing slip</DOCUMENTDESCRIPTION>" &
            "<NUMBEROFFOCUMENTS>1</NUMBEROFFOCUMENTS><DOCUMENTURL>http://docs/slip.pdf</DOCUMENTURL></DOCUMENT>" &
            "</DOCUMENTS></ShipmentResponse>")
        Dim saver As New SaveShipment
        ' SaveDocuments takes its connection from the str field, whereas SaveShipment uses
        ' connectionstring.
        saver.str = StandIns.ConnectionString
        saver.ECSShippingNo = 9001
        saver.SaveDocuments(answer)

        ' Ordering by description puts Label before Packing slip, so urls(0) and urls(1) below
        ' line up with those two documents.
        Dim documents As DataRowCollection = db.Rows("select DESCRIPTION from XCARRIER_SUPPLIER_SHIPMENT_DOCUMENTS where SHIPPING_NUM = @p0 order by DESCRIPTION", 9001)
        Assert.Equal(New Object() {"Label", "Packing slip"}, documents.Cast(Of DataRow).Select(Function(r) r(0)).ToArray())
        Dim urls As DataRowCollection = db.Rows("select DESCRIPTION, DOCUMENT_URL from XCARRIER_SUPPLIER_SHIPMENT_DOCUMENT_URLS where SHIPPING_NUM = @p0 order by DESCRIPTION", 9001)
        ' Two URL rows rather than three confirm that the skipped document left no URL row either.
        Assert.Equal(2, urls.Count)
        Assert.Equal("http://docs/label.gif", urls(0)("DOCUMENT_URL"))
        Assert.Equal("http://docs/slip.pdf", urls(1)("DOCUMENT_URL"))
    End Sub
End Class
