' Runs one shipping batch described by the XmlDocument in xml; the caller must set xml and
' connectionstring before calling statBatch. statBatch reads the batch id, plant, shipping URL and
' supplier settings from the XML, loads the plant address, FedEx and UPS account data and
' service-level codes for that plant, then runs a stored procedure that returns the batch's
' shipment rows. For each row it looks up the service level, then hands the row to a new FedEx or
' UPS worker thread. A row with no service level gets an error text through UpdateErrorInfo.
' Option Strict Off lets DataRow values, typed Object, be assigned and concatenated without casts.
Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Threading
Public Class Batch
    ''' <summary>
    ''' Set to the SHIPPINGENGINE_URL element by statBatch and handed to every worker, so any value
    ''' set beforehand is replaced when that element is read.
    ''' </summary>
    Public shippingurl As String = ""
    Public connectionstring As String = ""
    ''' <summary>
    ''' GetElementsByTagName searches the whole document and Item(0) takes the first match, so a
    ''' repeated tag anywhere in the XML resolves to its first occurrence.
    ''' </summary>
    Public xml As New XmlDocument
    ''' <summary>
    ''' Filled from the plant's location row and then given to every FedEx and UPS worker.
    ''' </summary>
    Dim plantadd As New PLANTADDRESS
    Dim accountobj As New Accounts
    ''' <summary>
    ''' Loaded with the plant's ship-via list but not passed to any worker in this method.
    ''' </summary>
    Dim shipviaobj As New SHIPVIA
    Dim objSaveShipment As New SaveShipment

    ''' <summary>
    ''' Any exception not caught inside ends the run and prints its message. Threads already started
    ''' keep running, because only some of them are ever joined.
    ''' </summary>
    Public Sub statBatch()
        Dim batchid As String = String.Empty
        Dim SupplierfromXML As String = String.Empty
        Dim XPLANTIDfromXML As String = String.Empty
        Dim SUPPLIER_PLANTID As String = String.Empty

        ' The batch's own queries use the caller's database, as its threads do.
        Dim con As SqlConnection = New SqlConnection(connectionstring)
        Console.WriteLine("Connection string is " & connectionstring)
        Try
            ' A missing tag makes Item(0) return Nothing, and the InnerText call then throws. The
            ' rest of this block is skipped and the values still unread stay empty, so the order
            ' of these reads matters.
            batchid = xml.GetElementsByTagName("BATCHID").Item(0).InnerText.Trim()
            XPLANTIDfromXML = xml.GetElementsByTagName("PLANTID").Item(0).InnerText
            shippingurl = xml.GetElementsByTagName("SHIPPINGENGINE_URL").Item(0).InnerText
            SupplierfromXML = xml.GetElementsByTagName("ISSUPPIER").Item(0).InnerText
            SUPPLIER_PLANTID = xml.GetElementsByTagName("SUPPLIER_PLANTID").Item(0).InnerText
        Catch ex As Exception
            Console.WriteLine("exception in getting batch,plantid,shipping url " & ex.Message)
        End Try
        Try
            ' A failed open is only logged. The queries below then run against this same
            ' connection.
            If con.State = ConnectionState.Closed Then
                con.Open()
            End If
        Catch ex As Exception
            Console.WriteLine("error in opening connection " & ex.Message)
        End Try

        Try
            'Get Plant Information
            Dim strQuery As String = "select * from xcarrier_location where PLANT_ID=@PLANT_ID"
            ' All plant-level lookups below filter on the PLANT_ID text taken from the XML.
            Dim SqlAdapter1 As SqlDataAdapter = New SqlDataAdapter(strQuery, con)
            SqlAdapter1.SelectCommand.Parameters.AddWithValue("@PLANT_ID", XPLANTIDfromXML)
            Dim Dataset2 As DataSet = New DataSet
            Dim DatasetServiceLevel As DataSet = New DataSet

            SqlAdapter1.Fill(Dataset2)
            Console.WriteLine("Query to get plant information" & strQuery)
            Console.WriteLine("Plant info" & Dataset2.Tables(0).Rows.Count.ToString())
            If Dataset2.Tables(0).Rows.Count > 0 Then
                Console.WriteLine("Company info" & Dataset2.Tables(0).Rows(0)("COMPANY").ToString())

                Try
                    ' Each column sits in its own Try, so a missing column or a value that can't
                    ' be converted leaves only that field unset and the other fields still load.
                    plantadd.company = Dataset2.Tables(0).Rows(0)("COMPANY")
                Catch ex As Exception
                End Try
                Try
                    plantadd.contact = Dataset2.Tables(0).Rows(0)("CONTACT")
                Catch ex As Exception
                End Try
                Try
                    plantadd.streetAddress1 = Dataset2.Tables(0).Rows(0)("ADDRESS_LINE1")
                Catch ex As Exception
                End Try
                Try
                    plantadd.streetAddress2 = Dataset2.Tables(0).Rows(0)("ADDRESS_LINE2")
                Catch ex As Exception
                End Try
                Try
                    plantadd.city = Dataset2.Tables(0).Rows(0)("CITY")
                Catch ex As Exception
                End Try
                Try
                    plantadd.state = Dataset2.Tables(0).Rows(0)("STATE")
                Catch ex As Exception
                End Try
                Try
                    plantadd.country = Dataset2.Tables(0).Rows(0)("COUNTRY")
                Catch ex As Exception
                End Try
                Try
                    plantadd.zipcode = Dataset2.Tables(0).Rows(0)("ZIPCODE")
                Catch ex As Exception
                End Try
                Try
                    plantadd.Phone = Dataset2.Tables(0).Rows(0)("PHONE")
                Catch ex As Exception
                End Try
                Try
                    plantadd.email = Dataset2.Tables(0).Rows(0)("EMAIL")
                Catch ex As Exception
                End Try
            End If
            '----------------------------------------

            'Account Information
            strQuery = "select * from xcarrier_carrier where PLANT_ID=@PLANT_ID  and carrier = 'FedEx'"
            SqlAdapter1 = New SqlDataAdapter(strQuery, con)
            SqlAdapter1.SelectCommand.Parameters.AddWithValue("@PLANT_ID", XPLANTIDfromXML)
            Dataset2 = New DataSet
            SqlAdapter1.Fill(Dataset2)
            ' Only the first FedEx row for the plant is used when several match.
            If Dataset2.Tables(0).Rows.Count > 0 Then
                Try
                    accountobj.FedExAccount = Dataset2.Tables(0).Rows(0)("ACCOUNT_NUMBER")
                Catch ex As Exception
                End Try
                Try
                    accountobj.FedExCSPUserid = Dataset2.Tables(0).Rows(0)("CSP_USERID")
                Catch ex As Exception
                End Try
                Try
                    accountobj.FedExCSPPassword = Dataset2.Tables(0).Rows(0)("CSP_PASSWORD")
                Catch ex As Exception
                End Try
                Try
                    accountobj.FedExUserid = Dataset2.Tables(0).Rows(0)("USER_ID")
                Catch ex As Exception
                End Try
                Try
                    accountobj.FedExPassword = Dataset2.Tables(0).Rows(0)("PASSWORD")
                Catch ex As Exception
                End Try
                Try
                    accountobj.FedExmeter = Dataset2.Tables(0).Rows(0)("METER_NUMBER")
                Catch ex As Exception
                End Try
                Try
                    accountobj.FedExURL = Dataset2.Tables(0).Rows(0)("URL_CONFIRM")
                Catch ex As Exception
                End Try
                ' This assignment has no Try of its own, so a failure here ends the run through
                ' the outer handler.
                objSaveShipment.CARRIER_ID = Dataset2.Tables(0).Rows(0)("CARRIERID")
            End If

            strQuery = "select * from xcarrier_carrier where PLANT_ID=@PLANT_ID  and carrier = 'UPS'"
            SqlAdapter1 = New SqlDataAdapter(strQuery, con)
            SqlAdapter1.SelectCommand.Parameters.AddWithValue("@PLANT_ID", XPLANTIDfromXML)
            Dataset2 = New DataSet
            SqlAdapter1.Fill(Dataset2)
            If Dataset2.Tables(0).Rows.Count > 0 Then
                Try
                    accountobj.UPSAccount = Dataset2.Tables(0).Rows(0)("ACCOUNT_NUMBER")
                Catch ex As Exception
                End Try
               
                Try
                    accountobj.UPSUserid = Dataset2.Tables(0).Rows(0)("USER_ID")
                Catch ex As Exception
                End Try
                
                Try
                    accountobj.UPSPassword = Dataset2.Tables(0).Rows(0)("PASSWORD")
                Catch ex As Exception
                End Try
                
                Try
                    accountobj.UPSURL = Dataset2.Tables(0).Rows(0)("URL_CONFIRM")
                Catch ex As Exception
                End Try
                
                ' Runs after the FedEx block, so when the plant has both carriers, CARRIER_ID ends
                ' up holding the UPS row's CARRIERID.
                objSaveShipment.CARRIER_ID = Dataset2.Tables(0).Rows(0)("CARRIERID")
            End If
            '-------------------------

            'Get Shipvia Codes
            strQuery = "select * from XCARRIER_SERVICELEVEL where PLANT_ID=@PLANT_ID "
            SqlAdapter1 = New SqlDataAdapter(strQuery, con)
            SqlAdapter1.SelectCommand.Parameters.AddWithValue("@PLANT_ID", XPLANTIDfromXML)
            Dataset2 = New DataSet
            SqlAdapter1.Fill(Dataset2)

            Dim shipvialist() As String = Nothing
            If Dataset2.Tables(0).Rows.Count > 0 Then
                ' ReDim takes an upper bound, not a length. Three rows give slots 0 to 3, and the
                ' last slot stays Nothing.
                ReDim Preserve shipvialist(Dataset2.Tables(0).Rows.Count)
                For i As Integer = 0 To Dataset2.Tables(0).Rows.Count - 1
                    ' Each entry joins code, carrier and level with "$"; for example, GND, UPS and
                    ' 03 become "GND$UPS$03".
                    shipvialist(i) = Dataset2.Tables(0).Rows(i)("SHIP_VIA_CODE") & "$" & Dataset2.Tables(0).Rows(i)("CARRIER") _
                                    & "$" & Dataset2.Tables(0).Rows(i)("SERVICE_LEVEL_CODE")

                Next

                shipviaobj.shipviacode = shipvialist
            End If

            '--------------------
            Dim con1 As New SqlConnection(connectionstring)
            Dim cmd1 As New SqlCommand
            Dim ds1 As New DataSet
            Dim BatchSource As String
            Dim BatchDesc As String
            Dim Carrier As String
            ' These reads have no Try of their own, so any missing tag ends the whole run through
            ' the outer handler.
            Dim strOperation = xml.GetElementsByTagName("OPERATION").Item(0).InnerText.Trim()
            BatchDesc = xml.GetElementsByTagName("BATCHDESC").Item(0).InnerText.Trim()
            BatchSource = xml.GetElementsByTagName("BATCHSRC").Item(0).InnerText.Trim()
            Carrier = xml.GetElementsByTagName("CARRIER").Item(0).InnerText.Trim()
            Dim Fromdate = xml.GetElementsByTagName("FROMDATE").Item(0).InnerText.Trim()
            Dim Todate = xml.GetElementsByTagName("TODATE").Item(0).InnerText.Trim()
            Dim status = xml.GetElementsByTagName("STATUS").Item(0).InnerText.Trim()
            cmd1.CommandType = System.Data.CommandType.StoredProcedure
            ' The supplier flag is compared without regard to case, so "true" or "True" chooses
            ' the supplier procedure, and any other text, including empty, chooses the regular
            ' one.
            If SupplierfromXML.ToUpper = "TRUE" Then
                cmd1.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_BATCH_SHIPMENT_DATA"
            Else
                cmd1.CommandText = "USP_INSERT_XCARRIER_BATCH_SHIPMENT_DATA"
            End If

            ' The stored procedure runs on its own connection, opened just before the fill and
            ' closed right after it.
            cmd1.Connection = con1

            ' Each optional parameter is sent only when its XML value is non-empty, so an empty
            ' element leaves the parameter out of the call.
            If XPLANTIDfromXML.Length > 0 Then
                cmd1.Parameters.AddWithValue("@PLANT_ID", XPLANTIDfromXML)
            End If
            If Fromdate.Length > 0 Then
                ' Start of day is appended to the from date and 23:59:59.997, the day's last
                ' SQL Server datetime, to the to date.
                cmd1.Parameters.AddWithValue("@FROMDATE", Fromdate & " 00:00:00.000")
            End If
            If Todate.Length > 0 Then
                cmd1.Parameters.AddWithValue("@TODATE", Todate & " 23:59:59.997")
            End If
            If batchid.Length > 0 Then
                cmd1.Parameters.AddWithValue("@BATCH_ID", batchid)
            End If

            If BatchDesc.Length > 0 Then
                cmd1.Parameters.AddWithValue("@BATCH_DESC", BatchDesc)
            End If
            If Carrier.Length > 0 Then
                cmd1.Parameters.AddWithValue("@CARRIER", Carrier)
            End If
            If BatchSource.Length > 0 Then
                cmd1.Parameters.AddWithValue("@BATCH_SOURCE", BatchSource)
            End If
            ' Status and operation are fixed values, whatever the STATUS and OPERATION elements
            ' contain.
            cmd1.Parameters.AddWithValue("@STATUS", "Open")
            cmd1.Parameters.AddWithValue("@OPERATION", "BACKGROUNDJOB")
            cmd1.Connection.Open()
            Dim sqlAdp1 As New SqlDataAdapter(cmd1)
            sqlAdp1.Fill(ds1)
            con1.Close()
            ' From here on Dataset2 holds the procedure's first result set, one row per shipment.
            ' Each row needs CARRIER, SERVICE and ID, and UPS rows also need REQUESTNO for the log
            ' line.
            Dataset2 = ds1
            Console.WriteLine("The total number of records to process are - " & Dataset2.Tables(0).Rows.Count.ToString())
            If Dataset2.Tables(0).Rows.Count > 0 Then
                Dim STRSHIPDATE As String = ds1.Tables(0).Rows(0)("SHIPDATE").ToString()
                Dim oThrdStart As ThreadStart() = Nothing
                ' Slots are indexed by row number, not by thread count, so skipped rows and rows
                ' for other carriers leave their slot Nothing. Like shipvialist, the array has one
                ' slot more than there are rows.
                ReDim Preserve oThrdStart(Dataset2.Tables(0).Rows.Count)
                Dim oThrdClnt As Thread() = Nothing
                ReDim Preserve oThrdClnt(Dataset2.Tables(0).Rows.Count)

                ' k is the first slot of the next group to join, and m counts started threads of
                ' both carriers together, beginning at 1.
                Dim k As Integer = 0
                Dim m As Integer = 1
                For i As Integer = 0 To Dataset2.Tables(0).Rows.Count - 1
                    Try
                        Dim CarrierName As String = String.Empty
                        Dim SERVICE As String = String.Empty
                        Dim ID As String = String.Empty

                        CarrierName = Dataset2.Tables(0).Rows(i)("CARRIER").ToString()
                        SERVICE = Dataset2.Tables(0).Rows(i)("SERVICE").ToString()

                        ' A failed lookup records the same error on the row as a missing service
                        ' level, and the row is skipped.
                        Try
                            ' The company is taken from the batch's CUSTOMER_ID in the supplier or
                            ' the regular batch table, matching the procedure chosen above, and
                            ' the carrier and service name come from the current row.
                            If SupplierfromXML.ToUpper = "TRUE" Then
                                strQuery = "select distinct CARRIERID,CARRIER,SERVICE_LEVEL_NAME as SERVICELEVEL_NAME,SERVICE_LEVEL_CODE" _
                                    & " from XCARRIER_SERVICELEVEL where " _
                                    & " COMPANY_ID=(select top 1 CUSTOMER_ID from xcarrier_supplier_batch where BATCH_ID=" _
                                    & "@BATCH_ID)and CARRIER=@CARRIER" _
                                    & " and SERVICE_LEVEL_NAME=@SERVICE"

                            Else
                                strQuery = "select distinct CARRIERID,CARRIER,SERVICE_LEVEL_NAME as SERVICELEVEL_NAME,SERVICE_LEVEL_CODE" _
                                    + " from XCARRIER_SERVICELEVEL where " _
                                    & " COMPANY_ID=(select top 1 CUSTOMER_ID from xcarrier_batch where BATCH_ID=" _
                                    & "@BATCH_ID)and CARRIER=@CARRIER" _
                                    & " and SERVICE_LEVEL_NAME=@SERVICE"
                            End If
                            Console.WriteLine("Query for Gtting Service level - " & strQuery)
                            SqlAdapter1 = New SqlDataAdapter(strQuery, con)
                            SqlAdapter1.SelectCommand.Parameters.AddWithValue("@BATCH_ID", batchid)
                            SqlAdapter1.SelectCommand.Parameters.AddWithValue("@CARRIER", Dataset2.Tables(0).Rows(i)("CARRIER").ToString())
                            SqlAdapter1.SelectCommand.Parameters.AddWithValue("@SERVICE", Dataset2.Tables(0).Rows(i)("SERVICE").ToString())
                            DatasetServiceLevel = New DataSet()
                            SqlAdapter1.Fill(DatasetServiceLevel)
                        Catch ex As Exception
                            ' This call is inside the row's outer Try, so if writing the error
                            ' itself fails, that exception is swallowed there and the loop still
                            ' moves on to the next row.
                            UpdateErrorInfo(Dataset2.Tables(0).Rows(i)("ID").ToString(), "Unable to get service level code")
                            GoTo LastBlock
                        End Try

                        ' Only the first matching service-level row is handed to the worker.
                        If DatasetServiceLevel.Tables(0).Rows.Count = 0 Then
                            UpdateErrorInfo(Dataset2.Tables(0).Rows(i)("ID").ToString(), "Unable to get service level code")
                            GoTo LastBlock
                        End If

                        ' Matching ignores case and needs only a prefix, so "FedEx Ground" counts
                        ' as FedEx. A carrier matching neither prefix starts no thread and records
                        ' no error.
                        If CarrierName.ToUpper.StartsWith("FEDEX") Then
                            Console.WriteLine("Entered in FedEx carrier condition")
                            ' A new request object per row gives each thread its own row data,
                            ' while plant and account come from the shared fields loaded above.
                            Dim objrequest As New WMS_FEDEX
                            objrequest.d = Dataset2.Tables(0).Rows(i)
                            objrequest.s = DatasetServiceLevel.Tables(0).Rows(0)
                            objrequest.service = SERVICE
                            objrequest.plant = plantadd
                            objrequest.account = accountobj
                            objrequest.ID = ID
                            objrequest.fbatchid = batchid
                            objrequest.fPLANTID = XPLANTIDfromXML
                            objrequest.connectionstring = connectionstring
                            objrequest.shippingurl = shippingurl
                            objrequest.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            oThrdStart(i) = New ThreadStart(AddressOf objrequest.processShipment_SOAP)
                            oThrdClnt(i) = New Thread(oThrdStart(i))
                            oThrdClnt(i).Start()
                            Console.WriteLine("FedEX thread count" & m & " at ID -" & Dataset2.Tables(0).Rows(i)("ID").ToString())
                            m = m + 1

                            ' The check uses the shared count m, and after the increment m is one
                            ' more than the threads started. With m at 1000 after the 999th start,
                            ' slots k to k+25 (26 threads) are joined before the loop goes on.
                            If m Mod 1000 = 0 Then
                                For i1 As Integer = k To k + 25
                                    Try
                                        ' A slot that is Nothing or beyond the array throws here,
                                        ' and the empty Catch ignores it, so such slots are simply
                                        ' not waited on.
                                        oThrdClnt(i1).Join()
                                    Catch ex As Exception
                                    End Try
                                Next

                                ' The next group to join starts 1000 slots later. This spacing is
                                ' by slot number, while m counts threads.
                                k = k + 1000
                            End If

                        ElseIf CarrierName.ToUpper.StartsWith("UPS") Then

                            Console.WriteLine("Entered in UPS carrier condition")
                            Dim objups As New UPS_Process

                            objups.d = Dataset2.Tables(0).Rows(i)
                            objups.s = DatasetServiceLevel.Tables(0).Rows(0)
                            objups.service = SERVICE
                            objups.plant = plantadd
                            objups.account = accountobj
                            objups.connectionstring = connectionstring
                            objups.shippingurl = shippingurl
                            objups.ubatchid = batchid
                            objups.uPLANTID = XPLANTIDfromXML
                            ' The UPS worker also gets the supplier flag, as the raw XML text.
                            objups.IsSupplier = SupplierfromXML
                            objups.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            oThrdStart(i) = New ThreadStart(AddressOf objups.processUPSRequest)
                            oThrdClnt(i) = New Thread(oThrdStart(i))
                            oThrdClnt(i).Start()
                            Console.WriteLine("UPS thread count" & m & " at ID -" & Dataset2.Tables(0).Rows(i)("ID").ToString() & " and delivery number " & Dataset2.Tables(0).Rows(i)("REQUESTNO").ToString())
                            m = m + 1

                            ' UPS waits far sooner: with m at 50 after the 49th start, slots 0 to
                            ' 25 are joined and k moves to 50; with m at 100, slots 50 to 75 are
                            ' joined.
                            If m Mod 50 = 0 Then
                                For i1 As Integer = k To k + 25
                                    Try
                                        oThrdClnt(i1).Join()
                                    Catch ex As Exception
                                    End Try
                                Next

                                k = k + 50
                            End If
                        End If
                    Catch ex As Exception
                    End Try

