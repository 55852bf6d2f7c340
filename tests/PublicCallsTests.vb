''' <summary>
''' Tests three helpers that need no database: SHIPVIA's lookup of the first code starting with a
''' given prefix, WMS_UPS date formatting, and SaveShipment's log append.
''' </summary>
Public Class PublicCallsTests
    <Fact>
    Public Sub GetCarrierAndServiceReturnsFirstPrefixMatchOrEmpty()
        Dim shipvia As New SHIPVIA
        ' Z9 matches no code, so the scan reaches the Nothing entry, and the test expects an empty
        ' string rather than an exception.
        shipvia.shipviacode = New String() {"X1$UPS$03", "X1$FedEx$GROUND", "Y2$UPS$01", Nothing}
        Assert.Equal("X1$UPS$03", shipvia.getCarrierAndService("X1"))
        Assert.Equal("Y2$UPS$01", shipvia.getCarrierAndService("Y2"))
        Assert.Equal("", shipvia.getCarrierAndService("Z9"))
    End Sub

    <Fact>
    Public Sub GetDatePadsOneDigitMonthAndDay()
        Dim result As String = New WMS_UPS().getDate("3/7/2024")
        ' A one-digit month and day are expected to be padded to two digits, followed by a T and a
        ' two-digit time part.
        Assert.Matches("^2024-03-07T\d\d:\d\d:\d\d$", result)
        Assert.StartsWith("2024-11-23T", New WMS_UPS().getDate("11/23/2024"))
    End Sub

    <Fact>
    Public Sub WriteLogAppendsOneLinePerCall()
        Dim logPath As String = Path.GetFullPath("C:\Shipping\ECS\BatchShipLog.txt")
        ' Deleting the log first means the file holds only this test's lines, which shows that
        ' each WriteLOG call appends exactly one line.
        File.Delete(logPath)
        Dim saver As New SaveShipment
        saver.WriteLOG("first line")
        saver.WriteLOG("second line")
        Assert.Equal(New String() {"first line", "second line"}, File.ReadAllLines(logPath))
    End Sub
End Class
