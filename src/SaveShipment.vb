' Records one shipment in SQL Server as a chain of writes: a package row, one item row for it, the
' shipment row, then updates that put the new shipping number on the batch row, the package and
' the ship request, and finally rows for each document described in an XML document. Every step
' reads its inputs from the public fields of the same instance. Two steps write results back into
' fields that later steps read. HandlingUnit links the package, item and package update, and
' ECSShippingNo links the shipment to the batch, package, ship request and document rows.
' ISSupplier picks between supplier and standard procedures and tables in every step except the
' ship request update and the document inserts, and no exception leaves SaveShipment.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Data
''' <summary>
''' Caller fills the public shipment fields, connectionstring, BatchAutoID and XMLForDocs, then
''' calls SaveShipment once. ECSShippingNo and HandlingUnit are outputs that SaveShipment writes
''' back to this instance.
''' </summary>
Public Class SaveShipment
    Public connectionstring As String = String.Empty
    ''' <summary>
    ''' Set from connectionstring while the instance is built, so it holds an empty string until
    ''' SaveShipment copies connectionstring into it; GetMAXPackID, SaveDocuments and every
    ''' connection here read str, not connectionstring.
    ''' </summary>
    Public str As String = connectionstring
    ''' <summary>
    ''' Searched by SaveDocuments for DOCUMENT elements, but only after the shipment insert has
    ''' produced a shipping number.
    ''' </summary>
    Public XMLForDocs As XmlDocument
    ''' <summary>
    ''' Compared in upper case with "TRUE", so "true" or "True" select the supplier procedures and
    ''' tables, and any other text, including the empty default, selects the standard ones.
    ''' </summary>
    Public ISSupplier As String = String.Empty
    ''' <summary>
    ''' Output identity from the shipment insert. It stays 0 unless that insert returns a value, and
    ''' only a value above 0 lets the batch, package, ship request and document writes run.
    ''' </summary>
    Public ECSShippingNo As Integer = 0
    ''' <summary>
    ''' Key of the batch row whose ECS_SHIPPINGNO column is set once the shipment has a number; it
    ''' is concatenated into the statement as an Integer.
    ''' </summary>
    Public BatchAutoID As Integer = 0
    ''' <summary>
    ''' Output of the package insert and the key used by the item insert and the later package
    ''' update. It keeps its earlier value, empty on a fresh instance, when the package insert
    ''' fails.
    ''' </summary>
    Public HandlingUnit As String = String.Empty
    Public strPlantID As String = String.Empty
    Public strPackageweight As String = String.Empty
    Public strLoginID As String = String.Empty
    Public strCustomerID As String = String.Empty
    ''' <summary>
    ''' Sent as the item number of the single package item; the description and quantities of that
    ''' item are fixed in SaveShipment.
    ''' </summary>
    Public strItemNumber As String = String.Empty

    Public DELIVERY_NUM As String = String.Empty
    Public FEEDERSYSTEM_NAME As String = String.Empty
    ''' <summary>
    ''' Parsed with Convert.ToDateTime for the created date, the ship processed date and the ship
    ''' request update time. It must be empty or a date the current culture can read, because
    ''' unreadable text throws inside the shipment step.
    ''' </summary>
    Public CREATED_ON As String = String.Empty
    Public CARRIER_ID As String = String.Empty
    Public CARRIER_DESCRIPTION As String = String.Empty
    Public SERVICE_LEVEL_NAME As String = String.Empty
    Public THIRDPARTY_ACCOUNTNUM As String = String.Empty
    Public THIRDPARTY_ZIPCODE As String = String.Empty
    Public THIRDPARTY_COUNTRYCODE As String = String.Empty
    Public PO As String = String.Empty
    Public INVOICE As String = String.Empty
    Public REFERENCE As String = String.Empty
    Public REFERENCE1 As String = String.Empty
    Public REFERENCE2 As String = String.Empty
    Public CUSTOMEVALUE As String = String.Empty
    Public NOTES As String = String.Empty
    Public PAYMENT_TERM As String = String.Empty
    Public PAYMENT_CODE As String = String.Empty
    Public SHIPTO_COMPANY As String = String.Empty
    Public SHIPTO_CONTACT As String = String.Empty
    Public SHIPTO_ADDRESSLINE1 As String = String.Empty
    Public SHIPTO_ADDRESSLINE2 As String = String.Empty
    Public SHIPTO_ADDRESSLINE3 As String = String.Empty
    Public SHIPTO_CITY As String = String.Empty
    Public SHIPTO_STATE As String = String.Empty
    Public SHIPTO_COUNTRY As String = String.Empty
    Public SHIPTO_ZIPCODE As String = String.Empty
    Public SHIPTO_PHONE As String = String.Empty
    Public SHIPTO_FAX As String = String.Empty
    Public SHIPTO_EMAIL As String = String.Empty
    Public COMPANY_ID As String = String.Empty
    Public PLANT_ID As String = String.Empty
    Public SHIPFROM_COMPANY As String = String.Empty
    Public SHIPFROM_CONTACT As String = String.Empty
    Public SHIPFROM_ADDRESSLINE1 As String = String.Empty
    Public SHIPFROM_ADDRESSLINE2 As String = String.Empty
    Public SHIPFROM_ADDRESSLINE3 As String = String.Empty
    Public SHIPFROM_CITY As String = String.Empty
    Public SHIPFROM_STATE As String = String.Empty
    Public SHIPFROM_COUNTRY As String = String.Empty
    Public SHIPFROM_ZIPCODE As String = String.Empty
    Public SHIPFROM_PHONE As String = String.Empty
    Public SHIPFROM_FAX As String = String.Empty
    Public SHIPFROM_EMAIL As String = String.Empty
    Public PAYER_COMPANY As String = String.Empty
    Public PAYER_CONTACT As String = String.Empty
    Public PAYER_ADDRESSLINE1 As String = String.Empty
    Public PAYER_ADDRESSLINE2 As String = String.Empty
    Public PAYER_ADDRESSLINE3 As String = String.Empty
    Public PAYER_CITY As String = String.Empty
    Public PAYER_STATE As String = String.Empty
    Public PAYER_COUNTRY As String = String.Empty
    Public PAYER_ZIPCODE As String = String.Empty
    Public PAYER_PHONE As String = String.Empty
    Public PAYER_FAX As String = String.Empty
    Public PAYER_EMAIL As String = String.Empty
    Public ACCOUNT_NUMBER As String = String.Empty
    Public COST_CENTER As String = String.Empty
    Public SALES_ORDER As String = String.Empty
    Public SHIP_PROCESSED_DATE As String = String.Empty
    ''' <summary>
    ''' Empty text is sent as NULL; any other text is parsed with Convert.ToDateTime, and a parse
    ''' failure aborts the shipment step.
    ''' </summary>
    Public SHIP_DATE As String = String.Empty
    Public USER_EMAIL As String = String.Empty
    Public LATITUDE As String = String.Empty
    Public LONGITUTE As String = String.Empty
    Public MODE_OF_TRASPORT As String = String.Empty
    Public FEEDERSYSTEM_ID As String = String.Empty
    Public PLANT_NAME As String = String.Empty
    Public CREATED_BY As String = String.Empty
    ''' <summary>
    ''' Empty text is sent as NULL; other text is parsed as a date, as for SHIP_DATE.
    ''' </summary>
    Public POD_DATETIME As String = String.Empty
    Public POD_SIGNATURE As String = String.Empty
    ''' <summary>
    ''' Sent as text to the package and item inserts, then as an Int32 to the shipment insert. An
    ''' empty value is rewritten to "0" in this field at that point, so a second call sees "0".
    ''' </summary>
    Public LOGIN_ID As String = String.Empty
    ''' <summary>
    ''' Decimal text used for package weight and total weight. Empty becomes 0 for the package
    ''' insert and is rewritten to "0" before the shipment insert, so the later package update
    ''' parses "0" rather than "".
    ''' </summary>
    Public TOTAL_WEIGHT As String = String.Empty
    Public SUPPLIER_ID As String = String.Empty
    Public SHIPPER_COMPANY As String = String.Empty
    Public SHIPPER_CONTACT As String = String.Empty
    Public SHIPPER_ADDRESSLINE1 As String = String.Empty
    Public SHIPPER_ADDRESSLINE2 As String = String.Empty
    Public SHIPPER_ADDRESSLINE3 As String = String.Empty
    Public SHIPPER_CITY As String = String.Empty
    Public SHIPPER_STATE As String = String.Empty
    Public SHIPPER_COUNTRY As String = String.Empty
    Public SHIPPER_ZIPCODE As String = String.Empty
    Public SHIPPER_PHONE As String = String.Empty
    Public SHIPPER_FAX As String = String.Empty
    Public SHIPPER_EMAIL As String = String.Empty
    Public RoHS As String = String.Empty
    Public SHIPMENT_STATUS As String = String.Empty
    Public ACTIVE_SHIPMENT As String = String.Empty
    Public STATUS_CODE As String = String.Empty
    Public POD_STATUS As String = String.Empty
    Public TRACKING_NUMBER As String = String.Empty
    Public PICKUPCONFORMATION_NUM As String = String.Empty
    ''' <summary>
    ''' Decimal text, optionally prefixed with "USD". The shipment step strips the prefix in place,
    ''' so "USD12.50" becomes "12.50"; empty becomes "0".
    ''' </summary>
    Public PUBLISHED_FREIGHT As String = String.Empty
    Public DISCOUNT_FREIGHT As String = String.Empty
    Public ORDER_TYPE As String = String.Empty
    Public SUPPLIER_PLANTID As String = String.Empty

    ''' <summary>
    ''' Runs in a fixed order: read the max package ID, insert the package (yields HandlingUnit),
    ''' insert its item, insert the shipment (yields ECSShippingNo), then update the batch row, the
    ''' package and the ship request and save documents. Each step has its own connection and
    ''' Catch, so a failed step is skipped and later steps still run; a failed package or shipment
    ''' insert is printed.
    ''' </summary>
    Public Sub SaveShipment()
        ' Must come before GetMAXPackID on the next line, which connects through str and would
        ' otherwise use the value str held before the call.
        str = connectionstring
        ' Highest existing package ID, or 0 when the table is empty or the query fails. It is
        ' passed to the package insert as @ID.
        Dim MaxPackID As Integer = GetMAXPackID()
        'Save Package Header
        Dim NewConn As New SqlConnection(str)
        ' The Using block disposes the connection even when the insert throws. The Catch prints
        ' the delivery number and message, and execution goes on to the item insert with whatever
        ' HandlingUnit already held.
        Try
            Using NewConn
                Dim cmSavePackage As New SqlCommand
                cmSavePackage.Connection = NewConn
                If ISSupplier.ToUpper = "TRUE" Then
                    cmSavePackage.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_PACK_DETAILS"
                Else
                    cmSavePackage.CommandText = "USP_INSERT_XCARRIER_PACK_DETAILS"
                End If
                cmSavePackage.CommandType = CommandType.StoredProcedure
                ' The same procedure serves both the package insert and the item insert below;
                ' @OPERATION tells it which one to perform.
                cmSavePackage.Parameters.AddWithValue("@OPERATION", "INSERTPACKAGE")
                cmSavePackage.Parameters.AddWithValue("@ID", MaxPackID)
                cmSavePackage.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                ' Stored weight is TOTAL_WEIGHT, e.g. "12.5" gives 12.5, and an empty TOTAL_WEIGHT
                ' gives 0, as the shipment insert further down defaults it.
                cmSavePackage.Parameters.AddWithValue("@PACKAGE_WEIGHT", Convert.ToDecimal(If(TOTAL_WEIGHT.Length = 0, "0", TOTAL_WEIGHT)))
                ' Quantity is always sent as 0; no field of this class feeds it.
                cmSavePackage.Parameters.AddWithValue("@TOTAL_QUANTITY", 0)
                cmSavePackage.Parameters.AddWithValue("@LOGIN_ID", LOGIN_ID)
                ' The customer parameter carries COMPANY_ID.
                cmSavePackage.Parameters.AddWithValue("@CUSTOMER_ID", COMPANY_ID)
                Dim sqlPackParm As New SqlParameter
                ' Variable-length output parameters need a Size, so the handling unit returned by
                ' the procedure is read as up to 50 characters.
                sqlPackParm.ParameterName = "@MAXHANDLING_UNIT"
                sqlPackParm.SqlDbType = SqlDbType.NVarChar
                sqlPackParm.Size = 50
                sqlPackParm.Direction = ParameterDirection.Output
                cmSavePackage.Parameters.Add(sqlPackParm)
                NewConn.Open()
                cmSavePackage.ExecuteNonQuery()
                ' The output value is only available after ExecuteNonQuery returns, and ToString
                ' turns a DBNull output into an empty string.
                HandlingUnit = sqlPackParm.Value.ToString
            End Using
        Catch ex As Exception
            Console.WriteLine("Package not saved for delivery " & DELIVERY_NUM & ": " & ex.Message)
        End Try
        ' Item insert: one "Auto Package" item with zero quantities tied to HandlingUnit. Any
        ' failure here is swallowed without a message, and the shipment insert still runs.
        Try
            Using cn1 As New SqlConnection(str)
                Dim cmdSavePkgItms As New SqlCommand
                cmdSavePkgItms.Connection = cn1
                If ISSupplier.ToUpper = "TRUE" Then
                    cmdSavePkgItms.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_PACK_DETAILS"
                Else
                    cmdSavePkgItms.CommandText = "USP_INSERT_XCARRIER_PACK_DETAILS"
                End If

                cmdSavePkgItms.CommandType = CommandType.StoredProcedure
                ' Second operation of the package procedure, keyed by plant and handling unit
                ' rather than by the package ID.
                cmdSavePkgItms.Parameters.AddWithValue("@OPERATION", "INSERTPACKINGITEMS")
                cmdSavePkgItms.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                cmdSavePkgItms.Parameters.AddWithValue("@HANDLING_UNIT", HandlingUnit)
                cmdSavePkgItms.Parameters.AddWithValue("@ITEMNUM", strItemNumber)
                cmdSavePkgItms.Parameters.AddWithValue("@ITEM_DESCRIPTION", "Auto Package")
                cmdSavePkgItms.Parameters.AddWithValue("@TOTALITEM_QUANTITY", 0)
                cmdSavePkgItms.Parameters.AddWithValue("@BALENCE_QUANTITY", 0)
                cmdSavePkgItms.Parameters.AddWithValue("@PARTIAL_QUANTITY", 0)
                cmdSavePkgItms.Parameters.AddWithValue("@LOGIN_ID", LOGIN_ID)
                cn1.Open()
                cmdSavePkgItms.ExecuteNonQuery()
                cn1.Close()
            End Using
        Catch ex As Exception
        End Try
        ' This Try covers the shipment insert and every follow-up below. An exception while
        ' building or running the insert, such as an unparsable date or number, skips all later
        ' steps and is printed by the Catch at the end.
        Try
            'Insert Data into  Databse
            Using cn As New SqlConnection(str)
                Dim cmShipment As New SqlCommand
                cmShipment.Connection = cn

                If ISSupplier.ToUpper = "TRUE" Then
                    cmShipment.CommandText = "USP_CRUD_XCARRIER_SUPPLIER_BATCHSHIPMENTS_IN_ECS"
                Else
                    cmShipment.CommandText = "USP_CRUD_XCARRIER_BATCHSHIPMENTS_IN_ECS"
                End If

                cmShipment.CommandType = CommandType.StoredProcedure
                ' Operation selector of the CRUD procedure; only INSERT is used here.
                cmShipment.Parameters.AddWithValue("@OPERATIONS", "INSERT")
                cmShipment.Parameters.AddWithValue("@DELIVERY_NUM", DELIVERY_NUM)
                cmShipment.Parameters.AddWithValue("@FEEDERSYSTEM_NAME", FEEDERSYSTEM_NAME)
                ' Empty date text maps to NULL instead of reaching Convert.ToDateTime, which would
                ' throw on "".
                If CREATED_ON.Length = 0 Then
                    cmShipment.Parameters.AddWithValue("@CREATED_ON", DBNull.Value)
                Else
                    cmShipment.Parameters.AddWithValue("@CREATED_ON", Convert.ToDateTime(CREATED_ON))
                End If

                cmShipment.Parameters.AddWithValue("@CARRIER_ID", CARRIER_ID)
                cmShipment.Parameters.AddWithValue("@CARRIER_DESCRIPTION", CARRIER_DESCRIPTION)
                cmShipment.Parameters.AddWithValue("@SERVICE_LEVEL_NAME", SERVICE_LEVEL_NAME)
                cmShipment.Parameters.AddWithValue("@THIRDPARTY_ACCOUNTNUM", THIRDPARTY_ACCOUNTNUM)
                cmShipment.Parameters.AddWithValue("@THIRDPARTY_ZIPCODE", THIRDPARTY_ZIPCODE)
                cmShipment.Parameters.AddWithValue("@THIRDPARTY_COUNTRYCODE", THIRDPARTY_COUNTRYCODE)
                cmShipment.Parameters.AddWithValue("@PO", PO)
                cmShipment.Parameters.AddWithValue("@INVOICE", INVOICE)
                cmShipment.Parameters.AddWithValue("@REFERENCE", REFERENCE)
                cmShipment.Parameters.AddWithValue("@REFERENCE1", REFERENCE1)
                cmShipment.Parameters.AddWithValue("@REFERENCE2", REFERENCE2)
                cmShipment.Parameters.AddWithValue("@CUSTOMEVALUE", CUSTOMEVALUE)
                cmShipment.Parameters.AddWithValue("@NOTES", NOTES)
                cmShipment.Parameters.AddWithValue("@PAYMENT_TERM", PAYMENT_TERM)
                cmShipment.Parameters.AddWithValue("@PAYMENT_CODE", PAYMENT_CODE)
                cmShipment.Parameters.AddWithValue("@SHIPTO_COMPANY", SHIPTO_COMPANY)
                cmShipment.Parameters.AddWithValue("@SHIPTO_CONTACT", SHIPTO_CONTACT)
                cmShipment.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE1", SHIPTO_ADDRESSLINE1)
                cmShipment.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE2", SHIPTO_ADDRESSLINE2)
                cmShipment.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE3", SHIPTO_ADDRESSLINE3)
                cmShipment.Parameters.AddWithValue("@SHIPTO_CITY", SHIPTO_CITY)
                cmShipment.Parameters.AddWithValue("@SHIPTO_STATE", SHIPTO_STATE)
                cmShipment.Parameters.AddWithValue("@SHIPTO_COUNTRY", SHIPTO_COUNTRY)
                cmShipment.Parameters.AddWithValue("@SHIPTO_ZIPCODE", SHIPTO_ZIPCODE)
                cmShipment.Parameters.AddWithValue("@SHIPTO_PHONE", SHIPTO_PHONE)
                cmShipment.Parameters.AddWithValue("@SHIPTO_FAX", SHIPTO_FAX)
                cmShipment.Parameters.AddWithValue("@SHIPTO_EMAIL", SHIPTO_EMAIL)
                cmShipment.Parameters.AddWithValue("@COMPANY_ID", COMPANY_ID)
                cmShipment.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_COMPANY", SHIPFROM_COMPANY)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_CONTACT", SHIPFROM_CONTACT)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE1", SHIPFROM_ADDRESSLINE1)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE2", SHIPFROM_ADDRESSLINE2)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE3", SHIPFROM_ADDRESSLINE3)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_CITY", SHIPFROM_CITY)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_STATE", SHIPFROM_STATE)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_COUNTRY", SHIPFROM_COUNTRY)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_ZIPCODE", SHIPFROM_ZIPCODE)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_PHONE", SHIPFROM_PHONE)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_FAX", SHIPFROM_FAX)
                cmShipment.Parameters.AddWithValue("@SHIPFROM_EMAIL", SHIPFROM_EMAIL)
                cmShipment.Parameters.AddWithValue("@PAYER_COMPANY", PAYER_COMPANY)
                cmShipment.Parameters.AddWithValue("@PAYER_CONTACT", PAYER_CONTACT)
                cmShipment.Parameters.AddWithValue("@PAYER_ADDRESSLINE1", PAYER_ADDRESSLINE1)
                cmShipment.Parameters.AddWithValue("@PAYER_ADDRESSLINE2", PAYER_ADDRESSLINE2)
                cmShipment.Parameters.AddWithValue("@PAYER_ADDRESSLINE3", PAYER_ADDRESSLINE3)
                cmShipment.Parameters.AddWithValue("@PAYER_CITY", PAYER_CITY)
                cmShipment.Parameters.AddWithValue("@PAYER_STATE", PAYER_STATE)
                cmShipment.Parameters.AddWithValue("@PAYER_COUNTRY", PAYER_COUNTRY)
                cmShipment.Parameters.AddWithValue("@PAYER_ZIPCODE", PAYER_ZIPCODE)
                cmShipment.Parameters.AddWithValue("@PAYER_PHONE", PAYER_PHONE)
                cmShipment.Parameters.AddWithValue("@PAYER_FAX", PAYER_FAX)
                cmShipment.Parameters.AddWithValue("@PAYER_EMAIL", PAYER_EMAIL)
                cmShipment.Parameters.AddWithValue("@ACCOUNT_NUMBER", ACCOUNT_NUMBER)
                cmShipment.Parameters.AddWithValue("@COST_CENTER", COST_CENTER)
                cmShipment.Parameters.AddWithValue("@SALES_ORDER", SALES_ORDER)

                ' The ship processed date is taken from CREATED_ON, so both columns get the same
                ' value or both get NULL.
                If CREATED_ON.Length = 0 Then
                    cmShipment.Parameters.AddWithValue("@SHIP_PROCESSED_DATE", DBNull.Value)
                Else
                    cmShipment.Parameters.AddWithValue("@SHIP_PROCESSED_DATE", Convert.ToDateTime(Me.CREATED_ON))
                End If

                If SHIP_DATE.Length = 0 Then
                    cmShipment.Parameters.AddWithValue("@SHIP_DATE", DBNull.Value)
                Else
                    cmShipment.Parameters.AddWithValue("@SHIP_DATE", Convert.ToDateTime(SHIP_DATE))
                End If

                cmShipment.Parameters.AddWithValue("@USER_EMAIL", USER_EMAIL)
                cmShipment.Parameters.AddWithValue("@LATITUDE", LATITUDE)
                cmShipment.Parameters.AddWithValue("@LONGITUTE", LONGITUTE)
                cmShipment.Parameters.AddWithValue("@MODE_OF_TRASPORT", MODE_OF_TRASPORT)

                cmShipment.Parameters.AddWithValue("@FEEDERSYSTEM_ID", FEEDERSYSTEM_ID)
                cmShipment.Parameters.AddWithValue("@PLANT_NAME", PLANT_NAME)
                cmShipment.Parameters.AddWithValue("@CREATED_BY", CREATED_BY)

                cmShipment.Parameters.AddWithValue("@ORDER_TYPE", ORDER_TYPE)
                If POD_DATETIME.Length = 0 Then
                    cmShipment.Parameters.AddWithValue("@POD_DATETIME", DBNull.Value)
                Else
                    cmShipment.Parameters.AddWithValue("@POD_DATETIME", Convert.ToDateTime(POD_DATETIME))
                End If
                cmShipment.Parameters.AddWithValue("@POD_SIGNATURE", POD_SIGNATURE)
                If LOGIN_ID.Length = 0 Then
                    ' Assigning an Integer to this String field stores "0", which Convert.ToInt32
                    ' reads as 0. Non-numeric text such as "abc" throws and aborts the shipment
                    ' step.
                    LOGIN_ID = 0
                End If
                cmShipment.Parameters.AddWithValue("@LOGIN_ID", Convert.ToInt32(LOGIN_ID))
                If TOTAL_WEIGHT.Length = 0 Then
                    ' Also stores "0": "" is sent as 0 and "7.25" as 7.25, with parsing done by
                    ' the current culture.
                    TOTAL_WEIGHT = 0
                End If
                cmShipment.Parameters.AddWithValue("@TOTAL_WEIGHT", Convert.ToDecimal(TOTAL_WEIGHT))
                cmShipment.Parameters.AddWithValue("@SHIPPER_COMPANY", SHIPPER_COMPANY)
                cmShipment.Parameters.AddWithValue("@SHIPPER_CONTACT", SHIPPER_CONTACT)
                cmShipment.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE1", SHIPPER_ADDRESSLINE1)
                cmShipment.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE2", SHIPPER_ADDRESSLINE2)
                cmShipment.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE3", SHIPPER_ADDRESSLINE3)
                cmShipment.Parameters.AddWithValue("@SHIPPER_CITY", SHIPPER_CITY)
                cmShipment.Parameters.AddWithValue("@SHIPPER_STATE", SHIPPER_STATE)
                cmShipment.Parameters.AddWithValue("@SHIPPER_COUNTRY", SHIPPER_COUNTRY)
                cmShipment.Parameters.AddWithValue("@SHIPPER_ZIPCODE", SHIPPER_ZIPCODE)
                cmShipment.Parameters.AddWithValue("@SHIPPER_PHONE", SHIPPER_PHONE)
                cmShipment.Parameters.AddWithValue("@SHIPPER_FAX", SHIPPER_FAX)
                cmShipment.Parameters.AddWithValue("@SHIPPER_EMAIL", SHIPPER_EMAIL)
                cmShipment.Parameters.AddWithValue("@RoHS", RoHS)
                cmShipment.Parameters.AddWithValue("@SHIPMENT_STATUS", SHIPMENT_STATUS)
                ' The active flag is always sent as True, whatever the ACTIVE_SHIPMENT field
                ' holds.
                cmShipment.Parameters.AddWithValue("@ACTIVE_SHIPMENT", True)
                cmShipment.Parameters.AddWithValue("@STATUS_CODE", STATUS_CODE)
                cmShipment.Parameters.AddWithValue("@POD_STATUS", POD_STATUS)
                cmShipment.Parameters.AddWithValue("@TRACKING_NUMBER", TRACKING_NUMBER)
                ' The pickup confirmation number is always sent as NULL, whatever
                ' PICKUPCONFORMATION_NUM holds.
                cmShipment.Parameters.AddWithValue("@PICKUPCONFORMATION_NUM", DBNull.Value)
                ' Only the supplier procedure receives @SUPPLIER_ID; the standard procedure is
                ' called without that parameter.
                If (ISSupplier.ToUpper = "TRUE") Then
                    cmShipment.Parameters.AddWithValue("@SUPPLIER_ID", SUPPLIER_PLANTID)
                End If
                ' Both freight fields are normalised in place, so the package and ship request
                ' updates below reuse the cleaned text.
                If PUBLISHED_FREIGHT.Length = 0 Then
                    PUBLISHED_FREIGHT = 0
                End If
                If DISCOUNT_FREIGHT.Length = 0 Then
                    DISCOUNT_FREIGHT = 0
                End If
                ' Replace removes every "USD" in the text but runs only when the text starts with
                ' it. "USD12.50" becomes "12.50", while "12.50 USD" is left as it is and throws in
                ' Convert.ToDecimal.
                If PUBLISHED_FREIGHT.StartsWith("USD") Then
                    PUBLISHED_FREIGHT = PUBLISHED_FREIGHT.Replace("USD", "")
                End If
                If DISCOUNT_FREIGHT.StartsWith("USD") Then
                    DISCOUNT_FREIGHT = DISCOUNT_FREIGHT.Replace("USD", "")
                End If
                cmShipment.Parameters.AddWithValue("@PUBLISHED_FREIGHT", Convert.ToDecimal(PUBLISHED_FREIGHT))
                cmShipment.Parameters.AddWithValue("@DISCOUNT_FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                ' Integer output for the new shipping number; like the handling unit, it can be
                ' read only after ExecuteNonQuery.
                Dim sqlPackparam As New SqlParameter
                sqlPackparam.ParameterName = "@SHIPPINGNUM_IDENTITY"
                sqlPackparam.SqlDbType = SqlDbType.Int
                sqlPackparam.Direction = ParameterDirection.Output
                cmShipment.Parameters.Add(sqlPackparam)
                cn.Open()

                cmShipment.ExecuteNonQuery()
                ' The output object is converted to Integer here. A DBNull output throws, the
                ' outer Catch prints the failure and ECSShippingNo keeps its earlier value.
                ECSShippingNo = sqlPackparam.Value
                cn.Close()
            End Using
            'End

            'Update Data into  Databse
            If ECSShippingNo > 0 Then
                Dim cn As New SqlConnection(str)
                Dim cmShipment As New SqlCommand
                Dim sqlstr As String = String.Empty
                Try
                    Using cn
                        cn.Open()
                        cmShipment.Connection = cn
                        If (ISSupplier.ToUpper = "TRUE") Then
                            ' ECSShippingNo and BatchAutoID are Integers, so the concatenated
                            ' values in the statement are digits only.
                            sqlstr = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set ECS_SHIPPINGNO='" & ECSShippingNo & "'  where  ID = " & BatchAutoID & ""
                        Else
                            sqlstr = "update XCARRIER_BATCH_SHIPMENTS set ECS_SHIPPINGNO='" & ECSShippingNo & "'  where  ID = " & BatchAutoID & ""
                        End If
                        cmShipment.CommandType = CommandType.Text
                        cmShipment.CommandText = sqlstr
                        cmShipment.ExecuteNonQuery()
                        cn.Close()
                    End Using
                Catch ex As Exception
                End Try
                Dim cn1 As New SqlConnection(str)
                Dim cmdPack1 As New SqlCommand
                Dim strQuery As String = String.Empty
                Try
                    Using cn1
                        cn1.Open()
                        cmdPack1.Connection = cn1
                        If (ISSupplier.ToUpper = "TRUE") Then
                            ' Stamps the shipping number and the delivery, weight, tracking and
                            ' freight values on the package found by the handling unit from the
                            ' first step. LTL_NOOFBOXES is set to '1', and AUTOPACKFLAG to 'True'
                            ' because a Boolean concatenates as "True".
                            strQuery = "UPDATE XCARRIER_SUPPLIER_PACKAGE_MASTER SET SHIPPING_NUM=" & ECSShippingNo & ",DELIVERY_NUM=@DELIVERY_NUM,PACKAGE_WEIGHT=@PACKAGE_WEIGHT" & _
                                       ",TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,DISCOUNT_FREIGHT=@DISCOUNT_FREIGHT" & _
                                       ",LTL_NOOFBOXES='" & 1 & "',AUTOPACKFLAG='" & True & "' WHERE HANDLING_UNIT=@HANDLING_UNIT"
                        Else
                            strQuery = "UPDATE XCARRIER_PACKAGE_MASTER SET SHIPPING_NUM=" & ECSShippingNo & ",DELIVERY_NUM=@DELIVERY_NUM,PACKAGE_WEIGHT=@PACKAGE_WEIGHT" & _
                                       ",TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,DISCOUNT_FREIGHT=@DISCOUNT_FREIGHT" & _
                                       ",LTL_NOOFBOXES='" & 1 & "',AUTOPACKFLAG='" & True & "' WHERE HANDLING_UNIT=@HANDLING_UNIT"
                        End If
                        cmdPack1.CommandType = CommandType.Text
                        cmdPack1.CommandText = strQuery
                        ' The two-argument If replaces Nothing with an empty string, since a
                        ' parameter whose value is Nothing is not sent to the server.
                        cmdPack1.Parameters.AddWithValue("@DELIVERY_NUM", If(DELIVERY_NUM, String.Empty))
                        ' By now TOTAL_WEIGHT is either the caller's decimal text or the "0"
                        ' written during the shipment step, so an empty weight cannot reach this
                        ' parse.
                        cmdPack1.Parameters.AddWithValue("@PACKAGE_WEIGHT", Convert.ToDecimal(TOTAL_WEIGHT))
                        cmdPack1.Parameters.AddWithValue("@TRACKING_NUM", If(TRACKING_NUMBER, String.Empty))
                        ' Both freight columns receive the cleaned DISCOUNT_FREIGHT value.
                        cmdPack1.Parameters.AddWithValue("@FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                        cmdPack1.Parameters.AddWithValue("@DISCOUNT_FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                        cmdPack1.Parameters.AddWithValue("@HANDLING_UNIT", If(HandlingUnit, String.Empty))
                        cmdPack1.ExecuteNonQuery()
                        cn1.Close()
                    End Using
                Catch ex As Exception
                End Try

                Dim cn2 As New SqlConnection(str)
                Dim cmd1 As New SqlCommand
                Dim strShipReq As String = String.Empty
                Try
                    Using cn2
                        cn2.Open()
                        cmd1.Connection = cn2
                        ' The ship request table does not depend on ISSupplier. The row is found
                        ' by SHIPREQ_ID equal to DELIVERY_NUM and its status is set to 'Shipped'.
                        strShipReq = "UPDATE   XCARRIER_SHIPREQUESTMASTER SET TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,STATUS='Shipped',UPDATED_BY=@UPDATED_BY,UPDATED_ON=@UPDATED_ON WHERE SHIPREQ_ID=@SHIPREQ_ID"
                        cmd1.CommandType = CommandType.Text
                        cmd1.CommandText = strShipReq
                        cmd1.Parameters.AddWithValue("@TRACKING_NUM", If(TRACKING_NUMBER, String.Empty))
                        cmd1.Parameters.AddWithValue("@FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                        cmd1.Parameters.AddWithValue("@UPDATED_BY", If(CREATED_BY, String.Empty))
                        ' Convert.ToDateTime("") throws FormatException, so an empty CREATED_ON
                        ' skips this update silently, whereas the shipment insert sent NULL for
                        ' the same value.
                        cmd1.Parameters.AddWithValue("@UPDATED_ON", Convert.ToDateTime(CREATED_ON))
                        cmd1.Parameters.AddWithValue("@SHIPREQ_ID", If(DELIVERY_NUM, String.Empty))
                        cmd1.ExecuteNonQuery()
                        cn1.Close()
                    End Using
                Catch ex As Exception
                End Try
                ' XMLForDocs must be set before SaveShipment runs. A Nothing document throws
                ' inside SaveDocuments and is caught there, so no document rows are written.
                Call SaveDocuments(XMLForDocs)
            End If
            'End
        Catch ex As Exception
            Console.WriteLine("Shipment not saved for delivery " & DELIVERY_NUM & ": " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the highest ID in the supplier or standard package table, as ISSupplier selects, and
    ''' returns 0 whenever no value can be read.
    ''' </summary>
    Public Function GetMAXPackID() As Integer
        Dim Newcon As New SqlConnection(str)
        Dim MaxPackID As Integer = 0
        Dim strQuery As String = String.Empty
        Try
            Using Newcon
                If (ISSupplier.ToUpper = "TRUE") Then
                    strQuery = "SELECT  max(ID) as PACKID FROM XCARRIER_SUPPLIER_PACKAGE_MASTER"
                Else
                    strQuery = "SELECT  max(ID) as PACKID FROM XCARRIER_PACKAGE_MASTER"
                End If

                Dim NewSqlCmd As New SqlCommand(strQuery, Newcon)
                Newcon.Open()
                NewSqlCmd.CommandType = CommandType.Text
                Dim NewSqlDR As SqlDataReader = NewSqlCmd.ExecuteReader()
                ' MAX over an empty table still returns one row holding NULL. GetInt32 throws on
                ' that NULL and the empty Catch turns it into a result of 0; a failed connection
                ' also gives 0.
                If NewSqlDR.HasRows Then
                    ' The aggregate yields a single row, so the loop assigns once.
                    While NewSqlDR.Read
                        MaxPackID = NewSqlDR.GetInt32(0)
                    End While
                End If
                NewSqlDR.Close()
                Newcon.Close()
            End Using
        Catch ex As Exception
        End Try
        Return MaxPackID
    End Function
    ''' <summary>
    ''' Each DOCUMENT element gets one row in the document table, and then the inner loop writes one
    ''' URL row for each of that element's own DOCUMENTURL elements, carrying its description. Both
    ''' tables are the supplier ones whatever ISSupplier holds.
    ''' </summary>
    Public Sub SaveDocuments(ByVal strText As XmlDocument)
        Try
            ' GetElementsByTagName finds DOCUMENT elements at any depth, in document order, and
            ' each one gets its own insert.
            Dim xmlNode As XmlNodeList = strText.GetElementsByTagName("DOCUMENT")
            'Save Document Details
            For Each xmlnode1 As XmlElement In xmlNode
                ' DOCUMENTURL elements are searched at any depth below this DOCUMENT only, so URLs
                ' under other DOCUMENT elements are not picked up here.
                Dim documentURLS As XmlNodeList = xmlnode1.GetElementsByTagName("DOCUMENTURL")
                Dim cn As New SqlConnection(str)
                Dim cmShipdoc As New SqlCommand
                Dim strDocQuery As String = String.Empty
                ' One Try for each DOCUMENT. A missing child element makes Item return Nothing and
                ' InnerText throw before the insert, which skips that document and its URLs and
                ' moves to the next. A URL insert that fails leaves the document row in place and
                ' skips that document's remaining URLs.
                Try
                    Using cn
                        cn.Open()
                        cmShipdoc.Connection = cn
                        strDocQuery = "INSERT INTO [XCARRIER_SUPPLIER_SHIPMENT_DOCUMENTS] (PLANT_ID,COMPANY_ID,DELIVERY_NUM,SHIPPING_NUM,DOCUMENT_PROVIDER,DOCUMENT_TYPE,DESCRIPTION,NO_OF_DOCUMENTS) values (@PLANT_ID,@COMPANY_ID,@DELIVERY_NUM,@SHIPPING_NUM,@DOCUMENT_PROVIDER,@DOCUMENT_TYPE,@DESCRIPTION,@NO_OF_DOCUMENTS)"
                        cmShipdoc.CommandType = CommandType.Text
                        cmShipdoc.CommandText = strDocQuery
                        cmShipdoc.Parameters.AddWithValue("@PLANT_ID", If(PLANT_ID, String.Empty))
                        cmShipdoc.Parameters.AddWithValue("@COMPANY_ID", If(COMPANY_ID, String.Empty))
                        ' The delivery number is stored with a leading space, so "8001" is written
                        ' as " 8001".
                        cmShipdoc.Parameters.AddWithValue("@DELIVERY_NUM", " " & DELIVERY_NUM)
                        ' Links the row to the shipment, which is why SaveDocuments runs only
                        ' after SaveShipment has set ECSShippingNo.
                        cmShipdoc.Parameters.AddWithValue("@SHIPPING_NUM", ECSShippingNo)
                        ' Item(name) returns the first child element with that name, and InnerText
                        ' is its text content.
                        cmShipdoc.Parameters.AddWithValue("@DOCUMENT_PROVIDER", xmlnode1.Item("PROVIDER").InnerText)
                        cmShipdoc.Parameters.AddWithValue("@DOCUMENT_TYPE", xmlnode1.Item("DOCUMENTTYPE").InnerText)
                        cmShipdoc.Parameters.AddWithValue("@DESCRIPTION", xmlnode1.Item("DOCUMENTDESCRIPTION").InnerText)
                        ' The document count is passed as the element's text, leaving the
                        ' conversion to the column type to the database.
                        cmShipdoc.Parameters.AddWithValue("@NO_OF_DOCUMENTS", xmlnode1.Item("NUMBEROFFOCUMENTS").InnerText)
                        cmShipdoc.ExecuteNonQuery()
                        cn.Close()
                    End Using
                    ' Each URL gets its own connection and insert. Every URL row of one DOCUMENT
                    ' repeats that DOCUMENT's description.
                    For Each xmlnode2 As XmlElement In documentURLS
                        Dim cn1 As New SqlConnection(str)
                        Dim cmdDocpath As New SqlCommand
                        Using cn1
                            cn1.Open()
                            cmdDocpath.Connection = cn1
                            Dim strdocURL1 As String = xmlnode2.InnerText
                            Dim strURLQuery As String = "INSERT INTO XCARRIER_SUPPLIER_SHIPMENT_DOCUMENT_URLS(SHIPPING_NUM,DOCUMENT_URL,PLANT_ID,COMPANY_ID,DESCRIPTION) values(@SHIPPING_NUM,@DOCUMENT_URL,@PLANT_ID,@COMPANY_ID,@DESCRIPTION)"
                            cmdDocpath.CommandType = CommandType.Text
                            cmdDocpath.CommandText = strURLQuery
                            cmdDocpath.Parameters.AddWithValue("@SHIPPING_NUM", ECSShippingNo)
                            cmdDocpath.Parameters.AddWithValue("@DOCUMENT_URL", strdocURL1)
                            cmdDocpath.Parameters.AddWithValue("@PLANT_ID", If(PLANT_ID, String.Empty))
                            cmdDocpath.Parameters.AddWithValue("@COMPANY_ID", If(COMPANY_ID, String.Empty))
                            cmdDocpath.Parameters.AddWithValue("@DESCRIPTION", xmlnode1.Item("DOCUMENTDESCRIPTION").InnerText)
                            cmdDocpath.ExecuteNonQuery()
                            cn1.Close()
                        End Using
                    Next
                Catch ex As Exception
                End Try
            Next
            'End
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Appends one line to a fixed log file; passing True to OpenTextFileWriter appends, and the
    ''' file is created if it does not exist. A missing folder or a locked file sends a message to
    ''' the console instead of throwing.
    ''' </summary>
    Public Sub WriteLOG(ByVal strLogText As String)
        Try
            Dim strLogFilePath As String = "C:\Shipping\ECS\BatchShipLog.txt"
            Dim writer As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(strLogFilePath, True)
            writer.WriteLine(strLogText)
            ' Close flushes the line to disk and releases the file so the next call can open it
            ' again.
            writer.Close()
        Catch ex As Exception
            Console.WriteLine("Exception in writing log" + ex.Message)
        End Try
    End Sub
End Class
