' Creates one UPS shipment for a single batch row. It builds a nested SOAP request from the row, a
' plant address and account credentials, posts it to a local gateway service, and records the
' outcome in the database. A caller first fills d, s, plant, account, connectionstring, service
' and the supplier fields, then calls processUPSRequest. That method reads all of these and shares
' one SqlConnection field between the dimension lookup at the start and the batch update at the
' end. If the reply holds an Error element, the batch row gets only the error text; otherwise the
' tracking number and freight are read, a full shipment record is saved through SaveShipment, and
' the batch row is marked Shipped.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Public Class UPS_Process
    Public printstr As String
    Public acsxml As String

    Public shipxml As String
    Public upsfreight As String
    ''' <summary>
    ''' The batch row being shipped: every ship-to value, REQUESTNO, ID, batchno, REF1 and the
    ''' optional columns copied into the saved record are read from it, so it must hold all those
    ''' columns or the indexer throws.
    ''' </summary>
    Public d As DataRow
    ''' <summary>
    ''' Service row; only its SERVICE_LEVEL_CODE column is read, and that code is the one the
    ''' carrier request uses.
    ''' </summary>
    Public s As DataRow
    ''' <summary>
    ''' Second part of the response log file name, after REF1; calls that share both values append
    ''' to the same file.
    ''' </summary>
    Public xcount As String = ""
    ''' <summary>
    ''' Incremented once at the end of every call that returns, whether the shipment succeeded,
    ''' failed at the carrier or failed locally.
    ''' </summary>
    Public responsecount As Integer = 0
    Dim labelpath As String = "C:\ShippingEngine\Labels\"
    Public shippingurl As String = ""
    ''' <summary>
    ''' Must be set before processUPSRequest runs: the per-call connection is built from it, and it
    ''' is handed to SaveShipment as well.
    ''' </summary>
    Public connectionstring As String = ""
    ''' <summary>
    ''' Field initializers run at construction, before any caller can assign connectionstring, so
    ''' str and the first shippingcon are built from an empty string; processUPSRequest builds its
    ''' own connection from connectionstring instead.
    ''' </summary>
    Dim str As String = connectionstring
    Dim shippingcon As New SqlClient.SqlConnection(str)
    ''' <summary>
    ''' Source for the shipper, ship-from and bill-to blocks of the request and for the SHIPFROM and
    ''' SHIPPER fields of the saved record.
    ''' </summary>
    Public plant As New PLANTADDRESS
    ''' <summary>
    ''' Supplies the UPS user ID and password for the security header, and UPSAccount, used as both
    ''' shipper number and billed account.
    ''' </summary>
    Public account As New Accounts
    ''' <summary>
    ''' Used only in the supplier attention line sent as the ship-to AttentionName.
    ''' </summary>
    Public ubatchid As String = ""
    Public uPLANTID As String = ""
    ''' <summary>
    ''' Compared case-insensitively with "TRUE": "true" or "True" select the supplier batch table,
    ''' the extended attention line, the two reference numbers and the PO order type; any other
    ''' text, including empty, selects the regular path.
    ''' </summary>
    Public IsSupplier As String = ""
    ''' <summary>
    ''' Not used in building the request; passed through unchanged to SaveShipment.
    ''' </summary>
    Public SUPPLIER_PLANTID As String = ""
    ''' <summary>
    ''' Written to the batch row's service column and to SERVICE_LEVEL_NAME; the code sent to the
    ''' carrier comes from s instead, so the two can differ.
    ''' </summary>
    Public service As String = ""
    ''' <summary>
    ''' Each shipment is saved through a new SaveShipment instance, so properties assigned only when
    ''' a column is not DBNull keep their empty defaults rather than an earlier call's values.
    ''' </summary>
    Dim objSaveShipment As New SaveShipment
    ''' <summary>
    ''' Works in four stages: dimension and weight lookup, string assembly of the request, the HTTP
    ''' exchange with the gateway, and the database writes that depend on the reply. The outer
    ''' handler catches every exception from the body, so failures surface only as console lines, an
    ''' unchanged batch row, or both.
    ''' </summary>
    Public Sub processUPSRequest()
        Try
            Dim xmlupdate As String = ""
            Dim finalstr As String = ""
            ' Kept as "1.0" when no dimension row matches or TOTALWEIGHT cannot be read; this
            ' value only feeds TOTAL_WEIGHT in the saved record, not the package weight sent to
            ' the carrier.
            Dim weight As String = "1.0"
            Dim length As String = ""
            Dim width As String = ""
            Dim height As String = ""
            Dim freight As String
            Dim trackno As String
            ' A new connection is built on each call from the current connectionstring, replacing
            ' the field's earlier instance, and is closed when the call ends.
            shippingcon = New SqlClient.SqlConnection(connectionstring)
            ' A failure to open is dropped here; the dimension query then fails inside its own
            ' handler and the request is still built, with the default weight.
            Try
                If shippingcon.State = ConnectionState.Closed Then
                    shippingcon.Open()
                End If
            Catch ex As Exception

            End Try
            Try
                ' Matches the row's DIMENSIONS text against DIMENSION_Value through a parameter;
                ' when several rows match, only the first is read.
                Dim sqldim As String = "select * from XCARRIER_DIMENSION where [DIMENSION_Value]=@dimension"
                Console.WriteLine()
                Dim dadim As New SqlClient.SqlDataAdapter(sqldim, shippingcon)
                ' ToString turns a DBNull DIMENSIONS into an empty string, so such a row matches
                ' only a dimension entry whose value is empty.
                dadim.SelectCommand.Parameters.AddWithValue("@dimension", d("DIMENSIONS").ToString())
                Dim dsdim As New DataSet
                dadim.Fill(dsdim)
                ' TOTALWEIGHT is taken only when the dimension text is known; a row with an
                ' unknown dimension keeps the default weight even if TOTALWEIGHT is filled.
                If dsdim.Tables(0).Rows.Count > 0 Then

                    Try
                        ' The implicit conversion to String throws on a DBNull TOTALWEIGHT, and
                        ' the empty handler leaves weight at "1.0".
                        weight = d("TOTALWEIGHT")
                        ' Rounds to two decimals as text, e.g. 12.5 becomes "12.50" with the
                        ' current culture's separator; if the value is not numeric this line
                        ' throws and weight keeps the raw column text.
                        weight = FormatNumber(weight, 2)
                    Catch ex As Exception

                    End Try
                    Try
                        length = CInt(dsdim.Tables(0).Rows(0)("LENGTH"))
                        width = CInt(dsdim.Tables(0).Rows(0)("WIDTH"))
                        height = CInt(dsdim.Tables(0).Rows(0)("HEIGHT"))
                    Catch ex As Exception

                    End Try
                End If

            Catch ex As Exception

            End Try
            ' The console lines at each stage carry ID and REQUESTNO, so the last one printed
            ' shows how far a given row got.
            Console.WriteLine("Came for carrier request at ID " & d("ID").ToString() & " and delivery number " & d("REQUESTNO").ToString())
            ' The carrier request travels as child elements of strContents1 inside this outer
            ' envelope, not as escaped text, so every value inserted must go through XmlText or it
            ' would break both documents.
            finalstr = "<soap:Envelope xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">"
            finalstr = finalstr & "<soap:Body><processRequest xmlns=""processRequest"">"
            finalstr = finalstr & "<strContents1><soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:v1=""http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0"" xmlns:v11=""http://www.ups.com/XMLSchema/XOLTWS/Ship/v1.0"" xmlns:v12=""http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0"" xmlns:v13=""http://www.ups.com/XMLSchema/XOLTWS/IF/v1.0"">"
            ' The PWC block sits inside the inner envelope ahead of its Header and carries packing
            ' slip report data and settings; the HTTP request itself goes to the local service
            ' opened further down, not to the address named here.
            finalstr = finalstr & "<PWC>"
            finalstr = finalstr & "<OriginalResponseRequired>1</OriginalResponseRequired>"
            finalstr = finalstr & "<PrinterID></PrinterID>"
            finalstr = finalstr & "<URL>https://wwwcie.ups.com/webservices/Ship</URL>"
            finalstr = finalstr & "<ProxyAddress></ProxyAddress>"
            finalstr = finalstr & "<PortNo></PortNo>"
            finalstr = finalstr & "<NetWorkID></NetWorkID>"
            finalstr = finalstr & "<NetWorkPassword></NetWorkPassword>"
            finalstr = finalstr & "<VersionID></VersionID>"
            finalstr = finalstr & "<PrintCommercialInvoice></PrintCommercialInvoice>"
            finalstr = finalstr & "<ECSReports>"
            finalstr = finalstr & "<PackingSlipReport>"
            finalstr = finalstr & "<PACKINGSLIP_REQUEST>"
            finalstr = finalstr & "<TNAME>PACKINGSLIP1</TNAME>"
            finalstr = finalstr & "<PACKINGSLIPIMAGETYPE>undefined</PACKINGSLIPIMAGETYPE>"
            finalstr = finalstr & "<LOCATIONID></LOCATIONID>"
            finalstr = finalstr & "<FORMID>REGULAR</FORMID>"
            ' " Inc" is appended to the company name only in the packing slip ship-from field;
            ' every other block uses plant.company as it is.
            finalstr = finalstr & "<SHIPFROMCOMPANY>" & XmlText(plant.company) & " Inc</SHIPFROMCOMPANY>"
            finalstr = finalstr & "<SHIPFROMCONTACT>" & XmlText(plant.contact) & "</SHIPFROMCONTACT>"
            finalstr = finalstr & "<SHIPFROMADDRESS>" & XmlText(plant.streetAddress1) & "</SHIPFROMADDRESS>"
            finalstr = finalstr & "<SHIPFROMADDRESS2>" & XmlText(plant.streetAddress2) & "</SHIPFROMADDRESS2>"
            finalstr = finalstr & "<SHIPFROMCITY>" & XmlText(plant.city) & "</SHIPFROMCITY>"
            finalstr = finalstr & "<SHIPFROMSTATE>" & XmlText(plant.state) & "</SHIPFROMSTATE>"
            finalstr = finalstr & "<SHIPFROMCOUNTRY>" & XmlText(plant.country) & "</SHIPFROMCOUNTRY>"
            finalstr = finalstr & "<SHIPFROMZIP>" & XmlText(plant.zipcode) & "</SHIPFROMZIP>"
            finalstr = finalstr & "<SHIPFROMPHONE>" & XmlText(plant.Phone) & "</SHIPFROMPHONE>"
            ' Ship-to values come straight from the batch row; a DBNull column becomes an empty
            ' element because XmlText returns an empty string for it.
            finalstr = finalstr & "<SHIPTOCOMPANY>" & XmlText(d("SHIPTOCOMPANY")) & "</SHIPTOCOMPANY>"
            finalstr = finalstr & "<SHIPTOCONTACT>" & XmlText(d("SHIPTOCONTACT")) & "</SHIPTOCONTACT>"
            finalstr = finalstr & "<SHIPTOADDRESS>" & XmlText(d("SHIPTOADDRESSLINE1")) & "</SHIPTOADDRESS>"
            finalstr = finalstr & "<SHIPTOADDRESS2>" & XmlText(d("SHIPTOADDRESSLINE2")) & "</SHIPTOADDRESS2>"
            finalstr = finalstr & "<SHIPTOCITY>" & XmlText(d("SHIPTOCITY")) & "</SHIPTOCITY>"
            finalstr = finalstr & "<SHIPTOSTATE>" & XmlText(d("SHIPTOSTATE")) & "</SHIPTOSTATE>"
            finalstr = finalstr & "<SHIPTOCOUNTRY>" & XmlText(d("SHIPTOCOUNTRY")) & "</SHIPTOCOUNTRY>"
            finalstr = finalstr & "<SHIPTOZIP>" & XmlText(d("SHIPTOZIPCODE")) & "</SHIPTOZIP>"
            finalstr = finalstr & "<SHIPTOPHONE>" & XmlText(d("SHIPTOPHONE")) & "</SHIPTOPHONE>"
            finalstr = finalstr & "<Logo1>xCarrier.jpg</Logo1>"
            finalstr = finalstr & "<Logo2></Logo2>"
            ' The bill-to block repeats the plant address but has no second address line.
            finalstr = finalstr & "<BILLTOCOMPANY>" & XmlText(plant.company) & "</BILLTOCOMPANY>"
            finalstr = finalstr & "<BILLTOCONTACT>" & XmlText(plant.contact) & "</BILLTOCONTACT>"
            finalstr = finalstr & "<BILLTOADDRESS>" & XmlText(plant.streetAddress1) & "</BILLTOADDRESS>"
            finalstr = finalstr & "<BILLTOCITY>" & XmlText(plant.city) & "</BILLTOCITY>"
            finalstr = finalstr & "<BILLTOSTATE>" & XmlText(plant.state) & "</BILLTOSTATE>"
            finalstr = finalstr & "<BILLTOCOUNTRY>" & XmlText(plant.country) & "</BILLTOCOUNTRY>"
            finalstr = finalstr & "<BILLTOZIP>" & XmlText(plant.zipcode) & "</BILLTOZIP>"
            finalstr = finalstr & "<BILLTOPHONE>" & XmlText(plant.Phone) & "</BILLTOPHONE>"
            ' SHIPDATE is converted with CStr inside XmlText, so its text form follows that
            ' conversion for whatever type the column holds.
            finalstr = finalstr & "<SHIPDATETIME>" & XmlText(d("SHIPDATE")) & "</SHIPDATETIME>"
            finalstr = finalstr & "<EXPECTEDDT></EXPECTEDDT>"
            ' REQUESTNO fills both the delivery and the PO number of the packing slip.
            finalstr = finalstr & "<DELIVERYNO>" & XmlText(d("REQUESTNO")) & "</DELIVERYNO>"
            finalstr = finalstr & "<PONO>" & XmlText(d("REQUESTNO")) & "</PONO>"
            finalstr = finalstr & "<INVOICENO></INVOICENO>"
            finalstr = finalstr & "<SALESORDERNUMBER></SALESORDERNUMBER>"
            finalstr = finalstr & "<CUSTOMERID>Process</CUSTOMERID>"
            finalstr = finalstr & "<SHIPVIACODE></SHIPVIACODE>"
            finalstr = finalstr & "<CUSTOMERNO></CUSTOMERNO>"
            finalstr = finalstr & "<PICKLIST></PICKLIST>"
            finalstr = finalstr & "<PAYMENTTYPE>Sender</PAYMENTTYPE>"
            finalstr = finalstr & "<CARRIER>UPS</CARRIER>"
            ' This service text is fixed for the slip and does not follow the service code sent in
            ' the shipment request.
            finalstr = finalstr & "<SERVICE>UPS Ground</SERVICE>"
            finalstr = finalstr & "<TRACKINGNO></TRACKINGNO>"
            finalstr = finalstr & "<SHIPPEDBY>QuabeNix</SHIPPEDBY>"
            finalstr = finalstr & "<TOTALPACKAGES>1</TOTALPACKAGES>"
            ' QTY is used both as the total and as the quantity of the single item line, matching
            ' the one package declared above.
            finalstr = finalstr & "<TOTALQUANTITY>" & XmlText(d("QTY")) & "</TOTALQUANTITY>"
            finalstr = finalstr & "<PACKAGETYPE>02</PACKAGETYPE>"
            finalstr = finalstr & "<SPECIALSERVICES></SPECIALSERVICES>"
            finalstr = finalstr & "<PACKINGLISTNOTES></PACKINGLISTNOTES>"
            finalstr = finalstr & "<RECEIVEDBY>ABC Logistics</RECEIVEDBY>"
            finalstr = finalstr & "<PACKAGES>"
            finalstr = finalstr & "<ITEMS>"
            finalstr = finalstr & "<SNO>1</SNO>"
            finalstr = finalstr & "<PRODUCTNO>" & XmlText(d("MATERIALID")) & "</PRODUCTNO>"
            finalstr = finalstr & "<DESCRIPTION>" & XmlText(d("DESCRIPTION")) & "</DESCRIPTION>"
            finalstr = finalstr & "<QUANTITY>" & XmlText(d("QTY")) & "</QUANTITY>"
            finalstr = finalstr & "<QTYPICKED></QTYPICKED>"
            finalstr = finalstr & "<QTYBO></QTYBO>"
            finalstr = finalstr & "</ITEMS>"
            finalstr = finalstr & "</PACKAGES>"
            finalstr = finalstr & "</PACKINGSLIP_REQUEST>"
            finalstr = finalstr & "</PackingSlipReport>"
            finalstr = finalstr & "</ECSReports>"
            finalstr = finalstr & "</PWC>"
            finalstr = finalstr & "<soapenv:Header>"
            finalstr = finalstr & "<v1:UPSSecurity>"
            finalstr = finalstr & "<v1:UsernameToken>"
            ' Credentials are escaped like any other value, so characters such as & or < in a
            ' password do not break the envelope.
            finalstr = finalstr & "<v1:Username>" & XmlText(account.UPSUserid) & "</v1:Username>"
            finalstr = finalstr & "<v1:Password>" & XmlText(account.UPSPassword) & "</v1:Password>"
            finalstr = finalstr & "</v1:UsernameToken>"
            finalstr = finalstr & "<v1:ServiceAccessToken>"
            finalstr = finalstr & "<v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber>"
            finalstr = finalstr & "</v1:ServiceAccessToken>"
            finalstr = finalstr & "</v1:UPSSecurity>"
            finalstr = finalstr & "</soapenv:Header>"
            finalstr = finalstr & "<soapenv:Body>"
            finalstr = finalstr & "<v11:ShipmentRequest>"
            finalstr = finalstr & "<v12:Request>"
            finalstr = finalstr & "<v12:RequestOption>nonvalidate</v12:RequestOption>"
            finalstr = finalstr & "</v12:Request>"
            finalstr = finalstr & "<v11:Shipment>"
            finalstr = finalstr & "<v11:Description>Auto</v11:Description>"
            finalstr = finalstr & "<v11:Shipper>"
            ' The shipper block is built from plant, and its ShipperNumber is the same account
            ' number that is billed in PaymentInformation.
            finalstr = finalstr & "<v11:Name>" & XmlText(plant.company) & "</v11:Name>"
            finalstr = finalstr & "<v11:AttentionName>" & XmlText(plant.contact) & "</v11:AttentionName>"
            finalstr = finalstr & "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            finalstr = finalstr & "<v11:Phone>"
            finalstr = finalstr & "<v11:Number>" & XmlText(plant.Phone) & "</v11:Number>"
            finalstr = finalstr & "<v11:Extension></v11:Extension>"
            finalstr = finalstr & "</v11:Phone>"
            finalstr = finalstr & "<v11:ShipperNumber>" & XmlText(account.UPSAccount) & "</v11:ShipperNumber>"
            finalstr = finalstr & "<v11:FaxNumber></v11:FaxNumber>"
            finalstr = finalstr & "<v11:EMailAddress>info@shipper-one.example</v11:EMailAddress>"
            finalstr = finalstr & "<v11:Address>"
            finalstr = finalstr & "<v11:AddressLine>" & XmlText(plant.streetAddress1) & "</v11:AddressLine>"
            finalstr = finalstr & "<v11:AddressLine>" & XmlText(plant.streetAddress2) & "</v11:AddressLine>"
            ' A third, always empty, address line is sent for shipper and ship-to; the ship-from
            ' block sends only two lines.
            finalstr = finalstr & "<v11:AddressLine></v11:AddressLine>"
            finalstr = finalstr & "<v11:City>" & XmlText(plant.city) & "</v11:City>"
            finalstr = finalstr & "<v11:StateProvinceCode>" & XmlText(plant.state) & "</v11:StateProvinceCode>"
            finalstr = finalstr & "<v11:PostalCode>" & XmlText(plant.zipcode) & "</v11:PostalCode>"
            finalstr = finalstr & "<v11:CountryCode>" & XmlText(plant.country) & "</v11:CountryCode>"
            finalstr = finalstr & "</v11:Address></v11:Shipper>"
            finalstr = finalstr & "<v11:ShipTo>"
            ' The ship-to Name carries SHIPTOCONTACT; SHIPTOCOMPANY appears only in the packing
            ' slip.
            finalstr = finalstr & "<v11:Name>" & XmlText(d("SHIPTOCONTACT")) & "</v11:Name>"
            If IsSupplier.ToUpper = "TRUE" Then
                ' With MATERIALID "M-100", ubatchid "B7" and contact "Receiving", this yields
                ' "ITEM: M-100 BATCH: B7 Receiving " with a trailing space.
                finalstr = finalstr & "<v11:AttentionName>ITEM: " & XmlText(d("MATERIALID")) & " BATCH: " & XmlText(ubatchid) & " " & XmlText(d("SHIPTOCONTACT")) & " </v11:AttentionName>"
            Else
                finalstr = finalstr & "<v11:AttentionName>" & XmlText(d("SHIPTOCONTACT")) & "</v11:AttentionName>"
            End If

            finalstr = finalstr & "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            finalstr = finalstr & "<v11:Phone><v11:Number>" & XmlText(d("SHIPTOPHONE")) & "</v11:Number>"
            finalstr = finalstr & "<v11:Extension></v11:Extension>"
            finalstr = finalstr & "</v11:Phone>"
            finalstr = finalstr & "<v11:FaxNumber>"
            finalstr = finalstr & "</v11:FaxNumber>"
            finalstr = finalstr & "<v11:EMailAddress>shipper@shipper-two.example</v11:EMailAddress>"
            finalstr = finalstr & "<v11:Address>"
            finalstr = finalstr & "<v11:AddressLine>" & XmlText(d("SHIPTOADDRESSLINE1")) & "</v11:AddressLine>"
            finalstr = finalstr & "<v11:AddressLine>" & XmlText(d("SHIPTOADDRESSLINE2")) & "</v11:AddressLine>"
            finalstr = finalstr & "<v11:AddressLine></v11:AddressLine>"
            finalstr = finalstr & "<v11:City>" & XmlText(d("SHIPTOCITY")) & "</v11:City>"
            finalstr = finalstr & "<v11:StateProvinceCode>" & XmlText(d("SHIPTOSTATE")) & "</v11:StateProvinceCode>"
            finalstr = finalstr & "<v11:PostalCode>" & XmlText(d("SHIPTOZIPCODE")) & "</v11:PostalCode>"
            finalstr = finalstr & "<v11:CountryCode>" & XmlText(d("SHIPTOCOUNTRY")) & "</v11:CountryCode>"
            finalstr = finalstr & "</v11:Address>"
            finalstr = finalstr & "</v11:ShipTo>"
            finalstr = finalstr & "<v11:ShipFrom>"
            finalstr = finalstr & "<v11:Name>" & XmlText(plant.company) & "</v11:Name>"
            finalstr = finalstr & "<v11:AttentionName>" & XmlText(plant.contact) & "</v11:AttentionName>"
            finalstr = finalstr & "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            finalstr = finalstr & "<v11:Phone><v11:Number>" & XmlText(plant.Phone) & "</v11:Number>"
            finalstr = finalstr & "<v11:Extension></v11:Extension>"
            finalstr = finalstr & "</v11:Phone>"
            finalstr = finalstr & "<v11:FaxNumber>"
            finalstr = finalstr & "</v11:FaxNumber>"
            finalstr = finalstr & "<v11:Address>"
            finalstr = finalstr & "<v11:AddressLine>" & XmlText(plant.streetAddress1) & "</v11:AddressLine>"
            finalstr = finalstr & "<v11:AddressLine>" & XmlText(plant.streetAddress2) & "</v11:AddressLine>"
            finalstr = finalstr & "<v11:City>" & XmlText(plant.city) & "</v11:City>"
            finalstr = finalstr & "<v11:StateProvinceCode>" & XmlText(plant.state) & "</v11:StateProvinceCode>"
            finalstr = finalstr & "<v11:PostalCode>" & XmlText(plant.zipcode) & "</v11:PostalCode>"
            finalstr = finalstr & "<v11:CountryCode>" & XmlText(plant.country) & "</v11:CountryCode>"
            finalstr = finalstr & "</v11:Address>"
            finalstr = finalstr & "</v11:ShipFrom>"
            ' Charges are billed to account.UPSAccount, so the payer fields in the saved record
            ' are left blank.
            finalstr = finalstr & "<v11:PaymentInformation>"
            finalstr = finalstr & "<v11:ShipmentCharge>"
            finalstr = finalstr & "<v11:Type>01</v11:Type>"
            finalstr = finalstr & "<v11:BillShipper>"
            finalstr = finalstr & "<v11:AccountNumber>" & XmlText(account.UPSAccount) & "</v11:AccountNumber>"
            finalstr = finalstr & "</v11:BillShipper>"
            finalstr = finalstr & "</v11:ShipmentCharge>"
            finalstr = finalstr & "</v11:PaymentInformation>"
            finalstr = finalstr & "<v11:ShipmentRatingOptions>"
            finalstr = finalstr & "<v11:NegotiatedRatesIndicator>"
            finalstr = finalstr & "</v11:NegotiatedRatesIndicator>"
            finalstr = finalstr & "</v11:ShipmentRatingOptions>"
            finalstr = finalstr & "<v11:Service>"
            ' The only value read from s; a DBNull code produces an empty Code element.
            finalstr = finalstr & "<v11:Code>" & XmlText(s("SERVICE_LEVEL_CODE")) & "</v11:Code>"
            finalstr = finalstr & "</v11:Service>"
            finalstr = finalstr & "<v11:ShipmentServiceOptions>"
            finalstr = finalstr & "</v11:ShipmentServiceOptions>"
            ' One package per request: its description comes from DESCRIPTION and its weight in
            ' pounds from the WEIGHT column as stored, not from the formatted weight variable.
            finalstr = finalstr & "<v11:Package>"
            finalstr = finalstr & "<v11:Description>" & XmlText(d("DESCRIPTION")) & "</v11:Description>"
            finalstr = finalstr & "<v11:Packaging>"
            finalstr = finalstr & "<v11:Code>02</v11:Code>"
            finalstr = finalstr & "</v11:Packaging><v11:PackageWeight>"
            finalstr = finalstr & "<v11:UnitOfMeasurement>"
            finalstr = finalstr & "<v11:Code>LBS</v11:Code>"
            finalstr = finalstr & "</v11:UnitOfMeasurement>"
            finalstr = finalstr & "<v11:Weight>" & XmlText(d("WEIGHT")) & "</v11:Weight>"
            finalstr = finalstr & "</v11:PackageWeight>"
            ' Supplier shipments add two reference numbers, the request number and the fixed text
            ' "SoNumber"; regular shipments send none.
            If IsSupplier.ToUpper = "TRUE" Then
                finalstr = finalstr & "<v11:ReferenceNumber>"
                finalstr = finalstr & "<v11:Code>03</v11:Code>"
                finalstr = finalstr & "<v11:Value>" & XmlText(d("REQUESTNO")) & "</v11:Value>"
                finalstr = finalstr & "</v11:ReferenceNumber>"
                finalstr = finalstr & "<v11:ReferenceNumber>"
                finalstr = finalstr & "<v11:Code>04</v11:Code>"
                finalstr = finalstr & "<v11:Value>SoNumber</v11:Value>"
                finalstr = finalstr & "</v11:ReferenceNumber>"
            End If

            finalstr = finalstr & "<v11:PackageServiceOptions>"
            finalstr = finalstr & "</v11:PackageServiceOptions>"
            finalstr = finalstr & "</v11:Package>"
            finalstr = finalstr & "</v11:Shipment>"
            ' Asks for a GIF label with stock height 4 and width 6.
            finalstr = finalstr & "<v11:LabelSpecification>"
            finalstr = finalstr & "<v11:LabelImageFormat>"
            finalstr = finalstr & "<v11:Code>GIF</v11:Code>"
            finalstr = finalstr & "</v11:LabelImageFormat>"
            finalstr = finalstr & "<v11:LabelStockSize>"
            finalstr = finalstr & "<v11:Height>4</v11:Height>"
            finalstr = finalstr & "<v11:Width>6</v11:Width>"
            finalstr = finalstr & "</v11:LabelStockSize></v11:LabelSpecification>"
            finalstr = finalstr & "</v11:ShipmentRequest>"
            finalstr = finalstr & "</soapenv:Body>"
            finalstr = finalstr & "</soapenv:Envelope>"
            finalstr = finalstr & "</strContents1>"
            finalstr = finalstr & "<tname>XCARRIER_UPS_GIF_43543543_20170808T004831URL_TEST.xml</tname>"
            finalstr = finalstr & "<isEncript></isEncript>"
            finalstr = finalstr & "<opt1>xmlns=""processRequest""</opt1>"
            finalstr = finalstr & "<opt3></opt3>"
            finalstr = finalstr & "<opt4></opt4>"
            finalstr = finalstr & "<opt5></opt5>"
            finalstr = finalstr & "<opt6></opt6>"
            finalstr = finalstr & "<opt7></opt7>"
            finalstr = finalstr & "<opt8></opt8>"
            finalstr = finalstr & "<opt9></opt9>"
            finalstr = finalstr & "<opt10>Y</opt10>"
            finalstr = finalstr & "</processRequest>"
            finalstr = finalstr & "</soap:Body>"
            finalstr = finalstr & "</soap:Envelope>"


            Try
                Console.WriteLine("Just before request at ID " & d("ID").ToString() & " and delivery number " & d("REQUESTNO").ToString())

                ' Posts to the local service endpoint; the result of WebRequest.Create is
                ' converted implicitly to HttpWebRequest.
                Dim objhttpwrs As HttpWebRequest = WebRequest.Create("http://localhost/ECSAPI/Service.asmx")
                ' With redirects off, a redirect reply comes back as the response itself; its
                ' status is not OK, so nothing is parsed or updated for it.
                objhttpwrs.AllowAutoRedirect = False
                objhttpwrs.Method = "POST"
                objhttpwrs.ContentType = "text/xml; charset=utf-8"
                ' Opening the request stream connects to the endpoint; a failure here raises a
                ' WebException that is logged by the handler at the end of this block.
                Dim requestStreams As Stream = objhttpwrs.GetRequestStream()
                Dim ByteSend As Byte()
                ' The body is UTF-8, as the content type says, so names and addresses reach the
                ' gateway unchanged whatever the machine's code page.
                ByteSend = Encoding.UTF8.GetBytes(finalstr)
                requestStreams.Write(ByteSend, 0, ByteSend.Length)
                ' Closing the stream ends the request body before GetResponse is called.
                requestStreams.Close()
                Try
                    requestStreams.Dispose()
                Catch ex As Exception

                End Try
                Dim responseXML As HttpWebResponse = Nothing
                ' Error status codes make GetResponse throw a WebException, so on a gateway HTTP
                ' error neither SaveShipment nor the batch update runs.
                responseXML = objhttpwrs.GetResponse()
                ' Only status 200 is processed; any other status that does not throw skips parsing
                ' and updating, and the response is just closed.
                If responseXML.StatusCode = HttpStatusCode.OK Then
                    Dim resStreams As Stream = responseXML.GetResponseStream()
                    Dim readStream As New StreamReader(resStreams)
                    ' StreamReader decodes the body as UTF-8 unless a byte-order mark says
                    ' otherwise.
                    Dim xmlresponse As String = readStream.ReadToEnd()
                    ' Closing the reader frees the connection for the next request to the gateway.
                    readStream.Close()
                    Dim xmldoc As New XmlDocument
                    ' A reply that is not well-formed XML throws here; that exception is not a
                    ' WebException, so it reaches the outer handler silently and the batch row is
                    ' left as it was.
                    xmldoc.LoadXml(xmlresponse)
                    Console.WriteLine("Got response at ID " & d("ID").ToString() & " and delivery number " & d("REQUESTNO").ToString())
                    Try
                        ' The file gets the gateway's answer, and is appended to when it already
                        ' exists. Repeated calls with the same REF1 and xcount therefore
                        ' accumulate in one file. Write failures, such as a missing folder, are
                        ' ignored.
                        Using writer As New StreamWriter("c:\Shipping\xml\response_" & d("REF1") & "_" & xcount & ".xml", True)

                            ' Example: REF1 "R55" with xcount "2" writes to response_R55_2.xml.
                            writer.WriteLine(xmlresponse)

                        End Using
                    Catch ex As Exception

                    End Try
                    Try
                        resStreams.Close()
                        resStreams.Dispose()
                    Catch ex As Exception

                    End Try

                    ' Both are reset to empty strings so the update parameters bound later always
                    ' receive a string; on the error branch they stay empty.
                    freight = ""
                    trackno = ""
                    Dim responsestatus As String = ""
                    ' GetElementsByTagName matches the qualified name, so only an unprefixed Error
                    ' element counts; InnerText joins the text of all its descendants, e.g. a code
                    ' and a description run together.
                    If xmldoc.GetElementsByTagName("Error").Count > 0 Then
                        responsestatus = xmldoc.GetElementsByTagName("Error")(0).InnerText
                        If IsSupplier.ToUpper = "TRUE" Then
                            ' The error update sets only carrier, service and ERROR_DESC, leaving
                            ' status, tracking number and freight as they were.
                            xmlupdate = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set carrier='UPS', service=@service , ERROR_DESC=@errordesc  where batchno=@batchno and ID = @id"
                        Else
                            xmlupdate = "update XCARRIER_BATCH_SHIPMENTS set carrier='UPS', service=@service , ERROR_DESC=@errordesc  where batchno=@batchno and ID = @id"
                        End If

                    Else
                        ' When no MasterTracking element exists, indexing the empty node list
                        ' gives Nothing and reading InnerText throws a NullReferenceException.
                        trackno = xmldoc.GetElementsByTagName("MasterTracking")(0).InnerText

                        Try
                            ' A missing TotalFreight is dropped by the handler and freight stays
                            ' empty; otherwise "USD" is removed wherever it appears, e.g.
                            ' "12.34USD" becomes "12.34".
                            freight = xmldoc.GetElementsByTagName("TotalFreight")(0).InnerText
                            freight = freight.Replace("USD", "")
                        Catch ex As Exception

                        End Try
                        Console.WriteLine("Came for Update query at ID " & d("ID").ToString() & " and delivery number " & d("REQUESTNO").ToString())
                        If IsSupplier.ToUpper = "TRUE" Then
                            ' The success update clears ERROR_DESC and stores tracking number,
                            ' freight and status 'Shipped' for the row picked by both batchno and
                            ' ID.
                            xmlupdate = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set carrier='UPS', service=@service ,ERROR_DESC='',Tracking_No =@trackno,Freight=@freight , status='Shipped'  where batchno=@batchno  and ID = @id"
                        Else
                            xmlupdate = "update XCARRIER_BATCH_SHIPMENTS set carrier='UPS', service=@service ,ERROR_DESC='',Tracking_No =@trackno,Freight=@freight , status='Shipped'  where batchno=@batchno  and ID = @id"

                        End If

                        ' The full shipment record is saved before the batch row is updated below.
                        ' Any exception between the tracking lookup and SaveShipment
                        ' goes to the outer handler, so the batch row is left unchanged even
                        ' though the gateway returned a tracking number.
                        objSaveShipment = New SaveShipment
                        ' Links the saved shipment record to the batch row's ID.
                        objSaveShipment.BatchAutoID = d("ID")

                        If IsDBNull(d("REQUESTNO")) = False Then
                            objSaveShipment.DELIVERY_NUM = d("REQUESTNO")
                        End If
                        objSaveShipment.FEEDERSYSTEM_NAME = "Manual"
                        If IsDBNull(d("SHIPDATE")) = False Then
                            objSaveShipment.CREATED_ON = d("SHIPDATE")
                        End If
                        objSaveShipment.CARRIER_DESCRIPTION = "UPS"
                        ' A request number starting with "PW" gives its third and fourth
                        ' characters, e.g. "PWDN123" yields "DN"; one shorter than four characters
                        ' makes Substring throw. The check is case-sensitive, and a DBNull
                        ' REQUESTNO gives an empty string and falls back to PO or DN.
                        If d("REQUESTNO").ToString.StartsWith("PW") Then
                            objSaveShipment.ORDER_TYPE = d("REQUESTNO").ToString.Substring(2, 2)
                        Else
                            If IsSupplier.ToUpper = "TRUE" Then
                                objSaveShipment.ORDER_TYPE = "PO"
                            Else
                                objSaveShipment.ORDER_TYPE = "DN"
                            End If
                        End If

                        ' The same service value that is written to the batch row's service
                        ' column.
                        objSaveShipment.SERVICE_LEVEL_NAME = service
                        objSaveShipment.THIRDPARTY_ACCOUNTNUM = ""
                        objSaveShipment.THIRDPARTY_ZIPCODE = ""
                        objSaveShipment.THIRDPARTY_COUNTRYCODE = ""
                        ' Optional columns are copied only when not DBNull, so each fresh
                        ' SaveShipment keeps its own defaults for missing ones.
                        If IsDBNull(d("PO")) = False Then
                            objSaveShipment.PO = d("PO")
                        End If

                        If IsDBNull(d("INVOICENO")) = False Then
                            objSaveShipment.INVOICE = d("INVOICENO")
                        End If
                        objSaveShipment.REFERENCE = ""
                        If IsDBNull(d("REF1")) = False Then
                            objSaveShipment.REFERENCE1 = d("REF1")
                        End If
                        If IsDBNull(d("REF2")) = False Then
                            objSaveShipment.REFERENCE2 = d("REF2")
                        End If
                        If IsDBNull(d("UNITVALUE")) = False Then
                            objSaveShipment.CUSTOMEVALUE = d("UNITVALUE")
                        End If

                        objSaveShipment.NOTES = ""
                        objSaveShipment.PAYMENT_TERM = "Sender"
                        objSaveShipment.PAYMENT_CODE = "Sender"
                        If IsDBNull(d("SHIPTOCOMPANY")) = False Then
                            objSaveShipment.SHIPTO_COMPANY = d("SHIPTOCOMPANY")
                        End If
                        If IsDBNull(d("SHIPTOCONTACT")) = False Then
                            objSaveShipment.SHIPTO_CONTACT = d("SHIPTOCONTACT")
                        End If
                        If IsDBNull(d("SHIPTOADDRESSLINE1")) = False Then
                            objSaveShipment.SHIPTO_ADDRESSLINE1 = d("SHIPTOADDRESSLINE1")
                        End If
                        If IsDBNull(d("SHIPTOADDRESSLINE2")) = False Then
                            objSaveShipment.SHIPTO_ADDRESSLINE2 = d("SHIPTOADDRESSLINE2")
                        End If
                        If IsDBNull(d("SHIPTOADDRESSLINE3")) = False Then
                            objSaveShipment.SHIPTO_ADDRESSLINE3 = d("SHIPTOADDRESSLINE3")
                        End If
                        If IsDBNull(d("SHIPTOCITY")) = False Then
                            objSaveShipment.SHIPTO_CITY = d("SHIPTOCITY")
                        End If
                        If IsDBNull(d("SHIPTOSTATE")) = False Then
                            objSaveShipment.SHIPTO_STATE = d("SHIPTOSTATE")
                        End If
                        If IsDBNull(d("SHIPTOCOUNTRY")) = False Then
                            objSaveShipment.SHIPTO_COUNTRY = d("SHIPTOCOUNTRY")
                        End If
                        If IsDBNull(d("SHIPTOZIPCODE")) = False Then
                            objSaveShipment.SHIPTO_ZIPCODE = d("SHIPTOZIPCODE")
                        End If
                        If IsDBNull(d("SHIPTOPHONE")) = False Then
                            objSaveShipment.SHIPTO_PHONE = d("SHIPTOPHONE")
                        End If
                        objSaveShipment.SHIPTO_FAX = ""
                        If IsDBNull(d("SHIPTOEMAIL")) = False Then
                            objSaveShipment.SHIPTO_EMAIL = d("SHIPTOEMAIL")
                        End If

                        If IsDBNull(d("CUSTOMER_ID")) = False Then
                            objSaveShipment.COMPANY_ID = d("CUSTOMER_ID")
                        End If
                        If IsDBNull(d("PLANT_ID")) = False Then
                            objSaveShipment.PLANT_ID = d("PLANT_ID")
                        End If

                        ' Ship-from and shipper fields both come from plant; payer fields stay
                        ' blank because the shipper account is billed.
                        objSaveShipment.SHIPFROM_COMPANY = plant.company
                        objSaveShipment.SHIPFROM_CONTACT = plant.contact
                        objSaveShipment.SHIPFROM_ADDRESSLINE1 = plant.streetAddress1
                        objSaveShipment.SHIPFROM_ADDRESSLINE2 = plant.streetAddress2
                        objSaveShipment.SHIPFROM_ADDRESSLINE3 = ""
                        objSaveShipment.SHIPFROM_CITY = plant.city
                        objSaveShipment.SHIPFROM_STATE = plant.state
                        objSaveShipment.SHIPFROM_COUNTRY = plant.country
                        objSaveShipment.SHIPFROM_ZIPCODE = plant.zipcode
                        objSaveShipment.SHIPFROM_PHONE = plant.Phone
                        objSaveShipment.SHIPFROM_FAX = ""
                        objSaveShipment.SHIPFROM_EMAIL = ""
                        objSaveShipment.PAYER_COMPANY = ""
                        objSaveShipment.PAYER_CONTACT = ""
                        objSaveShipment.PAYER_ADDRESSLINE1 = ""
                        objSaveShipment.PAYER_ADDRESSLINE2 = ""
                        objSaveShipment.PAYER_ADDRESSLINE3 = ""
                        objSaveShipment.PAYER_CITY = ""
                        objSaveShipment.PAYER_STATE = ""
                        objSaveShipment.PAYER_COUNTRY = ""
                        objSaveShipment.PAYER_ZIPCODE = ""
                        objSaveShipment.PAYER_PHONE = ""
                        objSaveShipment.PAYER_FAX = ""
                        objSaveShipment.PAYER_EMAIL = ""
                        ' The same account number sent as ShipperNumber and billed account.
                        objSaveShipment.ACCOUNT_NUMBER = account.UPSAccount
                        objSaveShipment.COST_CENTER = ""
                        objSaveShipment.SALES_ORDER = ""
                        objSaveShipment.SHIP_PROCESSED_DATE = ""
                        If IsDBNull(d("SHIPDATE")) = False Then
                            objSaveShipment.SHIP_DATE = d("SHIPDATE")
                        End If
                        objSaveShipment.USER_EMAIL = ""
                        objSaveShipment.LATITUDE = ""
                        objSaveShipment.LONGITUTE = ""
                        objSaveShipment.MODE_OF_TRASPORT = ""
                        objSaveShipment.FEEDERSYSTEM_ID = ""
                        If IsDBNull(d("PLANT_NAME")) = False Then
                            objSaveShipment.PLANT_NAME = d("PLANT_NAME")
                        End If
                        If IsDBNull(d("LOGIN_ID")) = False Then
                            objSaveShipment.CREATED_BY = d("LOGIN_ID")
                        End If
                        objSaveShipment.POD_DATETIME = ""
                        objSaveShipment.POD_SIGNATURE = ""
                        If IsDBNull(d("LOGIN_ID")) = False Then
                            objSaveShipment.LOGIN_ID = d("LOGIN_ID")
                        End If
                        ' The formatted TOTALWEIGHT, or "1.0" when the dimension lookup gave
                        ' nothing.
                        objSaveShipment.TOTAL_WEIGHT = weight
                        objSaveShipment.SUPPLIER_ID = ""
                        objSaveShipment.SHIPPER_COMPANY = plant.company
                        objSaveShipment.SHIPPER_CONTACT = plant.contact
                        objSaveShipment.SHIPPER_ADDRESSLINE1 = plant.streetAddress1
                        objSaveShipment.SHIPPER_ADDRESSLINE2 = plant.streetAddress2
                        objSaveShipment.SHIPPER_ADDRESSLINE3 = ""
                        objSaveShipment.SHIPPER_CITY = plant.city
                        objSaveShipment.SHIPPER_STATE = plant.state
                        objSaveShipment.SHIPPER_COUNTRY = plant.country
                        objSaveShipment.SHIPPER_ZIPCODE = plant.zipcode
                        objSaveShipment.SHIPPER_PHONE = plant.Phone
                        objSaveShipment.SHIPPER_FAX = ""
                        objSaveShipment.SHIPPER_EMAIL = ""
                        objSaveShipment.RoHS = ""
                        ' Status fields are fixed to shipped values because this branch runs only
                        ' after a tracking number was read.
                        objSaveShipment.ACTIVE_SHIPMENT = "true"
                        objSaveShipment.SHIPMENT_STATUS = "Shipped"
                        objSaveShipment.STATUS_CODE = "SPD"
                        objSaveShipment.POD_STATUS = "Shipped"
                        objSaveShipment.TRACKING_NUMBER = trackno
                        objSaveShipment.PICKUPCONFORMATION_NUM = ""
                        ' The single freight figure read from the reply fills both the published
                        ' and the discounted amount.
                        objSaveShipment.PUBLISHED_FREIGHT = freight
                        objSaveShipment.DISCOUNT_FREIGHT = freight
                        ' The connection string is handed over through both the connectionstring
                        ' and str properties.
                        objSaveShipment.connectionstring = connectionstring
                        objSaveShipment.str = connectionstring
                        objSaveShipment.ISSupplier = IsSupplier
                        objSaveShipment.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                        ' The whole parsed reply is passed along, not only the tracking number and
                        ' freight.
                        objSaveShipment.XMLForDocs = xmldoc
                        objSaveShipment.SaveShipment()

                    End If
                    ' Runs for both branches, with whichever update text was chosen above.
                    Try


                        Try
                            ' Reopens only when closed, since the first open attempt may have
                            ' failed or left the connection closed.
                            If shippingcon.State = ConnectionState.Closed Then
                                shippingcon.Open()
                            End If
                        Catch ex As Exception

                        End Try
                        Dim xcmd As New SqlClient.SqlCommand(xmlupdate, shippingcon)
                        xcmd.Parameters.AddWithValue("@service", service)
                        xcmd.Parameters.AddWithValue("@errordesc", responsestatus)
                        xcmd.Parameters.AddWithValue("@trackno", trackno)
                        xcmd.Parameters.AddWithValue("@freight", freight)
                        ' batchno is bound as text and ID with its column type, matching the two
                        ' columns that select the row.
                        xcmd.Parameters.AddWithValue("@batchno", d("batchno").ToString())
                        xcmd.Parameters.AddWithValue("@id", d("ID"))

                        ' When no batch row matches batchno and ID, this simply affects no rows
                        ' and the success message is still printed.
                        xcmd.ExecuteNonQuery()
                        ' Closing here frees the connection right away; the Finally block closes
                        ' it again, which has no effect on an already closed connection.
                        shippingcon.Close()
                        Console.WriteLine("Updated at ID " & d("ID").ToString() & " and delivery number " & d("REQUESTNO").ToString())

                    Catch ex As Exception
                        ' On the success branch the shipment is already saved at this point, so
                        ' the tracking number printed here is the only link between that record
                        ' and the batch row left without it.
                        Console.WriteLine("Update failed at ID " & d("ID").ToString() & " with tracking number " & trackno & ": " & ex.Message)
                    End Try

                End If
                ' Closes the response for every status reached here, whether or not it was
                ' processed.
                responseXML.Close()
            Catch ex As WebException

                ' The status is appended through VB string concatenation, which prints its numeric
                ' value rather than its name.
                Console.WriteLine("Web exception occured for " & d("ID").ToString() & " and delivery number " & d("REQUESTNO").ToString() & " Exception is " & ex.Message & " Code is " & ex.Status)
            End Try

        Catch ex As Exception

        Finally
            ' Runs on every path, so a connection left open by an early failure is still closed.
            shippingcon.Close()
        End Try
        ' Counts every call that returns, so it cannot tell a caller how many shipments succeeded.
        responsecount += 1
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull; any other value goes through CStr and then
    ''' SecurityElement.Escape, which replaces &lt;, &gt;, &amp;, " and ' with entities, e.g.
    ''' "A&amp;B &lt;Co&gt;" becomes "A&amp;amp;B &amp;lt;Co&amp;gt;".
    ''' </summary>
    Friend Shared Function XmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return System.Security.SecurityElement.Escape(CStr(value))
    End Function


End Class
