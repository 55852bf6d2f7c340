''' <summary>
''' Builds FedEx ship and delete-shipment requests wrapped in the gateway's processRequest envelope,
''' posts them to shippingurl and records the result. Callers set the public fields before each
''' call. Every failure is caught and printed; nothing is thrown to the caller.
''' </summary>
Public Class WMS_FEDEX
    ''' <summary>
    ''' The batch row being shipped or voided. Every method reads its columns by name, so a row
    ''' lacking one of them throws inside the caller's Try and stops that shipment.
    ''' </summary>
    Public d As DataRow
    ''' <summary>
    ''' Read only for SERVICE_LEVEL_CODE, which is sent as the FedEx ServiceType. The service field
    ''' below is what gets stored on the batch row and in the saved shipment.
    ''' </summary>
    Public s As DataRow
    Public service As String = ""
    ''' <summary>
    ''' Party sends this address as the Shipper, and Save copies it into both the ship-from and the
    ''' shipper fields.
    ''' </summary>
    Public plant As New PLANTADDRESS
    Public account As New Accounts
    Public ID As String = ""
    Public fbatchid As String = ""
    Public fPLANTID As String = ""
    Public connectionstring As String = ""
    Public shippingurl As String = ""
    Public SUPPLIER_PLANTID As String = ""
    ''' <summary>
    ''' Must be set before voidShipment_SOAP is called. It is both the number deleted and a
    ''' condition of the batch-row update there.
    ''' </summary>
    Public TrackingNo As String = ""

    ''' <summary>
    ''' Ships the batch row d as one package of d("WEIGHT") pounds with the service type in s. On an
    ''' Error in the answer its text goes to the row's ERROR_DESC; otherwise the shipment is saved and
    ''' the row marked Shipped with its tracking number and freight.
    ''' </summary>
    Public Sub processShipment_SOAP()
        ' Anything thrown here, whether by the gateway, XML parsing or a missing column, ends in
        ' the Catch below, which only prints it. The batch row then keeps its previous status.
        Try
            Dim weight As String = Text(d("WEIGHT"))
            ' The v prefix is not bound here, so the text becomes well-formed XML only once Post
            ' places it inside the envelope that binds v. ShipTimestamp is the local clock with no
            ' offset, and the package count is fixed at one.
            Dim request As String = "<v:ProcessShipmentRequest>" & Credentials() &
                "<v:TransactionDetail><v:CustomerTransactionId>" & UPS_Process.XmlText(d("REQUESTNO")) & "</v:CustomerTransactionId></v:TransactionDetail>" &
                "<v:RequestedShipment><v:ShipTimestamp>" & Date.Now.ToString("yyyy-MM-ddTHH:mm:ss") & "</v:ShipTimestamp>" &
                "<v:DropoffType>REGULAR_PICKUP</v:DropoffType><v:ServiceType>" & UPS_Process.XmlText(s("SERVICE_LEVEL_CODE")) & "</v:ServiceType>" &
                "<v:PackagingType>YOUR_PACKAGING</v:PackagingType>" &
                Party("Shipper", plant.contact, plant.company, plant.Phone, plant.streetAddress1, plant.streetAddress2, plant.city, plant.state, plant.zipcode, plant.country) &
                Party("Recipient", d("SHIPTOCONTACT"), d("SHIPTOCOMPANY"), d("SHIPTOPHONE"), d("SHIPTOADDRESSLINE1"), d("SHIPTOADDRESSLINE2"),
                      d("SHIPTOCITY"), d("SHIPTOSTATE"), d("SHIPTOZIPCODE"), d("SHIPTOCOUNTRY")) &
                "<v:ShippingChargesPayment><v:PaymentType>SENDER</v:PaymentType><v:Payor><v:ResponsibleParty><v:AccountNumber>" &
                UPS_Process.XmlText(account.FedExAccount) & "</v:AccountNumber></v:ResponsibleParty></v:Payor></v:ShippingChargesPayment>" &
                "<v:LabelSpecification><v:LabelFormatType>COMMON2D</v:LabelFormatType><v:ImageType>PNG</v:ImageType></v:LabelSpecification>" &
                "<v:PackageCount>1</v:PackageCount><v:RequestedPackageLineItems><v:SequenceNumber>1</v:SequenceNumber>" &
                "<v:Weight><v:Units>LB</v:Units><v:Value>" & UPS_Process.XmlText(weight) & "</v:Value></v:Weight>" &
                "</v:RequestedPackageLineItems></v:RequestedShipment></v:ProcessShipmentRequest>"
            ' The tname names this request to the gateway: batch "B7" and row ID 42 give
            ' "XCARRIER_FEDEX_B7_42.xml".
            Dim answer As XmlDocument = Post(request, "XCARRIER_FEDEX_" & fbatchid & "_" & Text(d("ID")) & ".xml")
            ' GetElementsByTagName compares the qualified name, so only an element named exactly
            ' Error, with no prefix, counts. The text of the first match, including all its
            ' descendants, becomes ERROR_DESC, and Save is skipped.
            If answer.GetElementsByTagName("Error").Count > 0 Then
                Execute("update XCARRIER_BATCH_SHIPMENTS set ERROR_DESC=@errordesc where batchno=@batchno and ID=@id",
                        "@errordesc", answer.GetElementsByTagName("Error")(0).InnerText, "@batchno", fbatchid, "@id", d("ID"))
                Return
            End If
            ' If the answer has no TrackingNumber element, the indexer yields Nothing and
            ' InnerText throws. The Catch prints that, and nothing is saved or updated.
            Dim trackno As String = answer.GetElementsByTagName("TrackingNumber")(0).InnerText
            Dim freight As String = ""
            If answer.GetElementsByTagName("TotalFreight").Count > 0 Then
                ' A TotalFreight of "USD23.40" gives "23.40". Without the element, freight stays
                ' "" and is saved that way.
                freight = answer.GetElementsByTagName("TotalFreight")(0).InnerText.Replace("USD", "")
            End If
            ' Save runs before the batch-row update, so a failure inside it leaves the row
            ' unshipped. A failure of the update that follows is only printed, after the shipment
            ' is already saved.
            Save(trackno, freight, weight, answer)
            Execute("update XCARRIER_BATCH_SHIPMENTS set carrier='FedEx', service=@service, ERROR_DESC='', Tracking_No=@trackno, Freight=@freight, status='Shipped' where batchno=@batchno and ID=@id",
                    "@service", service, "@trackno", trackno, "@freight", freight, "@batchno", fbatchid, "@id", d("ID"))
        Catch ex As Exception
            Console.WriteLine("FedEx shipment failed at ID " & Text(d("ID")) & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the FedEx shipment TrackingNo, then writes Cancelled, or the answer's error
    ''' description, to the MIVEREL_BATCH_SHIPMENTS row d and, when cancelled, marks its
    ''' MIVEREL_SHIPMENTS row cancelled and inactive, as WMS_UPS.voidShipment_SOAP does.
    ''' </summary>
    Public Sub voidShipment_SOAP()
        ' As in processShipment_SOAP, a failed post or parse is printed and neither table is
        ' touched.
        Try
            Dim request As String = "<v:DeleteShipmentRequest>" & Credentials() &
                "<v:TrackingId><v:TrackingIdType>FEDEX</v:TrackingIdType><v:TrackingNumber>" & UPS_Process.XmlText(TrackingNo) &
                "</v:TrackingNumber></v:TrackingId><v:DeletionControl>DELETE_ALL_PACKAGES</v:DeletionControl></v:DeleteShipmentRequest>"
            Dim answer As XmlDocument = Post(request, "XCARRIER_FEDEX_VOID_" & Text(d("BatchNo")) & ".xml")
            Dim status As String = "Cancelled"
            ' The path has no namespace and starts at the root, so error text is taken only from
            ' an answer rooted at VoidShipmentResponse with Response/Error/ErrorDescription
            ' beneath it. Any other answer that parses keeps the status Cancelled.
            Dim errorText As XmlNode = answer.SelectSingleNode("/VoidShipmentResponse/Response/Error/ErrorDescription")
            If errorText IsNot Nothing Then status = errorText.InnerText
            ' On failure, the error description itself is stored as the status. The tracking_no
            ' condition limits the update to the row holding this TrackingNo.
            Execute("update MIVEREL_BATCH_SHIPMENTS set [Status]=@status where batchno=@batchno and ID=@id and tracking_no=@trackingno",
                    "@status", status, "@batchno", d("batchno"), "@id", d("ID"), "@trackingno", TrackingNo)
            If status <> "Cancelled" Then Return
            ' The single @now parameter fills both date columns, so both get the same instant. The
            ' shipment is found through the batch row's ECS_SHIPPINGNO, PLANT_ID and CUSTOMER_ID.
            Execute("UPDATE MIVEREL_SHIPMENTS SET SHIPMENT_STATUS='Cancelled',[STATUS_CODE]='CAN',ACTIVE_SHIPMENT=0,SHIP_CANCELLED_DATE=@now,UPDATED_ON=@now WHERE SHIPPING_NUM=@shippingnum and PLANT_ID=@plantid and COMPANY_ID=@companyid",
                    "@now", Date.Now, "@shippingnum", d("ECS_SHIPPINGNO"), "@plantid", d("PLANT_ID"), "@companyid", d("CUSTOMER_ID"))
        Catch ex As Exception
            Console.WriteLine("FedEx void failed for " & TrackingNo & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>Saves the shipment through SaveShipment as UPS_Process saves its own.</summary>
    Private Sub Save(ByVal trackno As String, ByVal freight As String, ByVal weight As String, ByVal answer As XmlDocument)
        Dim objSaveShipment As New SaveShipment
        With objSaveShipment
            ' This takes the raw row value, DBNull included, while every other row column passes
            ' through Text.
            .BatchAutoID = d("ID")
            .DELIVERY_NUM = Text(d("REQUESTNO"))
            .FEEDERSYSTEM_NAME = "Manual"
            .CREATED_ON = Text(d("SHIPDATE"))
            .SHIP_DATE = .CREATED_ON
            .CARRIER_DESCRIPTION = "FedEx"
            ' A delivery number starting with PW yields its third and fourth characters, so
            ' "PW12-889" gives "12"; anything else gives "DN". A PW number shorter than four
            ' characters makes Substring throw, which ends the shipment in processShipment_SOAP's
            ' Catch before the row is marked.
            .ORDER_TYPE = If(.DELIVERY_NUM.StartsWith("PW"), .DELIVERY_NUM.Substring(2, 2), "DN")
            .SERVICE_LEVEL_NAME = service
            .PO = Text(d("PO"))
            .INVOICE = Text(d("INVOICENO"))
            .REFERENCE1 = Text(d("REF1"))
            .REFERENCE2 = Text(d("REF2"))
            .CUSTOMEVALUE = Text(d("UNITVALUE"))
            .PAYMENT_TERM = "Sender"
            .PAYMENT_CODE = "Sender"
            .SHIPTO_COMPANY = Text(d("SHIPTOCOMPANY"))
            .SHIPTO_CONTACT = Text(d("SHIPTOCONTACT"))
            .SHIPTO_ADDRESSLINE1 = Text(d("SHIPTOADDRESSLINE1"))
            .SHIPTO_ADDRESSLINE2 = Text(d("SHIPTOADDRESSLINE2"))
            .SHIPTO_ADDRESSLINE3 = Text(d("SHIPTOADDRESSLINE3"))
            .SHIPTO_CITY = Text(d("SHIPTOCITY"))
            .SHIPTO_STATE = Text(d("SHIPTOSTATE"))
            .SHIPTO_COUNTRY = Text(d("SHIPTOCOUNTRY"))
            .SHIPTO_ZIPCODE = Text(d("SHIPTOZIPCODE"))
            .SHIPTO_PHONE = Text(d("SHIPTOPHONE"))
            .SHIPTO_EMAIL = Text(d("SHIPTOEMAIL"))
            .COMPANY_ID = Text(d("CUSTOMER_ID"))
            .PLANT_ID = Text(d("PLANT_ID"))
            .PLANT_NAME = Text(d("PLANT_NAME"))
            .CREATED_BY = Text(d("LOGIN_ID"))
            .LOGIN_ID = .CREATED_BY
            .SHIPFROM_COMPANY = plant.company
            .SHIPFROM_CONTACT = plant.contact
            .SHIPFROM_ADDRESSLINE1 = plant.streetAddress1
            .SHIPFROM_ADDRESSLINE2 = plant.streetAddress2
            .SHIPFROM_CITY = plant.city
            .SHIPFROM_STATE = plant.state
            .SHIPFROM_COUNTRY = plant.country
            .SHIPFROM_ZIPCODE = plant.zipcode
            .SHIPFROM_PHONE = plant.Phone
            .SHIPPER_COMPANY = plant.company
            .SHIPPER_CONTACT = plant.contact
            .SHIPPER_ADDRESSLINE1 = plant.streetAddress1
            .SHIPPER_ADDRESSLINE2 = plant.streetAddress2
            .SHIPPER_CITY = plant.city
            .SHIPPER_STATE = plant.state
            .SHIPPER_COUNTRY = plant.country
            .SHIPPER_ZIPCODE = plant.zipcode
            .SHIPPER_PHONE = plant.Phone
            .ACCOUNT_NUMBER = account.FedExAccount
            .TOTAL_WEIGHT = weight
            .ACTIVE_SHIPMENT = "true"
            .SHIPMENT_STATUS = "Shipped"
            .STATUS_CODE = "SPD"
            .POD_STATUS = "Shipped"
            .TRACKING_NUMBER = trackno
            ' Published and discount freight are the same TotalFreight figure, or "" when the
            ' answer had none.
            .PUBLISHED_FREIGHT = freight
            .DISCOUNT_FREIGHT = freight
            .connectionstring = connectionstring
            .SUPPLIER_PLANTID = SUPPLIER_PLANTID
            .XMLForDocs = answer
            .SaveShipment()
        End With
    End Sub

    ''' <summary>Web authentication (parent and user), client detail and version of both requests.</summary>
    Private Function Credentials() As String
        ' Parent credentials come from the CSP fields and user credentials from the FedEx user
        ' fields. The Version block names ship 21.0.0, matching the ship v21 namespace that Post
        ' binds to v, so the two must change together.
        Return "<v:WebAuthenticationDetail><v:ParentCredential><v:Key>" & UPS_Process.XmlText(account.FedExCSPUserid) &
            "</v:Key><v:Password>" & UPS_Process.XmlText(account.FedExCSPPassword) & "</v:Password></v:ParentCredential>" &
            "<v:UserCredential><v:Key>" & UPS_Process.XmlText(account.FedExUserid) & "</v:Key><v:Password>" &
            UPS_Process.XmlText(account.FedExPassword) & "</v:Password></v:UserCredential></v:WebAuthenticationDetail>" &
            "<v:ClientDetail><v:AccountNumber>" & UPS_Process.XmlText(account.FedExAccount) & "</v:AccountNumber><v:MeterNumber>" &
            UPS_Process.XmlText(account.FedExmeter) & "</v:MeterNumber></v:ClientDetail>" &
            "<v:Version><v:ServiceId>ship</v:ServiceId><v:Major>21</v:Major><v:Intermediate>0</v:Intermediate><v:Minor>0</v:Minor></v:Version>"
    End Function

    ''' <summary>A contact and address: person, company, phone, two street lines, city, state, postal
    ''' code and country.</summary>
    Private Shared Function Party(ByVal tag As String, ByVal ParamArray values() As Object) As String
        ' Every value, whatever its type, goes through UPS_Process.XmlText. The order is fixed,
        ' v(0) being the person and v(8) the country, and fewer than nine values throws
        ' IndexOutOfRangeException.
        Dim v() As String = Array.ConvertAll(values, Function(value) UPS_Process.XmlText(value))
        Return "<v:" & tag & "><v:Contact><v:PersonName>" & v(0) & "</v:PersonName><v:CompanyName>" & v(1) &
            "</v:CompanyName><v:PhoneNumber>" & v(2) & "</v:PhoneNumber></v:Contact><v:Address><v:StreetLines>" & v(3) &
            "</v:StreetLines><v:StreetLines>" & v(4) & "</v:StreetLines><v:City>" & v(5) & "</v:City><v:StateOrProvinceCode>" & v(6) &
            "</v:StateOrProvinceCode><v:PostalCode>" & v(7) & "</v:PostalCode><v:CountryCode>" & v(8) & "</v:CountryCode></v:Address></v:" & tag & ">"
    End Function

    ''' <summary>Wraps the FedEx request in the gateway's envelope, with account.FedExURL as the
    ''' endpoint, posts it to shippingurl and returns the answer; a status other than 200 throws.</summary>
    Private Function Post(ByVal request As String, ByVal tname As String) As XmlDocument
        ' The FedEx request is concatenated as raw markup inside strContents1, so it becomes child
        ' elements there, not escaped text. PWC carries the FedEx endpoint from account.FedExURL.
        Dim xmlstr As String = "<soap:Envelope xmlns:xsd='http://www.w3.org/2001/XMLSchema' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'>" &
            "<soap:Body><processRequest xmlns='processRequest'><strContents1>" &
            "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:v='http://fedex.com/ws/ship/v21'>" &
            "<PWC xmlns='processRequest'><OriginalResponseRequired>1</OriginalResponseRequired><PrinterID></PrinterID><URL>" &
            UPS_Process.XmlText(account.FedExURL) & "</URL></PWC><soapenv:Header/><soapenv:Body>" & request &
            "</soapenv:Body></soapenv:Envelope></strContents1><tname>" & UPS_Process.XmlText(tname) & "</tname>" &
            "<isEncript/><opt1> xmlns='processRequest'</opt1><opt10>Y</opt10></processRequest></soap:Body></soap:Envelope>"
        Dim req As HttpWebRequest = HttpWebRequest.Create(shippingurl)
        ' With redirects off, a 3xx answer is returned as it is and then rejected by the status
        ' check below, instead of being followed.
        req.AllowAutoRedirect = False
        req.Method = "POST"
        req.ContentType = "text/xml; charset=utf-8"
        Dim XMLBytes As Byte() = Encoding.UTF8.GetBytes(xmlstr)
        Using reqStream As Stream = req.GetRequestStream()
            reqStream.Write(XMLBytes, 0, XMLBytes.Length)
        End Using
        ' GetResponse itself throws WebException for 4xx and 5xx statuses, so the check below
        ' catches the other non-200 ones, such as 3xx or 204.
        Using resp As HttpWebResponse = req.GetResponse(), reader As New StreamReader(resp.GetResponseStream())
            If resp.StatusCode <> HttpStatusCode.OK Then Throw New WebException("The gateway answered " & resp.StatusCode)
            Dim xmldoc As New XmlDocument
            xmldoc.XmlResolver = Nothing
            xmldoc.LoadXml(reader.ReadToEnd())
            Return xmldoc
        End Using
    End Function

    ''' <summary>Runs one statement on its own connection; a failure is printed, not thrown.</summary>
    Private Sub Execute(ByVal sql As String, ByVal ParamArray nameValuePairs() As Object)
        ' Each call opens its own connection, so the two updates in voidShipment_SOAP share no
        ' transaction: the first can succeed while the second fails.
        Try
            Using con As New SqlClient.SqlConnection(connectionstring)
                con.Open()
                Dim cmd As New SqlClient.SqlCommand(sql, con)
                ' Arguments alternate name and value, so ("@status", "Cancelled", "@batchno",
                ' "B7") gives two parameters. An odd count makes i + 1 run past the end, and that
                ' exception is only printed.
                For i As Integer = 0 To nameValuePairs.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(nameValuePairs(i)), nameValuePairs(i + 1))
                Next
                ' The changed-row count is ignored, so an update that matches no row passes
                ' without notice.
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Console.WriteLine("FedEx update failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Values read from d may be DBNull, which CStr rejects. They become "" instead, for example a
    ''' null SHIPTOADDRESSLINE2.
    ''' </summary>
    Private Shared Function Text(ByVal value As Object) As String
        If IsDBNull(value) Then Return ""
        Return CStr(value)
    End Function
End Class