' Both the error branches above and the normal path reach this label, so Next advances to the
' following row either way.
LastBlock:
                Next
            End If
        Catch ex As Exception
            Console.WriteLine("Error in batch " & batchid & ": " & ex.Message)
        Finally
            ' Runs whether the batch failed or not, after all threads have been started. Workers
            ' receive connectionstring rather than this connection.
            con.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Writes an error text to one batch shipment row in the caller's database, using a connection
    ''' opened for this call only. Exceptions go to the caller.
    ''' </summary>
    Public Sub UpdateErrorInfo(ByVal ID As String, ByVal strErrorMessage As String)

        Dim con As SqlConnection
        Dim cmd As SqlCommand
        Dim strSql As String = String.Empty
        ' A fresh connection per call keeps this method independent of statBatch's connection
        ' state, which lets it run during the row loop.
        con = New SqlConnection(connectionstring)
        strSql = "update XCARRIER_BATCH_SHIPMENTS set ERROR_DESC=@ERROR_DESC " & _
                 " where ID=@ID "
        If con.State = ConnectionState.Closed Then
            con.Open()
        End If
        Try
            cmd = New SqlCommand(strSql, con)
            ' A Nothing message or ID is sent as an empty string rather than as a null value.
            cmd.Parameters.AddWithValue("@ERROR_DESC", If(strErrorMessage, String.Empty))
            cmd.Parameters.AddWithValue("@ID", If(ID, String.Empty))
            ' Updates every row whose ID matches, replacing any earlier ERROR_DESC. If no row
            ' matches, the statement changes nothing and raises no error.
            cmd.ExecuteNonQuery()
        Finally
            con.Close()
        End Try
    End Sub
End Class
