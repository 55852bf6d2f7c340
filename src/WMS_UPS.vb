' Sends shipment and void requests for one batch row to a shipping gateway over HTTP, then writes
' the gateway's answers back to SQL Server tables. The caller fills the public fields first:
' connectionstring, shippingurl, plant, account, service and the row d, plus TrackingNo for a
' void. It then calls processShipment_SOAP or voidShipment_SOAP. Each call builds an outer gateway
' envelope whose strContents1 element holds a UPS web-services envelope, posts it as UTF-8 and
' parses the XML reply. The results are saved with parameterized updates. Both calls replace
' shippingcon with a new connection, reopen it before each database step if it is closed, and
' close it again in Finally.
Imports System
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Data.SqlClient

Public Class WMS_UPS

    ''' <summary>
    ''' Address the shipment request is posted to. The void request does not read this field.
    ''' </summary>
    Public shippingurl As String = ""
    ''' <summary>
    ''' Must be set before either Sub runs, because each Sub builds shippingcon from this value at
    ''' call time.
    ''' </summary>
    Public connectionstring As String = ""
    ''' <summary>
    ''' Ship-from data. The label prints its company, street, city, state and zipcode, and the UPS
    ''' request sends the same data as both Shipper and ShipFrom.
    ''' </summary>
    Public plant As New PLANTADDRESS
    ''' <summary>
    ''' Supplies the UPS user id, password and account number for the security header and billing
    ''' section, and UPSURL, which is passed to the gateway inside its PWC block.
    ''' </summary>
    Public account As New Accounts
    Public ubatchid As String = ""
    Public uPLANTID As String = ""
    ''' <summary>
    ''' UPS service code, sent as Service/Code. Only "03" also gets a name, "UPS Ground", on the
    ''' packing slip; any other code leaves SERVICE empty there.
    ''' </summary>
    Public service As String = ""

    ''' <summary>
    ''' Initializers run in declaration order when the object is created, so url and str copy
    ''' shippingurl and connectionstring before any caller can set them. The requests read
    ''' shippingurl and connectionstring directly.
    ''' </summary>
    Private url As String = shippingurl
    ''' <summary>
    ''' The batch row being shipped or voided. Most columns are read by name, such as BatchNo, ID,
    ''' the SHIPTO fields, Qty and Item. The dimension id is read by position as ItemArray(19), so
    ''' the row's column order matters.
    ''' </summary>
    Public d As DataRow
    Private str As String = connectionstring
    ''' <summary>
    ''' Built at construction from str, before connectionstring can be set. Both Subs replace this
    ''' connection before using it.
    ''' </summary>
    Private shippingcon As New SqlClient.SqlConnection(str)
    Private lindex As String = ""
    ''' <summary>
    ''' Tracking number to void. It must equal the Tracking_No stored for the batch row, because the
    ''' void's batch update filters on it.
    ''' </summary>
    Public TrackingNo As String = ""
    Dim objSaveShipment As New SaveShipment
    


    ''' <summary>
    ''' Turns a month/day/year text into a year-month-dayThh:mm:ss string. The month and day are
    ''' padded to two digits, and the time comes from the current clock rather than from the input.
    ''' </summary>
    Public Function getDate(ByVal sdate As String)

        Dim month, day, hr, min, sec, year As String
        ' sdate needs at least three parts when split on "/", read as month, day, year. Fewer
        ' parts throw IndexOutOfRangeException, which this function does not catch.
        Dim mdy() As String = sdate.Split("/")

        year = mdy(2)
        month = mdy(0)
        day = mdy(1)
        ' Hour, minute and second are Integers from Now, stored here as their text.
        hr = Now.Hour
        min = Now.Minute
        sec = Now.Second

        ' Pads only a one-character value: "7" becomes "07", while "07" and "12" are kept as they
        ' are.
        If Val(month) < 10 Then
            If month.Length < 2 Then
                month = "0" & month
            End If
        End If

        If Val(day) < 10 Then
            If day.Length < 2 Then
                day = "0" & day
            End If
        End If

        ' These are plain Integer text with no leading zero, so any value below ten gets one; hour
        ' 9 becomes "09".
        If Val(hr) < 10 Then
            hr = "0" & hr
        End If

        If Val(min) < 10 Then
            min = "0" & min
        End If

        If Val(sec) < 10 Then
            sec = "0" & sec
        End If
        ' Example: month "3", day "7" and year text Y at 14:05:09 give Y-03-07T14:05:09. The year
        ' is used exactly as given.
        Return year & "-" & month & "-" & day & "T" & hr & ":" & min & ":" & sec
    End Function


    ''' <summary>
    ''' Sends one shipment request for row d through the gateway at shippingurl, then writes
    ''' tracking number, freight and status back to every row of its batch. All failures are caught
    ''' and printed; none is thrown to the caller.
    ''' </summary>
    Public Sub processShipment_SOAP()

        ' wgt starts at "1.0" so a package without a dimension row is still sent with a weight.
        ' Length stays empty in that case, so no Dimensions block is written.
        Dim wgt, Length As String
        Dim Xservice As String = ""

        Try
            ' The Try only guards the comparison. Xservice is used only as the SERVICE text on the
            ' packing slip.
            If service = "03" Then
                Xservice = "UPS Ground"

            End If
        Catch ex As Exception

        End Try

        wgt = "1.0"
        Length = ""

        Dim width, height As String
        width = ""
        height = ""

        ' A fresh connection per call, built from connectionstring as it is at this moment.
        shippingcon = New SqlClient.SqlConnection(connectionstring)

        Try

            ' A failed open is swallowed. The dimension query below then throws on the closed
            ' connection, that is caught too, and the request goes out with weight 1.0 and no
            ' dimensions.
            Try
                If shippingcon.State = ConnectionState.Closed Then
                    shippingcon.Open()
                End If
            Catch ex As Exception

            End Try

            Try
                Dim str As String
                str = "select * from MIVEREL_DIMENSION where [DIMENSION_ID]=@dimensionid"

                Dim cmd As New SqlClient.SqlDataAdapter(str, shippingcon)
                ' The twentieth column of d is the dimension id. It goes in as a parameter, not as
                ' SQL text.
                cmd.SelectCommand.Parameters.AddWithValue("@dimensionid", d.ItemArray(19))
                Dim ds As New DataSet

                cmd.Fill(ds)

                ' Only the first matching row is read. Weight is converted in its own Try, so a
                ' bad WEIGHT keeps "1.0" without skipping the dimensions.
                If ds.Tables(0).Rows.Count > 0 Then
                    Try
                        wgt = CDbl(ds.Tables(0).Rows(0)("WEIGHT"))
                        ' FormatNumber gives two decimal places, so 2.5 becomes "2.50".
                        wgt = FormatNumber(wgt, 2)
                    Catch ex As Exception

                    End Try
                 
                    Try
                        ' CInt rounds to a whole number, so 10.6 becomes 11. If WIDTH or HEIGHT
                        ' fails to convert, Length is already set while that value stays empty,
                        ' and the Dimensions block below is then dropped.
                        Length = CInt(ds.Tables(0).Rows(0)("LENGTH"))

                        width = CInt(ds.Tables(0).Rows(0)("WIDTH"))

                        height = CInt(ds.Tables(0).Rows(0)("HEIGHT"))
                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception

            End Try

            Dim xmlstr As String = ""
            ' Outer envelope for the gateway. processRequest carries the UPS request in
            ' strContents1, followed by a file name (tname) and option flags.
            xmlstr = xmlstr + "<soap:Envelope xmlns:xsd='http://www.w3.org/2001/XMLSchema' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'  xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'>"
            xmlstr = xmlstr + "<soap:Body>"
            xmlstr = xmlstr + "<processRequest xmlns='processRequest'>"
            xmlstr = xmlstr + "<strContents1>"


            ' Inner UPS envelope. Its first child is the gateway's PWC block, which holds printer
            ' and connection settings, the custom label and the packing slip. The UPS Header and
            ' ShipmentRequest come after it.
            xmlstr = xmlstr + "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:v1='http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0' xmlns:v11='http://www.ups.com/XMLSchema/XOLTWS/Ship/v1.0' xmlns:v12='http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0' xmlns:v13='http://www.ups.com/XMLSchema/XOLTWS/IF/v1.0'>"
            xmlstr = xmlstr + "<PWC xmlns='processRequest'>"
            xmlstr = xmlstr + "<OriginalResponseRequired>1</OriginalResponseRequired>"
            xmlstr = xmlstr + "<PrinterID></PrinterID>"
            ' account.UPSURL tells the gateway which UPS endpoint to call.
            xmlstr = xmlstr + "<URL>" & account.UPSURL & "</URL>"
            xmlstr = xmlstr + "<ProxyAddress />"
            xmlstr = xmlstr + "<PortNo />"
            xmlstr = xmlstr + "<NetWorkID />"
            xmlstr = xmlstr + "<NetWorkPassword />"
            xmlstr = xmlstr + "<VersionID />"
            xmlstr = xmlstr + "<PrintCommercialInvoice />"

            ' Custom label drawn by the gateway. Each PWC item is a STRING (font, VALUE, X, Y), a
            ' LINE (width SIZE from X,Y to X1,Y1) or a BARCODE. The layout spans about 800 by 1200
            ' units, with ship-from text at x 30 and ship-to text at x 420.
            Dim ups_Epl As String = ""
            ups_Epl = ups_Epl & "<PWLabel>" & vbCr & vbLf
            ups_Epl = ups_Epl & "<PRINTERID></PRINTERID>"
            
            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>BOLD</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>Ship From:</VALUE>"
            ups_Epl = ups_Epl & "<X>30</X>"
            ups_Epl = ups_Epl & "<Y>30</Y>"
            ups_Epl = ups_Epl & "</PWC>"


            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>REGULAR</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>" & plant.company & "</VALUE>"
            ups_Epl = ups_Epl & "<X>30</X>"
            ups_Epl = ups_Epl & "<Y>60</Y>"
            ups_Epl = ups_Epl & "</PWC>"


            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>REGULAR</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>" & plant.streetAddress1 & "</VALUE>"
            ups_Epl = ups_Epl & "<X>30</X>"
            ups_Epl = ups_Epl & "<Y>90</Y>"
            ups_Epl = ups_Epl & "</PWC>"


            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>REGULAR</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>" & plant.city & ", " & plant.state & "   " & plant.zipcode & "</VALUE>"
            ups_Epl = ups_Epl & "<X>30</X>"
            ups_Epl = ups_Epl & "<Y>120</Y>"
            ups_Epl = ups_Epl & "</PWC>"


            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>BOLD</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>Ship To:</VALUE>"
            ups_Epl = ups_Epl & "<X>420</X>"
            ups_Epl = ups_Epl & "<Y>30</Y>"
            ups_Epl = ups_Epl & "</PWC>"


            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>REGULAR</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>" & d("SHIPTOADDRESSLINE1") & "</VALUE>"
            ups_Epl = ups_Epl & "<X>420</X>"
            ups_Epl = ups_Epl & "<Y>60</Y>"
            ups_Epl = ups_Epl & "</PWC>"


            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>REGULAR</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>" & d("SHIPTOADDRESSLINE2") & vbCr & vbLf & "" & "</VALUE>"
            ups_Epl = ups_Epl & "<X>420</X>"
            ups_Epl = ups_Epl & "<Y>90</Y>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>REGULAR</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>" & d("SHIPTOCITY") & ", " & d("SHIPTOSTATE") & "  " & d("SHIPTOZIPCODE") & "</VALUE>"
            ups_Epl = ups_Epl & "<X>420</X>"
            ups_Epl = ups_Epl & "<Y>120</Y>"
            ups_Epl = ups_Epl & "</PWC>"


            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>REGULAR</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ' Country is fixed to US here, on the packing slip and in the UPS ShipTo address.
            ups_Epl = ups_Epl & "<VALUE>" & "US" & "</VALUE>"
            ups_Epl = ups_Epl & "<X>420</X>"
            ups_Epl = ups_Epl & "<Y>150</Y>"
            ups_Epl = ups_Epl & "</PWC>"


          
            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>24</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>BOLD</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>Customer: " & d("SHIPTOADDRESSLINE1") & "</VALUE>"
            ups_Epl = ups_Epl & "<X>30</X>"
            ups_Epl = ups_Epl & "<Y>560</Y>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>24</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>BOLD</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>Customer Order # : </VALUE>"
            ups_Epl = ups_Epl & "<X>30</X>"
            ups_Epl = ups_Epl & "<Y>620</Y>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>24</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>BOLD</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ' Column "S# O# #" is read by that exact name. The same value is sent again as PONO on
            ' the packing slip.
            ups_Epl = ups_Epl & "<VALUE>WM.com PO #: " & d("S# O# #") & "</VALUE>"
            ups_Epl = ups_Epl & "<X>30</X>"
            ups_Epl = ups_Epl & "<Y>680</Y>"
            ups_Epl = ups_Epl & "</PWC>"

            
            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>REGULAR</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ' Printed as month/day/year without padding, from the local clock at send time.
            ups_Epl = ups_Epl & "<VALUE>Processing Date: " & Now.Month & "/" & Now.Day & "/" & Now.Year & "</VALUE>"
            ups_Epl = ups_Epl & "<X>30</X>"
            ups_Epl = ups_Epl & "<Y>740</Y>"
            ups_Epl = ups_Epl & "</PWC>"



            
            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>25</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>BOLD</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ups_Epl = ups_Epl & "<VALUE>Wal-Mart Associate Scan ASN Below</VALUE>"
            ups_Epl = ups_Epl & "<X>90</X>"
            ups_Epl = ups_Epl & "<Y>800</Y>"
            ups_Epl = ups_Epl & "</PWC>"

        
            ' Four lines trace the border from (10,10) to (790,1190). A vertical line at x 400
            ' splits ship-from from ship-to down to y 320. Horizontal lines at y 320, 560 and 880
            ' separate the address, customer and ASN sections.
            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>LINE</TYPE>"
            ups_Epl = ups_Epl & "<SIZE>4</SIZE>"
            ups_Epl = ups_Epl & "<X>10</X>"
            ups_Epl = ups_Epl & "<Y>10</Y>"
            ups_Epl = ups_Epl & "<X1>790</X1>"
            ups_Epl = ups_Epl & "<Y1>10</Y1>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>LINE</TYPE>"
            ups_Epl = ups_Epl & "<SIZE>4</SIZE>"
            ups_Epl = ups_Epl & "<X>10</X>"
            ups_Epl = ups_Epl & "<Y>1190</Y>"
            ups_Epl = ups_Epl & "<X1>790</X1>"
            ups_Epl = ups_Epl & "<Y1>1190</Y1>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>LINE</TYPE>"
            ups_Epl = ups_Epl & "<SIZE>4</SIZE>"
            ups_Epl = ups_Epl & "<X>790</X>"
            ups_Epl = ups_Epl & "<Y>10</Y>"
            ups_Epl = ups_Epl & "<X1>790</X1>"
            ups_Epl = ups_Epl & "<Y1>1190</Y1>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>LINE</TYPE>"
            ups_Epl = ups_Epl & "<SIZE>4</SIZE>"
            ups_Epl = ups_Epl & "<X>10</X>"
            ups_Epl = ups_Epl & "<Y>10</Y>"
            ups_Epl = ups_Epl & "<X1>10</X1>"
            ups_Epl = ups_Epl & "<Y1>1190</Y1>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>LINE</TYPE>"
            ups_Epl = ups_Epl & "<SIZE>4</SIZE>"
            ups_Epl = ups_Epl & "<X>400</X>"
            ups_Epl = ups_Epl & "<Y>10</Y>"
            ups_Epl = ups_Epl & "<X1>400</X1>"
            ups_Epl = ups_Epl & "<Y1>320</Y1>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>LINE</TYPE>"
            ups_Epl = ups_Epl & "<SIZE>4</SIZE>"
            ups_Epl = ups_Epl & "<X>10</X>"
            ups_Epl = ups_Epl & "<Y>320</Y>"
            ups_Epl = ups_Epl & "<X1>790</X1>"
            ups_Epl = ups_Epl & "<Y1>320</Y1>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>LINE</TYPE>"
            ups_Epl = ups_Epl & "<SIZE>4</SIZE>"
            ups_Epl = ups_Epl & "<X>10</X>"
            ups_Epl = ups_Epl & "<Y>560</Y>"
            ups_Epl = ups_Epl & "<X1>790</X1>"
            ups_Epl = ups_Epl & "<Y1>560</Y1>"
            ups_Epl = ups_Epl & "</PWC>"

            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>LINE</TYPE>"
            ups_Epl = ups_Epl & "<SIZE>4</SIZE>"
            ups_Epl = ups_Epl & "<X>10</X>"
            ups_Epl = ups_Epl & "<Y>880</Y>"
            ups_Epl = ups_Epl & "<X1>790</X1>"
            ups_Epl = ups_Epl & "<Y1>880</Y1>"
            ups_Epl = ups_Epl & "</PWC>"


            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>STRING</TYPE>"
            ups_Epl = ups_Epl & "<FONT>"
            ups_Epl = ups_Epl & "<NAME>ARIAL</NAME>"
            ups_Epl = ups_Epl & "<SIZE>20</SIZE>"
            ups_Epl = ups_Epl & "<STYLE>BOLD</STYLE>"
            ups_Epl = ups_Epl & "</FONT>"
            ' The same ASN is printed as text here, encoded as the barcode below and sent, wrapped
            ' in asterisks, as ASN on the packing slip. Its last ten digits are the batch row's ID,
            ' so each shipment has its own.
            Dim asn As String = "0000171921" & CLng(d("ID")).ToString("D10")
            ups_Epl = ups_Epl & "<VALUE>" & asn & "</VALUE>"
            ups_Epl = ups_Epl & "<X>240</X>"
            ups_Epl = ups_Epl & "<Y>960</Y>"
            ups_Epl = ups_Epl & "</PWC>"

            
            ' The barcode encodes the same asn text printed above it, 700 units wide starting at x
            ' 40.
            ups_Epl = ups_Epl & "<PWC>"
            ups_Epl = ups_Epl & "<TYPE>BARCODE</TYPE>"
            ups_Epl = ups_Epl & "<VALUE>" & asn & "</VALUE>"
            ups_Epl = ups_Epl & "<X>40</X>"
            ups_Epl = ups_Epl & "<Y>1000</Y>"
            ups_Epl = ups_Epl & "<WIDTH>700</WIDTH>"
            ups_Epl = ups_Epl & "<HEIGHT>160</HEIGHT>"
            ups_Epl = ups_Epl & "</PWC>"



            ups_Epl = ups_Epl & "</PWLabel>"
            xmlstr = xmlstr + ups_Epl
            

            ' Packing slip data. Recipient fields, ship date and PO come from d, with one ITEMS
            ' entry holding the row's Qty, Item and Item Description. The ordering-party and price
            ' fields go empty.
            xmlstr = xmlstr & "<ECSReports>"
            xmlstr = xmlstr & "<WalmartPackingSlipReport>"
            xmlstr = xmlstr & "<WalmartPACKINGSLIP>"
            xmlstr = xmlstr & "<ORDERBYCOMPANY></ORDERBYCOMPANY>"
            xmlstr = xmlstr & "<ORDERBYADDRESS1></ORDERBYADDRESS1>"
            xmlstr = xmlstr & "<ORDERBYADDRESS2></ORDERBYADDRESS2>"
            xmlstr = xmlstr & "<ORDERBYCITY></ORDERBYCITY>"
            xmlstr = xmlstr & "<ORDERBYSTATE></ORDERBYSTATE>"
            xmlstr = xmlstr & "<ORDERBYCOUNTRY></ORDERBYCOUNTRY>"
            xmlstr = xmlstr & "<ORDERBYZIP></ORDERBYZIP>"
            xmlstr = xmlstr & "<SHIPTOCOMPANY>" & d("SHIPTOADDRESSLINE1") & "</SHIPTOCOMPANY>"
            xmlstr = xmlstr & "<SHIPTOADDRESS1>" & d("SHIPTOADDRESSLINE2") & " </SHIPTOADDRESS1>"
            xmlstr = xmlstr & "<SHIPTOADDRESS2></SHIPTOADDRESS2>"

            xmlstr = xmlstr & "<SHIPTOCITY>" & d("SHIPTOCITY") & "</SHIPTOCITY>"
            xmlstr = xmlstr & "<SHIPTOSTATE>" & d("SHIPTOSTATE") & "</SHIPTOSTATE>"
            xmlstr = xmlstr & "<SHIPTOCOUNTRY>" & "US" & "</SHIPTOCOUNTRY>"
            xmlstr = xmlstr & "<SHIPTOZIP>" & d("SHIPTOZIPCODE") & "</SHIPTOZIP>"
            xmlstr = xmlstr & "<SHIPDATE>" & d("Ship Date") & "</SHIPDATE>"
            xmlstr = xmlstr & "<PONO>" & d("S# O# #") & "</PONO>"
            xmlstr = xmlstr & "<ORDERNO></ORDERNO>"
            xmlstr = xmlstr & "<CARRIER>" & "UPS" & "</CARRIER>"
            xmlstr = xmlstr & "<SERVICE>" & Xservice & "</SERVICE>"
            xmlstr = xmlstr & "<SUBTOTAL></SUBTOTAL>"
            xmlstr = xmlstr & "<SHIPPINGHANDLING>0.00</SHIPPINGHANDLING>"
            xmlstr = xmlstr & "<SALESTAX></SALESTAX>"
            xmlstr = xmlstr & "<SHIPMENTTOTAL></SHIPMENTTOTAL>"
            xmlstr = xmlstr & "<ASN>*" & asn & "*</ASN>"
            xmlstr = xmlstr & "<RETURNBARCODE>*022319508101198*</RETURNBARCODE>"
            xmlstr = xmlstr & "<PACKAGES>"
            xmlstr = xmlstr & "<ITEMS>"
            xmlstr = xmlstr & "<QUANTITY>" & d("Qty") & "</QUANTITY>"
            xmlstr = xmlstr & "<MODEL>" & d("Item") & "</MODEL>"
            xmlstr = xmlstr & "<ITEMNO>" & d("Item") & "</ITEMNO>"
            xmlstr = xmlstr & "<ITEMDESCRIPTION>" & d("Item Description") & "</ITEMDESCRIPTION>"
            xmlstr = xmlstr & "<UNITPRICE></UNITPRICE>"
            xmlstr = xmlstr & "<TOTALPRICE></TOTALPRICE>"
            xmlstr = xmlstr & "</ITEMS>"
            xmlstr = xmlstr & "</PACKAGES>"
            xmlstr = xmlstr & "</WalmartPACKINGSLIP>"
            xmlstr = xmlstr & "</WalmartPackingSlipReport>"
            xmlstr = xmlstr & "</ECSReports>"

            xmlstr = xmlstr + "</PWC>"
            xmlstr = xmlstr + "<soapenv:Header>"
            ' UPS user id and password come from account and go in the UsernameToken.
            xmlstr = xmlstr + "<v1:UPSSecurity>"
            xmlstr = xmlstr + "<v1:UsernameToken>"
            xmlstr = xmlstr + "<v1:Username>" & account.UPSUserid & "</v1:Username>"
            xmlstr = xmlstr + "<v1:Password>" & account.UPSPassword & "</v1:Password>"
            xmlstr = xmlstr + "</v1:UsernameToken>"
            xmlstr = xmlstr + "<v1:ServiceAccessToken>"
            xmlstr = xmlstr + "<v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber>"
            xmlstr = xmlstr + "</v1:ServiceAccessToken>"
            xmlstr = xmlstr + "</v1:UPSSecurity>"
            xmlstr = xmlstr + "</soapenv:Header>"
            xmlstr = xmlstr + "<soapenv:Body>"
            xmlstr = xmlstr + "<v11:ShipmentRequest>"
            xmlstr = xmlstr + "<v12:Request>"
            xmlstr = xmlstr + "<v12:RequestOption>nonvalidate</v12:RequestOption>"
            xmlstr = xmlstr + "</v12:Request>"
            xmlstr = xmlstr + "<v11:Shipment>"
            xmlstr = xmlstr + "<v11:Description>products</v11:Description>"
            xmlstr = xmlstr + "<v11:Shipper>"
            xmlstr = xmlstr + "<v11:Name>" & plant.company & "</v11:Name>"
            xmlstr = xmlstr + "<v11:AttentionName>" & plant.contact & "</v11:AttentionName>"
            xmlstr = xmlstr + "<v11:TaxIdentificationNumber />"
            xmlstr = xmlstr + "<v11:Phone>"
            xmlstr = xmlstr + "<v11:Number>" & plant.Phone & "</v11:Number>"
            xmlstr = xmlstr + "<v11:Extension />"
            xmlstr = xmlstr + "</v11:Phone>"
            xmlstr = xmlstr + "<v11:ShipperNumber>" & account.UPSAccount & "</v11:ShipperNumber>"
            xmlstr = xmlstr + "<v11:FaxNumber />"
            xmlstr = xmlstr + "<v11:EMailAddress />"
            xmlstr = xmlstr + "<v11:Address>"
            xmlstr = xmlstr + "<v11:AddressLine>" & plant.streetAddress1 & "</v11:AddressLine>"
            xmlstr = xmlstr + "<v11:AddressLine>" & plant.streetAddress2 & "</v11:AddressLine>"
            xmlstr = xmlstr + "<v11:AddressLine />"
            xmlstr = xmlstr + "<v11:City>" & plant.city & "</v11:City>"
            xmlstr = xmlstr + "<v11:StateProvinceCode>" & plant.state & "</v11:StateProvinceCode>"
            xmlstr = xmlstr + "<v11:PostalCode>" & plant.zipcode & "</v11:PostalCode>"
            xmlstr = xmlstr + "<v11:CountryCode>" & plant.country & "</v11:CountryCode>"
            xmlstr = xmlstr + "</v11:Address>"
            xmlstr = xmlstr + "</v11:Shipper>"
            xmlstr = xmlstr + "<v11:ShipTo>"
            ' SHIPTOCONTACT becomes the UPS Name. SHIPTOADDRESSLINE1, which the label and slip
            ' print as the customer, becomes AttentionName. SHIPTOADDRESSLINE2 is the only street
            ' line sent.
            xmlstr = xmlstr + "<v11:Name>" & d("SHIPTOCONTACT") & "</v11:Name>"
            xmlstr = xmlstr + "<v11:AttentionName>" & d("SHIPTOADDRESSLINE1") & "</v11:AttentionName>"
            xmlstr = xmlstr + "<v11:TaxIdentificationNumber />"
            xmlstr = xmlstr + "<v11:Phone>"
            xmlstr = xmlstr + "<v11:Number>9999999999</v11:Number>"
            xmlstr = xmlstr + "<v11:Extension />"
            xmlstr = xmlstr + "</v11:Phone>"
            xmlstr = xmlstr + "<v11:FaxNumber />"
            xmlstr = xmlstr + "<v11:EMailAddress />"
            xmlstr = xmlstr + "<v11:Address>"
            xmlstr = xmlstr + "<v11:AddressLine>" & d("SHIPTOADDRESSLINE2") & "</v11:AddressLine>"
            xmlstr = xmlstr + "<v11:AddressLine />"
            xmlstr = xmlstr + "<v11:AddressLine />"
            xmlstr = xmlstr + "<v11:City>" & d("SHIPTOCITY") & "</v11:City>"
            xmlstr = xmlstr + "<v11:StateProvinceCode>" & d("SHIPTOSTATE") & "</v11:StateProvinceCode>"
            xmlstr = xmlstr + "<v11:PostalCode>" & d("SHIPTOZIPCODE") & "</v11:PostalCode>"
            xmlstr = xmlstr + "<v11:CountryCode>US</v11:CountryCode>"
            xmlstr = xmlstr + "</v11:Address>"
            xmlstr = xmlstr + "</v11:ShipTo>"
            xmlstr = xmlstr + "<v11:ShipFrom>"
            xmlstr = xmlstr + "<v11:Name>" & plant.company & "</v11:Name>"
            xmlstr = xmlstr + "<v11:AttentionName>" & plant.contact & "</v11:AttentionName>"
            xmlstr = xmlstr + "<v11:TaxIdentificationNumber />"
            xmlstr = xmlstr + "<v11:Phone>"
            xmlstr = xmlstr + "<v11:Number>" & plant.Phone & "</v11:Number>"
            xmlstr = xmlstr + "<v11:Extension />"
            xmlstr = xmlstr + "</v11:Phone>"
            xmlstr = xmlstr + "<v11:FaxNumber />"
            xmlstr = xmlstr + "<v11:Address>"
            xmlstr = xmlstr + "<v11:AddressLine>" & plant.streetAddress1 & "</v11:AddressLine>"
            xmlstr = xmlstr + "<v11:AddressLine>" & plant.streetAddress2 & "</v11:AddressLine>"
            xmlstr = xmlstr + "<v11:City>" & plant.city & "</v11:City>"
            xmlstr = xmlstr + "<v11:StateProvinceCode>" & plant.state & "</v11:StateProvinceCode>"
            xmlstr = xmlstr + "<v11:PostalCode>" & plant.zipcode & "</v11:PostalCode>"
            xmlstr = xmlstr + "<v11:CountryCode>" & plant.country & "</v11:CountryCode>"
            xmlstr = xmlstr + "</v11:Address>"
            xmlstr = xmlstr + "</v11:ShipFrom>"
            ' Type 01 with BillShipper charges the shipment to account.UPSAccount, the same number
            ' sent as ShipperNumber.
            xmlstr = xmlstr + "<v11:PaymentInformation>"
            xmlstr = xmlstr + "<v11:ShipmentCharge>"
            xmlstr = xmlstr + "<v11:Type>01</v11:Type>"
            xmlstr = xmlstr + "<v11:BillShipper>"
            xmlstr = xmlstr + "<v11:AccountNumber>" & account.UPSAccount & "</v11:AccountNumber>"
            xmlstr = xmlstr + "</v11:BillShipper>"
            xmlstr = xmlstr + "</v11:ShipmentCharge>"
            xmlstr = xmlstr + "</v11:PaymentInformation>"
            xmlstr = xmlstr + "<v11:ShipmentRatingOptions>"
            xmlstr = xmlstr + "<v11:NegotiatedRatesIndicator />"
            xmlstr = xmlstr + "</v11:ShipmentRatingOptions>"
            xmlstr = xmlstr + "<v11:Service>"
            ' The same service field drives both this code and the service name on the packing
            ' slip.
            xmlstr = xmlstr + "<v11:Code>" & service & "</v11:Code>"
            xmlstr = xmlstr + "</v11:Service>"
            xmlstr = xmlstr + "<v11:ShipmentServiceOptions />"
            xmlstr = xmlstr + "<v11:Package>"
            xmlstr = xmlstr + "<v11:Description>Products</v11:Description>"
            xmlstr = xmlstr + "<v11:Packaging>"
            xmlstr = xmlstr + "<v11:Code>02</v11:Code>"
            xmlstr = xmlstr + "</v11:Packaging>"
            Dim dimension As String = ""



            Try
                ' Dimensions are sent only when LENGTH was read. CInt throws on an empty width or
                ' height, and the Catch then drops the whole block so no partial element is sent.
                ' Example: 12, 8 and 6 give Length 12, Width 8, Height 6 in inches.
                If Not (Length = "") Then
                    dimension = dimension + "<v11:Dimensions>"
                    dimension = dimension + "<v11:UnitOfMeasurement>"
                    dimension = dimension + "<v11:Code>IN</v11:Code>"
                    dimension = dimension + "</v11:UnitOfMeasurement>"
                    dimension = dimension + "<v11:Length>" & CInt(Length) & "</v11:Length>"

                    dimension = dimension + "<v11:Width>" & CInt(width) & "</v11:Width>"

                    dimension = dimension + "<v11:Height>" & CInt(height) & "</v11:Height>"
                    dimension = dimension + "</v11:Dimensions>"
                End If
            Catch ex As Exception
                dimension = ""
            End Try
            xmlstr = xmlstr + dimension

            xmlstr = xmlstr + "<v11:PackageWeight>"
            xmlstr = xmlstr + "<v11:UnitOfMeasurement>"
            xmlstr = xmlstr + "<v11:Code>LBS</v11:Code>"
            xmlstr = xmlstr + "</v11:UnitOfMeasurement>"
            ' wgt is "1.0" unless the dimension row supplied a weight, always sent in pounds.
            xmlstr = xmlstr + "<v11:Weight>" & wgt & "</v11:Weight>"
            xmlstr = xmlstr + "</v11:PackageWeight>"
            ' Two reference numbers, codes 03 and 04, are sent with empty values.
            xmlstr = xmlstr + "<v11:ReferenceNumber>"
            xmlstr = xmlstr + "<v11:Code>03</v11:Code>"
            xmlstr = xmlstr + "<v11:Value></v11:Value>"
            xmlstr = xmlstr + "</v11:ReferenceNumber>"
            xmlstr = xmlstr + "<v11:ReferenceNumber>"
            xmlstr = xmlstr + "<v11:Code>04</v11:Code>"
            xmlstr = xmlstr + "<v11:Value></v11:Value>"
            xmlstr = xmlstr + "</v11:ReferenceNumber>"
            xmlstr = xmlstr + "<v11:PackageServiceOptions />"
            xmlstr = xmlstr + "</v11:Package>"
            xmlstr = xmlstr + "</v11:Shipment>"
            ' UPS is asked for a GIF label on 4 by 6 stock.
            xmlstr = xmlstr + "<v11:LabelSpecification>"
            xmlstr = xmlstr + "<v11:LabelImageFormat>"
            xmlstr = xmlstr + "<v11:Code>GIF</v11:Code>"
            xmlstr = xmlstr + "</v11:LabelImageFormat>"
            xmlstr = xmlstr + "<v11:LabelStockSize>"
            xmlstr = xmlstr + "<v11:Height>4</v11:Height>"
            xmlstr = xmlstr + "<v11:Width>6</v11:Width>"
            xmlstr = xmlstr + "</v11:LabelStockSize>"
            xmlstr = xmlstr + "</v11:LabelSpecification>"
            xmlstr = xmlstr + "</v11:ShipmentRequest>"
            xmlstr = xmlstr + "</soapenv:Body>"
            xmlstr = xmlstr + "</soapenv:Envelope>"
            xmlstr = xmlstr + "</strContents1>" 
            ' This is the file name for the gateway; batch 123 gives "MIVEREL_UPS_123_.xml".
            xmlstr = xmlstr & "<tname>" & "MIVEREL_UPS_" & d("BatchNo") & "_" & "" & ".xml</tname>"
            xmlstr = xmlstr + "<isEncript/>"
            xmlstr = xmlstr + "<opt1> xmlns='processRequest'</opt1>"
            xmlstr = xmlstr + "<opt2></opt2>"
            xmlstr = xmlstr + "<opt3/>"
            xmlstr = xmlstr + "<opt4/>"
            xmlstr = xmlstr + "<opt5/>"
            xmlstr = xmlstr + "<opt6/>"
            xmlstr = xmlstr + "<opt7/>"
            xmlstr = xmlstr + "<opt8/>"
            xmlstr = xmlstr + "<opt9/>"
            xmlstr = xmlstr + "<opt10>Y</opt10>"

            xmlstr = xmlstr + "</processRequest>"
            xmlstr = xmlstr + "</soap:Body>"
            xmlstr = xmlstr + "</soap:Envelope>"

            Try
                ' Only ampersands are escaped, and the replace runs over the finished string,
                ' markup included. Any entity written into the markup above would be doubled:
                ' "&amp;" would become "&amp;amp;".
                xmlstr = xmlstr.Replace("&", "&amp;")
            Catch ex As Exception

            End Try

            ' The shipment goes to shippingurl, read at call time.
            Dim req As HttpWebRequest = HttpWebRequest.Create(shippingurl)

            ' Redirects are not followed. A 3xx reply comes back as the response, fails the OK
            ' check, and nothing is parsed or saved. Replies of 400 and above make GetResponse
            ' throw, which the outer Catch handles.
            req.AllowAutoRedirect = False
            req.Method = "POST"
            req.ContentType = "text/xml; charset=utf-8"

            Dim reqStream As Stream = req.GetRequestStream()
            ' The body is UTF-8, as the content type says, whatever the machine's code page.
            Dim XMLBytes As Byte() = Encoding.UTF8.GetBytes(xmlstr)
            reqStream.Write(XMLBytes, 0, XMLBytes.Length)
            reqStream.Close()

            Dim resp As HttpWebResponse = Nothing
            resp = req.GetResponse()
            ' Only a 200 reply is read and saved.
            If resp.StatusCode = HttpStatusCode.OK Then
                Dim str As Stream = resp.GetResponseStream()
                Dim reader As New StreamReader(str)
                Dim st As String = reader.ReadToEnd()
                ' Closing the reader frees the connection for the next request to the gateway.
                reader.Close()
                Dim xmldoc As New XmlDocument
                ' With no resolver, external DTDs and entities named in the reply are not fetched.
                xmldoc.XmlResolver = Nothing
                xmldoc.LoadXml(st)

                Dim trackno, freight, status As String
                trackno = ""
                freight = ""
                status = ""
                Try
                    ' GetElementsByTagName matches the qualified name, prefix included, anywhere
                    ' in the document. The first Error element's text becomes the status; without
                    ' one the status is Processed, even when no tracking number is found.
                    If xmldoc.GetElementsByTagName("Error").Count > 0 Then
                        status = xmldoc.GetElementsByTagName("Error")(0).InnerText
                    Else
                        status = "Processed"
                    End If
                Catch ex As Exception

                End Try
                Try
                    ' Both values share one Try. A missing TrackingNumber leaves both empty, while
                    ' a missing TotalFreight keeps the tracking number and leaves freight empty.
                    ' "USD" is stripped, so "12.34USD" becomes "12.34".
                    trackno = xmldoc.GetElementsByTagName("TrackingNumber")(0).InnerText
                    freight = xmldoc.GetElementsByTagName("TotalFreight")(0).InnerText.Replace("USD", "")
                Catch ex As Exception

                End Try


                Try
                    freight = freight.Replace("USD", "")
                Catch ex As Exception
                    
                End Try
                Try
                    ' The connection may still be open from the dimension query; it is reopened
                    ' only if closed.
                    If shippingcon.State = ConnectionState.Closed Then
                        shippingcon.Open()
                    End If
                Catch ex As Exception

                End Try

                Try
                    Dim str1 As String
                    ' The status is written even when it holds error text, in which case tracking
                    ' and freight may be empty strings.
                    str1 = "update MIVEREL_BATCH_SHIPMENTS set Tracking_No =@trackno,Freight=@freight , status=@status  where batchno=@batchno  "

                    Dim cmd1 As New SqlClient.SqlCommand(str1, shippingcon)
                    cmd1.Parameters.AddWithValue("@trackno", trackno)
                    cmd1.Parameters.AddWithValue("@freight", freight)
                    cmd1.Parameters.AddWithValue("@status", status)
                    cmd1.Parameters.AddWithValue("@batchno", d("batchno"))
                    cmd1.ExecuteNonQuery()
                    shippingcon.Close()
                Catch ex As Exception
                    ' A failed update prints the batch and tracking number, and the method still
                    ' returns normally.
                    Console.WriteLine("Update failed for batch " & d("batchno").ToString() & " with tracking number " & trackno & ": " & ex.Message)
                End Try
            End If
            ' Runs for every response that GetResponse returns, whether or not it was OK.
            resp.Close()
        Catch ex As Exception
            ' Send or parse failures land here before the update, so the batch rows keep their
            ' earlier values.
            Console.WriteLine("UPS shipment failed: " & ex.Message)
        Finally
            ' Also runs after paths that already closed the connection; closing a closed
            ' SqlConnection has no effect.
            shippingcon.Close()
        End Try
    End Sub

   
    ''' <summary>
    ''' Cancels the UPS shipment numbered TrackingNo through the gateway, then records the result on
    ''' the batch row. On success it also marks the shipment row cancelled. d and TrackingNo must be
    ''' set first, and every failure is swallowed without output.
    ''' </summary>
    Public Sub voidShipment_SOAP()
        shippingcon = New SqlClient.SqlConnection(connectionstring)

        Try


            Try
                If shippingcon.State = ConnectionState.Closed Then
                    shippingcon.Open()
                End If
            Catch ex As Exception

            End Try

            ' Uses the same gateway wrapping as the shipment, but the UPS envelope sits inside a
            ' URequest element. The gateway's PWC block is inside VoidShipmentRequest and carries
            ' no label or slip.
            Dim xmlstr As String = ""
            xmlstr = xmlstr + "<soap:Envelope xmlns:xsd='http://www.w3.org/2001/XMLSchema' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'  xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'>"
            xmlstr = xmlstr + "<soap:Body>"
            xmlstr = xmlstr + "<processRequest xmlns='processRequest'>"
            xmlstr = xmlstr + "<strContents1>"
            xmlstr = xmlstr + "<URequest>"

            xmlstr = xmlstr + "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:v1='http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0' xmlns:v11='http://www.ups.com/XMLSchema/XOLTWS/Void/v1.1' xmlns:v12='http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0'>"
            xmlstr = xmlstr + "<soapenv:Header>"
            xmlstr = xmlstr + "<v1:UPSSecurity>"
            xmlstr = xmlstr + "<v1:UsernameToken>"
            xmlstr = xmlstr + "<v1:Username>" & account.UPSUserid & "</v1:Username>"
            xmlstr = xmlstr + "<v1:Password>" & account.UPSPassword & "</v1:Password>"
            xmlstr = xmlstr + "</v1:UsernameToken>"
            xmlstr = xmlstr + "<v1:ServiceAccessToken>"
            xmlstr = xmlstr + "<v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber>"
            xmlstr = xmlstr + "</v1:ServiceAccessToken>"
            xmlstr = xmlstr + "</v1:UPSSecurity>"
            xmlstr = xmlstr + "</soapenv:Header>"
            xmlstr = xmlstr + "<soapenv:Body>"
            xmlstr = xmlstr + "<v11:VoidShipmentRequest>"
            xmlstr = xmlstr + "<PWC>"
            xmlstr = xmlstr + "<OriginalResponseRequired>1</OriginalResponseRequired>"
            xmlstr = xmlstr + "<PrinterID></PrinterID>"
            ' The UPS endpoint for the void comes from account.UPSURL, as the ship's does.
            xmlstr = xmlstr + "<URL>" & account.UPSURL & "</URL>"
            xmlstr = xmlstr + "<ProxyAddress></ProxyAddress>"
            xmlstr = xmlstr + "<PortNo></PortNo>"
            xmlstr = xmlstr + "<NetWorkID></NetWorkID>"
            xmlstr = xmlstr + "<NetWorkPassword></NetWorkPassword>"
            xmlstr = xmlstr + "<VersionID></VersionID>"
            xmlstr = xmlstr + "<PrintCommercialInvoice></PrintCommercialInvoice>"
            xmlstr = xmlstr + "</PWC>"

            xmlstr = xmlstr + "<v12:Request>"
            xmlstr = xmlstr + "<v12:RequestAction>1</v12:RequestAction>"
            xmlstr = xmlstr + "<v12:TransactionReference>"
            xmlstr = xmlstr + "<v12:CustomerContext>"

            xmlstr = xmlstr + "</v12:CustomerContext>"
            xmlstr = xmlstr + "<v12:XpciVersion>1.0</v12:XpciVersion>"
            xmlstr = xmlstr + "</v12:TransactionReference>"
            xmlstr = xmlstr + "</v12:Request>"
            xmlstr = xmlstr + "<v11:VoidShipment>"
            ' TrackingNo is sent as the shipment identification number to cancel.
            xmlstr = xmlstr + "<v11:ShipmentIdentificationNumber>" & TrackingNo & "</v11:ShipmentIdentificationNumber>"
            xmlstr = xmlstr + "</v11:VoidShipment>"
            xmlstr = xmlstr + "</v11:VoidShipmentRequest>"
            xmlstr = xmlstr + "</soapenv:Body>"
            xmlstr = xmlstr + "</soapenv:Envelope>"
            xmlstr = xmlstr + "</URequest>"
            xmlstr = xmlstr + "</strContents1>"
            ' Gateway file name: batch 123 gives "SAP_GENERIC_VOID_123_.xml".
            xmlstr = xmlstr & "<tname>" & "SAP_GENERIC_VOID_" & d("BatchNo") & "_" & "" & ".xml</tname>"
            xmlstr = xmlstr + "<isEncript/>"
            ' Doubled quotes give the text xmlns="processRequest" here, where the shipment's opt1
            ' uses single quotes.
            xmlstr = xmlstr + "<opt1> xmlns=""processRequest""</opt1>"
            xmlstr = xmlstr + "<opt2></opt2>"
            xmlstr = xmlstr + "<opt3/>"
            xmlstr = xmlstr + "<opt4/>"
            xmlstr = xmlstr + "<opt5/>"
            xmlstr = xmlstr + "<opt6/>"
            xmlstr = xmlstr + "<opt7/>"
            xmlstr = xmlstr + "<opt8/>"
            xmlstr = xmlstr + "<opt9/>"
            xmlstr = xmlstr + "<opt10>Y</opt10>"
            xmlstr = xmlstr + "</processRequest>"
            xmlstr = xmlstr + "</soap:Body>"
            xmlstr = xmlstr + "</soap:Envelope>"

            Try
                ' Ampersands are escaped over the whole finished string, markup included, as in
                ' the shipment.
                xmlstr = xmlstr.Replace("&", "&amp;")
            Catch ex As Exception

            End Try
            ' The void posts to the VoidServiceUrl setting, or else to this fixed gateway address;
            ' shippingurl has no effect on it.
            Dim req As HttpWebRequest = HttpWebRequest.Create(If(ConfigurationManager.AppSettings("VoidServiceUrl"), "https://demo.shipgateway.example/api/service.asmx"))

            ' Same redirect and status handling as the shipment: only a 200 reply is parsed, and
            ' 400 and above throw into the outer Catch.
            req.AllowAutoRedirect = False
            req.Method = "POST"
            req.ContentType = "text/xml; charset=utf-8"

            Dim reqStream As Stream = req.GetRequestStream()
            Dim XMLBytes As Byte() = Encoding.UTF8.GetBytes(xmlstr)
            reqStream.Write(XMLBytes, 0, XMLBytes.Length)
            reqStream.Close()

            Dim resp As HttpWebResponse = Nothing
            resp = req.GetResponse()
            If resp.StatusCode = HttpStatusCode.OK Then
                Dim str As Stream = resp.GetResponseStream()
                Dim reader As New StreamReader(str)
                Dim st As String = reader.ReadToEnd()
                ' Closing the reader frees the connection for the next request to the gateway.
                reader.Close()
                Dim xmldoc As New XmlDocument
                xmldoc.XmlResolver = Nothing
                xmldoc.LoadXml(st)

                Dim status As String
                status = ""
                Dim ErrorNodes As XmlNodeList
                Try
                    ' The path is rooted and uses no namespace manager. It finds errors only when
                    ' the reply's root element is VoidShipmentResponse in no namespace; otherwise
                    ' no nodes match and the status becomes Cancelled.
                    ErrorNodes = xmldoc.SelectNodes("/VoidShipmentResponse/Response/Error")
                    If ErrorNodes.Count >= 1 Then
                        ' The status is the first ErrorDescription. If that node is absent, the
                        ' NullReferenceException is caught and status stays empty, which also
                        ' blocks the shipment-row update below.
                        status = xmldoc.SelectSingleNode("/VoidShipmentResponse/Response/Error/ErrorDescription").InnerText
                    Else
                        status = "Cancelled"
                    End If
                Catch ex As Exception

                End Try
               

                Try
                    If shippingcon.State = ConnectionState.Closed Then
                        shippingcon.Open()
                    End If
                Catch ex As Exception

                End Try

                Try
                    Dim str1 As String
                    ' Narrower than the shipment's update: only the row with this batch, ID and
                    ' stored tracking number changes, so a TrackingNo that does not match updates
                    ' nothing.
                    str1 = "update MIVEREL_BATCH_SHIPMENTS set [Status] =@status  where batchno=@batchno and ID=@id and tracking_no=@trackingno  "

                    Dim cmd1 As New SqlClient.SqlCommand(str1, shippingcon)
                    cmd1.Parameters.AddWithValue("@status", status)
                    cmd1.Parameters.AddWithValue("@batchno", d("batchno"))
                    cmd1.Parameters.AddWithValue("@id", d("ID"))
                    cmd1.Parameters.AddWithValue("@trackingno", TrackingNo)
                    cmd1.ExecuteNonQuery()
                    ' Closed after each update; the next block reopens it.
                    shippingcon.Close()
                Catch ex As Exception

                End Try

                Try
                    If shippingcon.State = ConnectionState.Closed Then
                        shippingcon.Open()
                    End If
                Catch ex As Exception

                End Try
                Try
                    ' Only a void the gateway answered without an error cancels the shipment row.
                    If status <> "Cancelled" Then Exit Try
                    Dim void_str As String
                    ' Date.Now goes as a date parameter, so no culture's text format is involved.
                    void_str = "UPDATE MIVEREL_SHIPMENTS SET SHIPMENT_STATUS ='Cancelled',[STATUS_CODE]='CAN',ACTIVE_SHIPMENT=0,SHIP_CANCELLED_DATE=@now, UPDATED_ON=@now  WHERE SHIPPING_NUM=@shippingnum and PLANT_ID=@plantid and COMPANY_ID=@companyid"
                    Dim cmd As New SqlClient.SqlCommand(void_str, shippingcon)
                    cmd.Parameters.AddWithValue("@now", Date.Now)
                    ' The shipment row is found by the batch row's ECS_SHIPPINGNO and PLANT_ID,
                    ' with CUSTOMER_ID matched against COMPANY_ID.
                    cmd.Parameters.AddWithValue("@shippingnum", d("ECS_SHIPPINGNO"))
                    cmd.Parameters.AddWithValue("@plantid", d("PLANT_ID"))
                    cmd.Parameters.AddWithValue("@companyid", d("CUSTOMER_ID"))
                    cmd.ExecuteNonQuery()
                    shippingcon.Close()
                Catch ex As Exception

                End Try

            End If
            ' Closed for every returned response, OK or not.
            resp.Close()
        Catch ex As Exception

        Finally
            ' Closes the connection on every path, including an exception thrown before any
            ' update.
            shippingcon.Close()
        End Try
    End Sub
End Class
