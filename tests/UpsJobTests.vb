''' <summary>The UPS ship and void jobs, through the program's start and its public calls, against
''' the stand-ins.</summary>
<Collection("stand-ins")>
Public Class UpsJobTests
    Private Const GatewayUrl As String = "http://localhost/ECSAPI/Service.asmx"
    Private ReadOnly db As StandIns

    Public Sub New(ByVal standIns As StandIns)
        db = standIns
    End Sub

    Private Sub SeedPlant(ByVal plant As String, ByVal customer As String, ByVal batch As String, ByVal prefix As String)
        db.Exec("insert into XCARRIER_LOCATION (PLANT_ID, COMPANY, CONTACT, ADDRESS_LINE1, CITY, STATE, COUNTRY, ZIPCODE, PHONE) " &
                "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", plant, "Acme & Sons", "Ann", "1 Main St", "Springfield", "IL", "US", "62701", "555-0100")
        db.Exec("insert into XCARRIER_CARRIER (PLANT_ID, CARRIERID, CARRIER, ACCOUNT_NUMBER, USER_ID, PASSWORD) values (@p0, 2, 'UPS', @p1, 'u', 'p')",
                plant, "U" & plant)
        db.Exec("insert into " & prefix & "BATCH (BATCH_ID, CUSTOMER_ID) values (@p0, @p1)", batch, customer)
        db.Exec("insert into XCARRIER_SERVICELEVEL (PLANT_ID, COMPANY_ID, CARRIERID, CARRIER, SHIP_VIA_CODE, SERVICE_LEVEL_NAME, SERVICE_LEVEL_CODE) " &
                "values (@p0, @p1, 2, 'UPS', 'UG', 'Ground', '03')", plant, customer)
    End Sub

    Private Sub SeedShipmentRow(ByVal table As String, ByVal id As Integer, ByVal batch As String, ByVal plant As String,
                                ByVal customer As String, ByVal weight As Object)
        db.Exec("insert into " & table & " (ID, BATCHNO, PLANT_ID, CUSTOMER_ID, LOGIN_ID, STATUS, SHIPDATE, CARRIER, SERVICE, REQUESTNO, " &
                "WEIGHT, QTY, SHIPTOCONTACT, SHIPTOZIPCODE, SHIPTOCITY, SHIPTOCOUNTRY, REF1) " &
                "values (@p0, @p1, @p2, @p3, 7, 'Open', '2024-03-07', 'UPS', 'Ground', @p4, @p5, 1, 'Bob', '10001', 'New York', 'US', @p4)",
                id, batch, plant, customer, "R" & id, weight)
    End Sub

    <Theory>
    <InlineData(False, "XCARRIER_")>
    <InlineData(True, "XCARRIER_SUPPLIER_")>
    Public Sub ShipBatchShipsOpenUpsRowsAndRecordsGatewayError(ByVal supplier As Boolean, ByVal prefix As String)
        Dim plant As String = If(supplier, "P41", "P40")
        Dim batch As String = "B" & plant
        Dim firstId As Integer = If(supplier, 411, 401)
        SeedPlant(plant, "C" & plant, batch, prefix)
        SeedShipmentRow(prefix & "BATCH_SHIPMENTS", firstId, batch, plant, "C" & plant, 2.5)
        SeedShipmentRow(prefix & "BATCH_SHIPMENTS", firstId + 1, batch, plant, "C" & plant, 4)
        SeedShipmentRow(prefix & "BATCH_SHIPMENTS", firstId + 2, batch, plant, "C" & plant, Nothing)
        Dim rows As Func(Of DataRowCollection) = Function() db.Rows("select * from " & prefix & "BATCH_SHIPMENTS where BATCHNO = @p0 order by ID", batch)
        Dim output As String = db.RunProgram(StandIns.Request("SHIP", batch, plant, supplier),
            Function(request, printed) rows()(0)("STATUS").Equals("Shipped") AndAlso rows()(1)("STATUS").Equals("Shipped") AndAlso
                                       Not IsDBNull(rows()(2)("ERROR_DESC")))
        For i As Integer = 0 To 1
            Dim shipped As DataRow = rows()(i)
            Assert.True("Shipped".Equals(shipped("STATUS")), output)
            Assert.StartsWith("1ZU" & plant & "03", CStr(shipped("TRACKING_NO")))
            Assert.True(CDbl(shipped("FREIGHT")) > 0)
            Dim shipment As DataRow = db.Rows("select * from " & prefix & "SHIPMENTS where TRACKING_NUMBER = @p0", shipped("TRACKING_NO"))(0)
            Assert.Equal(CInt(shipped("ECS_SHIPPINGNO")), CInt(shipment("SHIPPING_NUM")))
            If supplier Then Assert.Equal("S9", shipment("SUPPLIER_ID"))
        Next
        Assert.Equal("Open", rows()(2)("STATUS"))
        Assert.Equal("Missing package weight", rows()(2)("ERROR_DESC"))
    End Sub

    Private Function ShipMiverelRow(ByVal id As Integer, ByVal batch As String) As DataRow
        db.Exec("insert into MIVEREL_DIMENSION (DIMENSION_ID, WEIGHT, LENGTH, WIDTH, HEIGHT) values (@p0, 3, 10, 8, 6)", id)
        db.Exec("insert into MIVEREL_BATCH_SHIPMENTS (ID, BATCHNO, PLANT_ID, CUSTOMER_ID, CARRIER, STATUS, SHIPDATE, DIMENSION_ID, " &
                "SHIPTOCONTACT, SHIPTOADDRESSLINE1, SHIPTOADDRESSLINE2, SHIPTOCITY, SHIPTOSTATE, SHIPTOZIPCODE, Qty, Item) " &
                "values (@p0, @p1, 'P50', 'C50', 'UPS', 'Open', '2024-03-07', @p0, 'Bob', 'Bob Smith', '2 Elm St', 'New York', 'NY', '10001', 1, 'W1')",
                id, batch)
        Dim ups As New WMS_UPS
        ups.d = db.Rows("select * from MIVEREL_BATCH_SHIPMENTS where ID = @p0", id)(0)
        ups.account.UPSAccount = "U50"
        ups.service = "03"
        ups.shippingurl = GatewayUrl
        ups.connectionstring = StandIns.ConnectionString
        ups.processShipment_SOAP()
        Return db.Rows("select * from MIVEREL_BATCH_SHIPMENTS where ID = @p0", id)(0)
    End Function

    <Fact>
    Public Sub ProcessShipmentSoapWritesTrackingFreightAndStatusToItsBatch()
        Dim row As DataRow = ShipMiverelRow(601, "M60")
        Assert.Equal("Processed", row("STATUS"))
        Assert.StartsWith("1ZU5003", CStr(row("TRACKING_NO")))
        ' 3 lb from the row's dimension at the gateway's Ground rate: 8.00 + 0.90 a pound.
        Assert.Equal(10.7, CDbl(row("FREIGHT")))
    End Sub

    <Fact>
    Public Sub CancelVoidsIssuedTrackingNumberAndRecordsVoidError()
        Dim issued As String = CStr(ShipMiverelRow(501, "M50S")("TRACKING_NO"))
        db.Exec("insert into MIVEREL_CARRIER (PLANT_ID, CARRIER, ACCOUNT_NUMBER, USER_ID, PASSWORD) values ('P50', 'UPS', 'U50', 'u', 'p')")
        db.Exec("insert into MIVEREL_SHIPMENTS (SHIPPING_NUM, PLANT_ID, COMPANY_ID, SHIPMENT_STATUS, STATUS_CODE, ACTIVE_SHIPMENT) " &
                "values (5002, 'P50', 'C50', 'Shipped', 'SPD', 1)")
        For Each row As Object() In {New Object() {502, issued, 5002}, New Object() {503, "1ZNOTISSUED", 5003}}
            db.Exec("insert into MIVEREL_BATCH_SHIPMENTS (ID, BATCHNO, PLANT_ID, CUSTOMER_ID, CARRIER, STATUS, TRACKING_NO, ECS_SHIPPINGNO, SHIPDATE) " &
                    "values (@p0, 'M50', 'P50', 'C50', 'UPS', 'Shipped', @p1, @p2, '2024-03-07')", row(0), row(1), row(2))
        Next
        Dim status As Func(Of Integer, Object) = Function(id) db.Rows("select STATUS from MIVEREL_BATCH_SHIPMENTS where ID = @p0", id)(0)(0)
        Dim output As String = db.RunProgram(StandIns.Request("CANCEL", "M50", "P50", False),
                                             Function(request, printed) Not status(502).Equals("Shipped") AndAlso Not status(503).Equals("Shipped"))
        Assert.True("Cancelled".Equals(status(502)), output)
        Dim shipment As DataRow = db.Rows("select * from MIVEREL_SHIPMENTS where SHIPPING_NUM = 5002")(0)
        Assert.Equal("Cancelled", shipment("SHIPMENT_STATUS"))
        Assert.Equal(0, CInt(shipment("ACTIVE_SHIPMENT")))
        Assert.Equal("Tracking number 1ZNOTISSUED was not issued by this gateway", status(503))
    End Sub

    <Fact>
    Public Sub OtherOperationIsRemovedAndRequestWithoutOperationStays()
        SeedPlant("P70", "C70", "B70", "XCARRIER_")
        db.Exec("update XCARRIER_SERVICELEVEL set SERVICE_LEVEL_NAME = 'None' where PLANT_ID = 'P70'")
        SeedShipmentRow("XCARRIER_BATCH_SHIPMENTS", 701, "B70", "P70", "C70", 2)
        Dim removedAt As DateTime = DateTime.MaxValue
        db.RunProgram(StandIns.Request("VOID", "B70", "P70", False),
                      Function(request, printed)
                          If Not File.Exists(request) AndAlso removedAt = DateTime.MaxValue Then removedAt = DateTime.Now
                          Return removedAt < DateTime.MaxValue AndAlso DateTime.Now > removedAt.AddSeconds(2)
                      End Function)
        Dim row As DataRow = db.Rows("select * from XCARRIER_BATCH_SHIPMENTS where ID = 701")(0)
        Assert.True(removedAt < DateTime.MaxValue)
        Assert.Equal("Open", row("STATUS"))
        Assert.True(IsDBNull(row("ERROR_DESC")))

        Dim kept As Boolean = False
        Dim output As String = db.RunProgram("<BatchRequest><BATCHID>B70</BATCHID></BatchRequest>",
                                             Function(request, printed)
                                                 kept = File.Exists(request)
                                                 Return printed.Contains("Error in reading xml")
                                             End Function)
        Assert.Contains("Error in reading xml", output)
        Assert.True(kept)
    End Sub
End Class
