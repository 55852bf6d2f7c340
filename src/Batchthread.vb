' Reads a batch-cancel request from an XML document and loads the plant's FedEx and UPS
' credentials and ship-via mappings from the database. It then runs a stored procedure to fetch
' the shipped parcels that match the batch filters, and voids each parcel through a FedEx or UPS
' class. Callers must set connectionstring and xml before calling statBatchCancel. The account,
' ship-via and plant objects are instance fields filled during the call, and the same objects are
' handed to every per-parcel void object. Failures per column and per parcel are swallowed, and
' only errors outside those blocks reach the console message.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml

Public Class BatchCancel


    ''' <summary>
    ''' Overwritten from the SHIPPINGENGINE_URL tag at the start of statBatchCancel, so a value set
    ''' before the call is not kept.
    ''' </summary>
    Public shippingurl As String = ""
    Public connectionstring As String = ""
    ''' <summary>
    ''' Must contain BATCHID, PLANTID and SHIPPINGENGINE_URL, because those three are read before
    ''' any Try; if one is missing, the exception goes to the caller without the console message.
    ''' </summary>
    Public xml As New XmlDocument()

    ''' <summary>
    ''' Nothing in this class sets its fields, so the void objects receive a PLANTADDRESS whose
    ''' fields are all empty strings.
    ''' </summary>
    Dim plantadd As New PLANTADDRESS
    ''' <summary>
    ''' Holds the FedEx and UPS credentials copied from miverel_carrier; a property whose column
    ''' read fails keeps its earlier value.
    ''' </summary>
    Dim accountobj As New Accounts
    Dim shipviaobj As New SHIPVIA
    Dim objSaveShipment As New SaveShipment


    Public Sub statBatchCancel()

        Dim fromDate As String
        Dim toDate As String
        Dim batchid As String

        ' Serves only the three lookup queries and is closed in the Finally.
        Dim con As New SqlConnection(connectionstring)

        batchid = xml.GetElementsByTagName("BATCHID")(0).InnerText.Trim()
        Dim PLANTID As String = xml.GetElementsByTagName("PLANTID")(0).InnerText
        shippingurl = xml.GetElementsByTagName("SHIPPINGENGINE_URL")(0).InnerText

        ' An open failure is ignored here because SqlDataAdapter.Fill opens a closed connection
        ' itself; if that attempt also fails, the exception reaches the outer Catch.
        Try
            If con.State = ConnectionState.Closed Then
                con.Open()
            End If
        Catch ex As Exception

        End Try

        Try

            Dim SQ As String = String.Empty
            Dim master As New DataSet
            Dim coma As New SqlDataAdapter

            ' Only the first matching row is used if the plant has several FedEx rows.
            SQ = "select * from miverel_carrier where PLANT_ID=@PLANT_ID " & " and carrier = 'FedEx'"

            coma = New SqlDataAdapter(SQ, con)
            coma.SelectCommand.Parameters.AddWithValue("@PLANT_ID", PLANTID)
            master = New DataSet()
            coma.Fill(master)


            If master.Tables(0).Rows.Count > 0 Then
                ' Each column has its own Try, so a DBNull value (which CStr cannot convert) or a
                ' missing column skips only that one property.
                Try
                    accountobj.FedExAccount = CStr(master.Tables(0).Rows(0).Item("ACCOUNT_NUMBER"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.FedExCSPUserid = CStr(master.Tables(0).Rows(0).Item("CSP_USERID"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.FedExCSPPassword = CStr(master.Tables(0).Rows(0).Item("CSP_PASSWORD"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.FedExUserid = CStr(master.Tables(0).Rows(0).Item("USER_ID"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.FedExPassword = CStr(master.Tables(0).Rows(0).Item("PASSWORD"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.FedExmeter = CStr(master.Tables(0).Rows(0).Item("METER_NUMBER"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.FedExURL = CStr(master.Tables(0).Rows(0).Item("URL_CONFIRM"))
                Catch ex As Exception

                End Try

            End If
            ' Same pattern for UPS, with a fresh adapter and DataSet so the FedEx rows are not
            ' mixed in.
            SQ = "select * from miverel_carrier where PLANT_ID=@PLANT_ID " & " and carrier = 'UPS' "
            coma = New SqlDataAdapter(SQ, con)
            coma.SelectCommand.Parameters.AddWithValue("@PLANT_ID", PLANTID)
            master = New DataSet()
            coma.Fill(master)

            If master.Tables(0).Rows.Count > 0 Then
                Try
                    accountobj.UPSAccount = CStr(master.Tables(0).Rows(0).Item("ACCOUNT_NUMBER"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.UPSUserid = CStr(master.Tables(0).Rows(0).Item("USER_ID"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.UPSPassword = CStr(master.Tables(0).Rows(0).Item("PASSWORD"))
                Catch ex As Exception

                End Try
                Try
                    accountobj.UPSURL = CStr(master.Tables(0).Rows(0).Item("URL_CONFIRM"))
                Catch ex As Exception

                End Try
            End If
            SQ = "select * from MIVEREL_SERVICELEVEL where PLANT_ID=@PLANT_ID "
            coma = New SqlDataAdapter(SQ, con)
            coma.SelectCommand.Parameters.AddWithValue("@PLANT_ID", PLANTID)
            master = New DataSet()
            coma.Fill(master)
            Dim shipcarrier() As String = Nothing
            If master.Tables(0).Rows.Count > 0 Then
                ReDim Preserve shipcarrier(master.Tables(0).Rows.Count)
                For i As Integer = 0 To master.Tables(0).Rows.Count - 1
                    ' Packs each service-level row as code$carrier$level; for example, the values
                    ' A1, UPS and 03 give "A1$UPS$03".
                    shipcarrier(i) = master.Tables(0).Rows(i).Item("SHIP_VIA_CODE") & "$" & master.Tables(0).Rows(i).Item("CARRIER") & "$" & master.Tables(0).Rows(i).Item("SERVICE_LEVEL_CODE")
                Next
                ' When the plant has no service-level rows, shipviacode is not assigned and keeps
                ' whatever it held before.
                shipviaobj.shipviacode = shipcarrier
            End If

            ' The procedure runs on its own connection, opened below and closed once its rows are
            ' read, apart from the lookup connection.
            Dim BatchCon As New SqlConnection(connectionstring)
            Dim batchCmd As New SqlCommand
            Dim shipdata As New DataSet

            ' A missing tag here throws into the outer Catch, which prints the error and ends the
            ' job before any parcel is voided.
            Dim OPERATION As String = xml.GetElementsByTagName("OPERATION")(0).InnerText.Trim()
            Dim BATCH_DESC As String = xml.GetElementsByTagName("BATCHDESC")(0).InnerText.Trim()
            Dim BATCH_SOURCE As String = xml.GetElementsByTagName("BATCHSRC")(0).InnerText.Trim()
            Dim carrier As String = xml.GetElementsByTagName("CARRIER")(0).InnerText.Trim()
            fromDate = xml.GetElementsByTagName("FROMDATE")(0).InnerText.Trim()
            toDate = xml.GetElementsByTagName("TODATE")(0).InnerText.Trim()
            Dim STATUS As String = xml.GetElementsByTagName("STATUS")(0).InnerText.Trim()


            batchCmd.CommandType = CommandType.StoredProcedure
            batchCmd.CommandText = "USP_INSERT_MIVEREL_BATCH_SHIPMENT_DATA"
            batchCmd.Connection = BatchCon
            ' Each filter is added only when its tag is non-empty, so an empty tag leaves that
            ' parameter out of the call completely.
            If PLANTID.Length > 0 Then
                batchCmd.Parameters.AddWithValue("@PLANT_ID", PLANTID)
            End If

            If fromDate.Length > 0 Then
                ' Widens the dates to whole days; .997 is used because SQL Server datetime stores
                ' times in steps of about 3 ms, and .999 would round up to the next midnight.
                batchCmd.Parameters.AddWithValue("@FROMDATE", fromDate & " 00:00:00.000")
            End If
            If toDate.Length > 0 Then
                batchCmd.Parameters.AddWithValue("@TODATE", toDate & " 23:59:59.997")
            End If
            If batchid.Length > 0 Then
                batchCmd.Parameters.AddWithValue("@BATCH_ID", batchid)
            End If
            If BATCH_DESC.Length > 0 Then
                batchCmd.Parameters.AddWithValue("@BATCH_DESC", BATCH_DESC)
            End If
            If carrier.Length > 0 Then
                batchCmd.Parameters.AddWithValue("@CARRIER", carrier)
            End If
            If BATCH_SOURCE.Length > 0 Then
                batchCmd.Parameters.AddWithValue("@BATCH_SOURCE", BATCH_SOURCE)
            End If

            ' These two values are sent on every call, whatever the request says.
            batchCmd.Parameters.AddWithValue("@STATUS", "Shipped")
            batchCmd.Parameters.AddWithValue("@OPERATION", "BACKGROUNDJOB")
            batchCmd.Connection.Open()
            Dim batchadp As New SqlDataAdapter(batchCmd)
            batchadp.Fill(shipdata)
            BatchCon.Close()
            ' master now holds the parcel rows; only the first result set of the procedure is
            ' read.
            master = shipdata
            If master.Tables(0).Rows.Count > 0 Then
                Dim shipdate As String = master.Tables(0).Rows(0).Item("SHIPDATE").ToString()
                For i As Integer = 0 To master.Tables(0).Rows.Count - 1
                    ' Each parcel has its own Try, so one failed void does not stop the remaining
                    ' parcels.
                    Try
                        Dim CARRIER_NAME As String = String.Empty
                        Dim TRACKING_ID As String = String.Empty
                        ' If the Carrier or Tracking_No column is missing, the value stays empty;
                        ' an empty carrier matches neither branch below, so the row is skipped.
                        Try
                            CARRIER_NAME = master.Tables(0).Rows(i).Item("Carrier").ToString()
                            TRACKING_ID = master.Tables(0).Rows(i).Item("Tracking_No").ToString()
                        Catch ex As Exception

                        End Try
                        ' The match is a prefix check on the upper-cased name, so "FedEx Ground"
                        ' and "fedex" both take the FedEx path; any other carrier is skipped
                        ' without a message.
                        Dim keyword As String = CARRIER_NAME.ToUpper()
                        If keyword.StartsWith("FEDEX") Then

                            Dim fedship As New WMS_FEDEX
                            ' The void object gets the whole DataRow plus the shared plant and
                            ' account objects, and service is left empty.
                            fedship.d = master.Tables(0).Rows(i)
                            fedship.service = ""
                            fedship.plant = plantadd
                            fedship.account = accountobj
                            fedship.fbatchid = batchid
                            fedship.fPLANTID = PLANTID
                            fedship.connectionstring = connectionstring
                            fedship.shippingurl = shippingurl
                            fedship.TrackingNo = TRACKING_ID
                            fedship.voidShipment_SOAP()

                        ElseIf keyword.StartsWith("UPS") Then
                            ' Mirrors the FedEx setup, but uses the UPS class's own names for the
                            ' batch and plant fields.
                            Dim upsship As New WMS_UPS
                            upsship.d = master.Tables(0).Rows(i)
                            upsship.service = ""
                            upsship.plant = plantadd
                            upsship.account = accountobj
                            upsship.connectionstring = connectionstring
                            upsship.shippingurl = shippingurl
                            upsship.ubatchid = batchid
                            upsship.uPLANTID = PLANTID
                            upsship.TrackingNo = TRACKING_ID
                            upsship.voidShipment_SOAP()

                        End If


                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception
            ' Reached by a failed lookup query, a missing OPERATION-to-STATUS tag or a failed
            ' procedure call, since the column, parcel and FedEx/UPS field failures are swallowed
            ' inside.
            Console.WriteLine("Error in cancel batch " & batchid & ": " & ex.Message)
        Finally
            ' Closes the lookup connection on both success and error.
            con.Close()
        End Try

    End Sub
End Class

''' <summary>
''' Plain holder for a plant's address and contact details, with every field defaulting to an empty
''' string.
''' </summary>
Public Class PLANTADDRESS
    Public company As String = ""
    Public contact As String = ""
    Public streetAddress1 As String = ""
    Public streetAddress2 As String = ""
    Public city As String = ""
    Public state As String = ""
    Public zipcode As String = ""
    Public country As String = ""
    Public Phone As String = ""
    Public email As String = ""
End Class
