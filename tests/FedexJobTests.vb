''' <summary>The FedEx ship and void jobs through the program's start, against the stand-ins.</summary>
<Collection("stand-ins")>
Public Class FedexJobTests
    ''' <summary>
    ''' Database fixture that xUnit shares across the collection, so tests here don't run in
    ''' parallel but do see each other's rows; each test seeds its own IDs (801-803, 811-813) to
    ''' keep them apart.
    ''' </summary>
    Private ReadOnly db As StandIns

    Public Sub New(ByVal standIns As StandIns)
        db = standIns
    End Sub

    <Fact>
    Public Sub ShipBatchShipsFedExAndUpsRowsAndRecordsMissingPostalCode()
        ' One batch and plant with three rows: 801 and 802 differ only in carrier, and 803 has no
        ' postal code, so a single run covers both carriers and the missing-field error.
        db.SeedPlant("P80", "B80", "XCARRIER_")
        db.SeedShipmentRow("XCARRIER_BATCH_SHIPMENTS", 801, "B80", "P80", "FedEx", 3, "10001")
        db.SeedShipmentRow("XCARRIER_BATCH_SHIPMENTS", 802, "B80", "P80", "UPS", 3, "10001")
        db.SeedShipmentRow("XCARRIER_BATCH_SHIPMENTS", 803, "B80", "P80", "FedEx", 3, Nothing)
        ' Re-queries on each call, so every use sees the row as it is now rather than a copy taken
        ' at seeding.
        Dim row As Func(Of Integer, DataRow) = Function(id) db.Rows("select * from XCARRIER_BATCH_SHIPMENTS where ID = @p0", id)(0)
        ' The lambda describes the finished state the run is checked against: both good rows
        ' Shipped and row 803 holding error text. The returned output becomes the message of the
        ' first assertion.
        Dim output As String = db.RunProgram(StandIns.Request("SHIP", "B80", "P80", False),
            Function(request, printed) row(801)("STATUS").Equals("Shipped") AndAlso row(802)("STATUS").Equals("Shipped") AndAlso
                                       Not IsDBNull(row(803)("ERROR_DESC")))
        Dim fedex As DataRow = row(801)
        Assert.True("Shipped".Equals(fedex("STATUS")), output)
        ' Row 801 is expected to get a twelve-digit tracking number, while 802, on the other
        ' carrier, gets one with a fixed prefix.
        Assert.Matches("^\d{12}$", CStr(fedex("TRACKING_NO")))
        ' 3 lb at the gateway's FedEx Ground rate: 9.00 + 0.95 a pound.
        Assert.Equal(11.85, CDbl(fedex("FREIGHT")))
        ' The batch row's tracking number finds the shipment row that was written for it, and that
        ' row's SHIPPING_NUM must equal the batch row's ECS_SHIPPINGNO.
        Dim shipment As DataRow = db.Rows("select * from XCARRIER_SHIPMENTS where TRACKING_NUMBER = @p0", fedex("TRACKING_NO"))(0)
        Assert.Equal("FedEx", shipment("CARRIER_DESCRIPTION"))
        ' The account number is expected to be "F" followed by the plant ID.
        Assert.Equal("FP80", shipment("ACCOUNT_NUMBER"))
        Assert.Equal(CInt(fedex("ECS_SHIPPINGNO")), CInt(shipment("SHIPPING_NUM")))
        Assert.StartsWith("1ZUP8003", CStr(row(802)("TRACKING_NO")))
        ' A row with no postal code gets only error text and keeps its Open status.
        Assert.Equal("Missing ship-to postal code", row(803)("ERROR_DESC"))
        Assert.Equal("Open", row(803)("STATUS"))
    End Sub

    <Fact>
    Public Sub CancelVoidsFedExRowTheGatewayShipped()
        ' Row 811 is shipped directly through WMS_FEDEX rather than through the program, so its
        ' tracking number is one that was issued before the cancel batch refers to it.
        db.SeedShipmentRow("XCARRIER_BATCH_SHIPMENTS", 811, "B81", "P81", "FedEx", 2, "10001")
        Dim fedex As New WMS_FEDEX
        fedex.d = db.Rows("select * from XCARRIER_BATCH_SHIPMENTS where ID = @p0", 811)(0)
        ' A one-column row built by a select supplies the service level code that
        ' processShipment_SOAP reads from s.
        fedex.s = db.Rows("select @p0 as SERVICE_LEVEL_CODE", "FEDEX_GROUND")(0)
        fedex.account.FedExAccount = "F81"
        fedex.fbatchid = "B81"
        fedex.connectionstring = StandIns.ConnectionString
        fedex.shippingurl = StandIns.GatewayUrl
        fedex.processShipment_SOAP()
        ' Reads back the tracking number that processShipment_SOAP stored on row 811, so it can be
        ' reused in the cancel batch.
        Dim issued As Object = db.Rows("select TRACKING_NO from XCARRIER_BATCH_SHIPMENTS where ID = @p0", 811)(0)(0)
        ' Row 812 carries that issued number and row 813 a number that was never issued, so one
        ' run covers both an accepted void and a refused one.
        db.SeedCancelBatch("M81", "FedEx", New Object() {812, issued}, New Object() {813, "794699999999"})
        Dim status As Func(Of Integer, Object) = Function(id) db.Rows("select STATUS from MIVEREL_BATCH_SHIPMENTS where ID = @p0", id)(0)(0)
        ' The finished state is that neither row is still Shipped, whichever way its void turned
        ' out.
        Dim output As String = db.RunProgram(StandIns.Request("CANCEL", "M81", "P50", False),
                                             Function(request, printed) Not status(812).Equals("Shipped") AndAlso Not status(813).Equals("Shipped"))
        Assert.True("Cancelled".Equals(status(812)), output)
        Dim shipmentStatus As Func(Of Integer, Object) = Function(number) db.Rows("select SHIPMENT_STATUS from MIVEREL_SHIPMENTS where SHIPPING_NUM = @p0", number)(0)(0)
        ' The accepted void is expected to cancel its shipment, number 5812, as well as the batch
        ' row.
        Assert.Equal("Cancelled", shipmentStatus(5812))
        ' A refused void leaves its shipment shipped.
        Assert.Equal("Tracking number 794699999999 was not issued by this gateway", status(813))
        Assert.Equal("Shipped", shipmentStatus(5813))
    End Sub
End Class
