''' <summary>The UPS ship and void jobs, through the program's start and its public calls, against
''' the stand-ins.</summary>
<Collection("stand-ins")>
Public Class UpsJobTests
    Private ReadOnly db As StandIns

    Public Sub New(ByVal standIns As StandIns)
        db = standIns
    End Sub

    <Theory>
    <InlineData(False, "XCARRIER_")>
    <InlineData(True, "XCARRIER_SUPPLIER_")>
    Public Sub ShipBatchShipsOpenUpsRowsAndRecordsGatewayError(ByVal supplier As Boolean, ByVal prefix As String)
        ' The two theory cases use different plants, batches and IDs, so the supplier run never
        ' sees the other run's rows.
        Dim plant As String = If(supplier, "P41", "P40")
        Dim batch As String = "B" & plant
        Dim firstId As Integer = If(supplier, 411, 401)
        db.SeedPlant(plant, batch, prefix)
        db.SeedShipmentRow(prefix & "BATCH_SHIPMENTS", firstId, batch, plant, "UPS", 2.5, "10001")
        db.SeedShipmentRow(prefix & "BATCH_SHIPMENTS", firstId + 1, batch, plant, "UPS", 4, "10001")
        ' A row with no weight must not ship: the test expects it to stay Open with an error while
        ' the two weighted rows ship.
        db.SeedShipmentRow(prefix & "BATCH_SHIPMENTS", firstId + 2, batch, plant, "UPS", Nothing, "10001")
        ' Queried afresh on each call so the polling sees the program's latest writes; ordered by
        ' ID so indexes 0, 1 and 2 are firstId, firstId + 1 and firstId + 2.
        Dim rows As Func(Of DataRowCollection) = Function() db.Rows("select * from " & prefix & "BATCH_SHIPMENTS where BATCHNO = @p0 order by ID", batch)
        Dim folder As String = ""
        Dim output As String = db.RunProgram(StandIns.Request("SHIP", batch, plant, supplier),
            Function(request, printed)
                ' RunProgram makes a new folder per run, and the request file's path is the only
                ' way the test learns it.
                folder = Path.GetDirectoryName(request)
                ' Waiting for the third row's error too makes sure all three rows were handled
                ' before the program is stopped.
                Return rows()(0)("STATUS").Equals("Shipped") AndAlso rows()(1)("STATUS").Equals("Shipped") AndAlso
                       Not IsDBNull(rows()(2)("ERROR_DESC"))
            End Function)
        ' The response log of the first row (REF1 "R" & ID) holds the gateway's answer, not the request
        ' with the account's password.
        Dim responseLog As String = File.ReadAllText(Path.Combine(folder, "c:\Shipping\xml\response_R" & firstId & "_.xml"))
        Assert.Contains(CStr(rows()(0)("TRACKING_NO")), responseLog)
        Assert.DoesNotContain("<v1:Password>", responseLog)
        For i As Integer = 0 To 1
            Dim shipped As DataRow = rows()(i)
            Assert.True("Shipped".Equals(shipped("STATUS")), output)
            ' The account is "U" & plant and the Ground service code is "03", so plant P40 gives
            ' tracking numbers starting "1ZUP4003".
            Assert.StartsWith("1ZU" & plant & "03", CStr(shipped("TRACKING_NO")))
            Assert.True(CDbl(shipped("FREIGHT")) > 0)
            ' The shipment is found by the batch row's tracking number, and its SHIPPING_NUM must
            ' be the number written back to the batch row.
            Dim shipment As DataRow = db.Rows("select * from " & prefix & "SHIPMENTS where TRACKING_NUMBER = @p0", shipped("TRACKING_NO"))(0)
            Assert.Equal(CInt(shipped("ECS_SHIPPINGNO")), CInt(shipment("SHIPPING_NUM")))
            ' Both theory cases look in the XCARRIER_SUPPLIER_ table, and exactly one label link
            ' per shipment is expected.
            Assert.Equal(1, db.Rows("select * from XCARRIER_SUPPLIER_SHIPMENT_DOCUMENT_URLS where SHIPPING_NUM = @p0 and DOCUMENT_URL = @p1",
                                    shipment("SHIPPING_NUM"), "http://localhost:80/labels/" & CStr(shipped("TRACKING_NO")) & ".gif").Count)
            ' S9 comes from SUPPLIER_PLANTID, which Request always sends.
            If supplier Then Assert.Equal("S9", shipment("SUPPLIER_ID"))
        Next
        Assert.Equal("Open", rows()(2)("STATUS"))
        Assert.Equal("Missing package weight", rows()(2)("ERROR_DESC"))
    End Sub

    ''' <summary>
    ''' Ships one MIVEREL row by calling WMS_UPS directly rather than through the program; the
    ''' dimension row shares the row's ID and gives a weight of 3, and the row is read again
    ''' afterwards so the result shows what processShipment_SOAP wrote.
    ''' </summary>
    Private Function ShipMiverelRow(ByVal id As Integer, ByVal batch As String) As DataRow
        db.Insert("MIVEREL_DIMENSION", "DIMENSION_ID", id, "WEIGHT", 3, "LENGTH", 10, "WIDTH", 8, "HEIGHT", 6)
        db.Insert("MIVEREL_BATCH_SHIPMENTS", "ID", id, "BATCHNO", batch, "PLANT_ID", "P50", "CUSTOMER_ID", "C50", "CARRIER", "UPS",
                  "STATUS", "Open", "SHIPDATE", "2024-03-07", "DIMENSION_ID", id, "SHIPTOCONTACT", "Bob", "SHIPTOADDRESSLINE1", "Bob Smith",
                  "SHIPTOADDRESSLINE2", "2 Elm St", "SHIPTOCITY", "New York", "SHIPTOSTATE", "NY", "SHIPTOZIPCODE", "10001", "Qty", 1, "Item", "W1")
        Dim ups As New WMS_UPS
        ' The row is read from the database rather than built in memory, so it carries the table's
        ' real columns.
        ups.d = db.Rows("select * from MIVEREL_BATCH_SHIPMENTS where ID = @p0", id)(0)
        ups.account.UPSAccount = "U50"
        ups.service = "03"
        ups.shippingurl = StandIns.GatewayUrl
        ups.connectionstring = StandIns.ConnectionString
        ups.processShipment_SOAP()
        Return db.Rows("select * from MIVEREL_BATCH_SHIPMENTS where ID = @p0", id)(0)
    End Function

    <Fact>
    Public Sub ProcessShipmentSoapWritesTrackingFreightAndStatusToItsBatch()
        Dim row As DataRow = ShipMiverelRow(601, "M60")
        Assert.Equal("Processed", row("STATUS"))
        ' Account U50 and service 03 give the prefix "1ZU5003".
        Assert.StartsWith("1ZU5003", CStr(row("TRACKING_NO")))
        ' 3 lb from the row's dimension at the gateway's Ground rate: 8.00 + 0.90 a pound.
        Assert.Equal(10.7, CDbl(row("FREIGHT")))
    End Sub

    <Fact>
    Public Sub CancelVoidsIssuedTrackingNumberAndRecordsVoidError()
        ' Shipping row 501 in its own batch M50S first gets a number the gateway really issued,
        ' which row 502 then voids; rows 503 and 504 carry numbers it never issued.
        Dim issued As String = CStr(ShipMiverelRow(501, "M50S")("TRACKING_NO"))
        ' Three voids in one run: each must free its connection to the gateway for the next.
        db.SeedCancelBatch("M50", "UPS", New Object() {502, issued}, New Object() {503, "1ZNOTISSUED"}, New Object() {504, "1ZNOTISSUED4"})
        ' A refused void writes its message into STATUS, so this one column shows both outcomes.
        Dim status As Func(Of Integer, Object) = Function(id) db.Rows("select STATUS from MIVEREL_BATCH_SHIPMENTS where ID = @p0", id)(0)(0)
        Dim output As String = db.RunProgram(StandIns.Request("CANCEL", "M50", "P50", False),
                                             Function(request, printed) Not {502, 503, 504}.Any(Function(id) status(id).Equals("Shipped")))
        Assert.True("Cancelled".Equals(status(502)), output)
        ' 5502 is 5000 + 502, the shipment number SeedCancelBatch gave row 502.
        Dim shipment As DataRow = db.Rows("select * from MIVEREL_SHIPMENTS where SHIPPING_NUM = @p0", 5502)(0)
        Assert.Equal("Cancelled", shipment("SHIPMENT_STATUS"))
        Assert.Equal(0, CInt(shipment("ACTIVE_SHIPMENT")))
        Assert.Equal("Tracking number 1ZNOTISSUED was not issued by this gateway", status(503))
        Assert.Equal("Tracking number 1ZNOTISSUED4 was not issued by this gateway", status(504))
        ' A refused void leaves its shipment shipped and active.
        Dim refused As DataRow = db.Rows("select * from MIVEREL_SHIPMENTS where SHIPPING_NUM = @p0", 5503)(0)
        ' 5503 belongs to row 503, whose void was refused.
        Assert.Equal("Shipped", refused("SHIPMENT_STATUS"))
        Assert.Equal(1, CInt(refused("ACTIVE_SHIPMENT")))
    End Sub

    <Fact>
    Public Sub OtherOperationIsRemovedAndRequestWithoutOperationOrWithLockedFileStaysWithoutRunning()
        db.SeedPlant("P70", "B70", "XCARRIER_")
        db.Exec("delete from XCARRIER_SERVICELEVEL where PLANT_ID = @p0", "P70")
        db.SeedShipmentRow("XCARRIER_BATCH_SHIPMENTS", 701, "B70", "P70", "UPS", 2, "10001")
        Dim removedAt As DateTime = DateTime.MaxValue
        ' VOID is not an operation the program runs, so the request file must be removed while row
        ' 701 stays untouched.
        db.RunProgram(StandIns.Request("VOID", "B70", "P70", False),
                      Function(request, printed)
                          ' Notes the first poll at which the file is gone, then lets the program
                          ' run 2 more seconds so any late work on row 701 would show in the
                          ' asserts below.
                          If Not File.Exists(request) AndAlso removedAt = DateTime.MaxValue Then removedAt = DateTime.Now
                          Return removedAt < DateTime.MaxValue AndAlso DateTime.Now > removedAt.AddSeconds(2)
                      End Function)
        Dim row As DataRow = db.Rows("select * from XCARRIER_BATCH_SHIPMENTS where ID = @p0", 701)(0)
        Assert.True(removedAt < DateTime.MaxValue)
        Assert.Equal("Open", row("STATUS"))
        Assert.True(IsDBNull(row("ERROR_DESC")))

        Dim kept As Boolean = False
        Dim firstError As DateTime = DateTime.MaxValue
        Dim untilErrorAndFourSeconds As Func(Of String, String, Boolean) =
            Function(request, printed)
                ' Overwritten on every poll, so it tells whether the file still existed at the
                ' last check before the program was stopped.
                kept = File.Exists(request)
                If printed.Contains("Error in reading xml") AndAlso firstError = DateTime.MaxValue Then firstError = DateTime.Now
                Return firstError < DateTime.MaxValue AndAlso DateTime.Now > firstError.AddSeconds(4)
            End Function
        ' A request without an OPERATION tag.
        Dim output As String = db.RunProgram("<BatchRequest><BATCHID>B70</BATCHID></BatchRequest>", untilErrorAndFourSeconds)
        Assert.True(kept)
        ' The request is tried again every 3 seconds, not in a busy loop.
        Assert.InRange(Text.RegularExpressions.Regex.Matches(output, "Error in reading xml").Count, 1, 3)

        ' A request whose file cannot be removed does not run, or it would run again on every pass.
        Dim locked As String = Nothing
        ' The lambda is reused, so its first-error time must be cleared for the second run.
        firstError = DateTime.MaxValue
        Try
            output = db.RunProgram(StandIns.Request("CANCEL", "M70", "P70", False), untilErrorAndFourSeconds,
                                   Sub(request)
                                       locked = request
                                       ' Marks the file immutable before the program starts, so it
                                       ' cannot be deleted; chattr needs root.
                                       Process.Start("chattr", "+i """ & request & """").WaitForExit()
                                   End Sub)
        Finally
            ' Clears the flag so the file can be removed later; locked stays Nothing if
            ' beforeStart never ran.
            Process.Start("chattr", "-i """ & locked & """").WaitForExit()
        End Try
        Assert.True(kept)
        ' This message missing shows the cancel never started even though the request itself was
        ' well formed.
        Assert.DoesNotContain("Entered in Cancel method", output)
        Assert.InRange(Text.RegularExpressions.Regex.Matches(output, "Error in reading xml").Count, 1, 3)
    End Sub

    <Theory>
    <InlineData("SHIP", "Error in batch B72: ")>
    <InlineData("CANCEL", "Error in cancel batch B72: ")>
    Public Sub RequestMissingATagPrintsTheBatchError(ByVal operation As String, ByVal printedError As String)
        ' Dropping the BATCHDESC tag makes the request miss a tag, and each operation prints its
        ' own error prefix with the batch ID.
        Dim output As String = db.RunProgram(StandIns.Request(operation, "B72", "P72", False).Replace("<BATCHDESC></BATCHDESC>", ""),
                                             Function(request, printed) printed.Contains(printedError))
        Assert.Contains(printedError, output)
    End Sub
End Class
