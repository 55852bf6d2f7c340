' Stand-in for the shipping gateway, which can't be had on this machine. It takes the program's
' processRequest envelopes over HTTP (any path, POST), reads the carrier request inside by element
' names, and answers as the program reads the answers: a ship request gets a new tracking number
' and a freight from its own small rate table, or an Error naming what is missing; a void request
' voids a tracking number it issued and has not voided. It keeps the numbers it issued while it runs.
Public Class GatewayStandIn
    ' Base charge and charge a pound, by UPS service code or FedEx service type; others take the last row.
    Private Shared ReadOnly Rates As New Dictionary(Of String, Decimal()) From {
        {"01", {25D, 2.5D}}, {"02", {15D, 1.75D}}, {"03", {8D, 0.9D}}, {"12", {11D, 1.2D}}, {"PRIORITY_OVERNIGHT", {28D, 2.6D}},
        {"FEDEX_2_DAY", {16D, 1.8D}}, {"FEDEX_GROUND", {9D, 0.95D}}, {"", {10D, 1D}}}
    Private ReadOnly listener As New HttpListener
    Private ReadOnly issued As New Dictionary(Of String, Boolean)
    Private ReadOnly labels As String
    Private running As Long = 0

    Public Sub New(ByVal port As Integer)
        listener.Prefixes.Add("http://localhost:" & port & "/")
        labels = "http://localhost:" & port & "/labels/"
    End Sub

    Public Sub Start()
        listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptLoop)
        acceptThread.IsBackground = True
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub(state) Answer(context))
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim body As String
        Using reader As New StreamReader(context.Request.InputStream)
            body = reader.ReadToEnd()
        End Using
        Dim answer As String
        Try
            Dim request As New XmlDocument
            request.LoadXml(body)
            answer = Reply(request)
            context.Response.StatusCode = 200
        Catch ex As XmlException
            answer = "<Fault>" & Security.SecurityElement.Escape(ex.Message) & "</Fault>"
            context.Response.StatusCode = 500
        End Try
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ''' <summary>The text of the first element on the path of local names, "" where there is none.</summary>
    Private Shared Function Find(ByVal request As XmlDocument, ByVal ParamArray names() As String) As String
        Dim path As String = "/"
        For Each name As String In names
            path &= "/*[local-name()='" & name & "']"
        Next
        Dim node As XmlNode = request.SelectSingleNode(path)
        Return If(node Is Nothing, "", node.InnerText.Trim())
    End Function

    ''' <summary>UPS requests as UPS_Process and WMS_UPS write them, FedEx requests as WMS_FEDEX
    ''' writes them; both carriers get the same answers.</summary>
    Private Function Reply(ByVal request As XmlDocument) As String
        Dim voided As String = Nothing
        If request.SelectSingleNode("//*[local-name()='VoidShipmentRequest']") IsNot Nothing Then
            voided = Find(request, "VoidShipment", "ShipmentIdentificationNumber")
        ElseIf request.SelectSingleNode("//*[local-name()='DeleteShipmentRequest']") IsNot Nothing Then
            voided = Find(request, "TrackingId", "TrackingNumber")
        End If
        If voided IsNot Nothing Then Return "<VoidShipmentResponse><Response>" & Void(voided) & "</Response></VoidShipmentResponse>"
        If request.SelectSingleNode("//*[local-name()='ProcessShipmentRequest']") IsNot Nothing Then
            ' FedEx tracking numbers are 12 digits: 7946 and the running number.
            Return Ship(Find(request, "ClientDetail", "AccountNumber"), Find(request, "Recipient", "Address", "StreetLines"),
                        Find(request, "Recipient", "Address", "PostalCode"), Find(request, "RequestedShipment", "ServiceType"),
                        Find(request, "RequestedPackageLineItems", "Weight", "Value"), "7946", "FedEx")
        End If
        If request.SelectSingleNode("//*[local-name()='ShipmentRequest']") IsNot Nothing Then
            Dim account As String = Find(request, "Shipment", "Shipper", "ShipperNumber")
            Dim service As String = Find(request, "Shipment", "Service", "Code")
            Return Ship(account, Find(request, "ShipTo", "Address", "AddressLine"), Find(request, "ShipTo", "Address", "PostalCode"), service,
                        Find(request, "Package", "PackageWeight", "Weight"), "1Z" & account & service, "UPS")
        End If
        Return "<Response><Error><ErrorDescription>No ship or void request found</ErrorDescription></Error></Response>"
    End Function

    ''' <summary>Ships when account, the ship-to's first address line, postal code, service and a
    ''' weight above 0 are all given; the tracking number is the prefix and a running number, and the
    ''' answer names the carrier's label in one DOCUMENT.</summary>
    Private Function Ship(ByVal account As String, ByVal address As String, ByVal postalCode As String, ByVal service As String,
                          ByVal weightText As String, ByVal trackingPrefix As String, ByVal carrier As String) As String
        Dim weight As Decimal
        Dim missing As New List(Of String)
        If account = "" Then missing.Add("shipper account")
        If address = "" Then missing.Add("ship-to address")
        If postalCode = "" Then missing.Add("ship-to postal code")
        If service = "" Then missing.Add("service code")
        If Not Decimal.TryParse(weightText, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, weight) OrElse weight <= 0 Then
            missing.Add("package weight")
        End If
        If missing.Count > 0 Then
            Return "<ShipmentResponse><Response><Error><ErrorDescription>Missing " & String.Join(", ", missing) &
                   "</ErrorDescription></Error></Response></ShipmentResponse>"
        End If
        Dim rate As Decimal() = If(Rates.ContainsKey(service), Rates(service), Rates(""))
        Dim freight As String = Math.Round(rate(0) + rate(1) * weight, 2).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        Dim tracking As String = trackingPrefix & Interlocked.Increment(running).ToString("D8")
        SyncLock issued
            issued(tracking) = False
        End SyncLock
        Dim text As String = Security.SecurityElement.Escape(tracking)
        Return "<ShipmentResponse><Response><ResponseStatus>Success</ResponseStatus></Response><ShipmentResults>" &
               "<MasterTracking>" & text & "</MasterTracking><TrackingNumber>" & text & "</TrackingNumber>" &
               "<TotalFreight>USD" & freight & "</TotalFreight></ShipmentResults><DOCUMENTS><DOCUMENT><PROVIDER>" & carrier &
               "</PROVIDER><DOCUMENTTYPE>LABEL</DOCUMENTTYPE><DOCUMENTDESCRIPTION>Shipping label</DOCUMENTDESCRIPTION>" &
               "<NUMBEROFFOCUMENTS>1</NUMBEROFFOCUMENTS><DOCUMENTURL>" & labels & text & ".gif</DOCUMENTURL></DOCUMENT></DOCUMENTS></ShipmentResponse>"
    End Function

    ''' <summary>A Success status when the number was issued here and not voided yet (it is voided now),
    ''' else an Error saying why.</summary>
    Private Function Void(ByVal tracking As String) As String
        Dim problem As String = ""
        SyncLock issued
            If Not issued.ContainsKey(tracking) Then
                problem = "Tracking number " & tracking & " was not issued by this gateway"
            ElseIf issued(tracking) Then
                problem = "Tracking number " & tracking & " is already voided"
            Else
                issued(tracking) = True
            End If
        End SyncLock
        If problem = "" Then Return "<ResponseStatus>Success</ResponseStatus>"
        Return "<Error><ErrorDescription>" & Security.SecurityElement.Escape(problem) & "</ErrorDescription></Error>"
    End Function
End Class
