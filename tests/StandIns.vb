''' <summary>Starts the SQL Server stand-in on a new database file and the gateway stand-in for the
''' tests that need them, and runs the built program as a user would.</summary>
Public Class StandIns
    Implements IDisposable
    Public Const ConnectionString As String = "Data Source=127.0.0.1,1433;Initial Catalog=XCarrier_Dev1;User ID=ecs;Password=ecs"
    Public Const GatewayUrl As String = "http://localhost/ECSAPI/Service.asmx"
    Private ReadOnly databaseFile As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly sqlServer As New Stubs.SqlServerStandIn(databaseFile, 1433)
    Private ReadOnly gateway As New Stubs.GatewayStandIn(80)

    Public Sub New()
        sqlServer.Start()
        gateway.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sqlServer.Stop()
        gateway.Stop()
    End Sub

    Private Shared Function Command(ByVal sql As String, ByVal connection As SqlConnection, ByVal values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, connection)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>Runs sql with values bound to @p0, @p1, ...</summary>
    Public Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Command(sql, connection, values).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Rows(ByVal sql As String, ByVal ParamArray values() As Object) As DataRowCollection
        Using connection As New SqlConnection(ConnectionString)
            Dim table As New DataTable
            Dim adapter As New SqlDataAdapter(Command(sql, connection, values))
            adapter.Fill(table)
            Return table.Rows
        End Using
    End Function

    ''' <summary>Inserts one row: column names and their values, in turn.</summary>
    Public Sub Insert(ByVal table As String, ByVal ParamArray columnsAndValues() As Object)
        Dim columns As New List(Of String)
        Dim values As New List(Of Object)
        For i As Integer = 0 To columnsAndValues.Length - 1 Step 2
            columns.Add(CStr(columnsAndValues(i)))
            values.Add(columnsAndValues(i + 1))
        Next
        Exec("insert into " & table & " (" & String.Join(", ", columns) & ") values (" &
             String.Join(", ", Enumerable.Range(0, values.Count).Select(Function(i) "@p" & i)) & ")", values.ToArray())
    End Sub

    ''' <summary>A plant with its UPS ("U" &amp; plant) and FedEx ("F" &amp; plant) accounts, and the
    ''' batch's customer "C" &amp; plant with the services Ground (UPS 03) and FedEx Ground.</summary>
    Public Sub SeedPlant(ByVal plant As String, ByVal batch As String, ByVal prefix As String)
        Insert("XCARRIER_LOCATION", "PLANT_ID", plant, "COMPANY", "Acme & Sons", "CONTACT", "Ann", "ADDRESS_LINE1", "1 Main St",
               "CITY", "Springfield", "STATE", "IL", "COUNTRY", "US", "ZIPCODE", "62701", "PHONE", "555-0100")
        Insert("XCARRIER_CARRIER", "PLANT_ID", plant, "CARRIERID", 2, "CARRIER", "UPS", "ACCOUNT_NUMBER", "U" & plant, "USER_ID", "u", "PASSWORD", "p")
        Insert("XCARRIER_CARRIER", "PLANT_ID", plant, "CARRIERID", 1, "CARRIER", "FedEx", "ACCOUNT_NUMBER", "F" & plant,
               "CSP_USERID", "csp", "CSP_PASSWORD", "cspw", "USER_ID", "fu", "PASSWORD", "fp", "METER_NUMBER", "M1")
        Insert(prefix & "BATCH", "BATCH_ID", batch, "CUSTOMER_ID", "C" & plant)
        For Each service As String() In {New String() {"UPS", "Ground", "03"}, New String() {"FedEx", "FedEx Ground", "FEDEX_GROUND"}}
            Insert("XCARRIER_SERVICELEVEL", "PLANT_ID", plant, "COMPANY_ID", "C" & plant, "CARRIER", service(0),
                   "SERVICE_LEVEL_NAME", service(1), "SERVICE_LEVEL_CODE", service(2))
        Next
    End Sub

    ''' <summary>An open batch row of the carrier's ground service.</summary>
    Public Sub SeedShipmentRow(ByVal table As String, ByVal id As Integer, ByVal batch As String, ByVal plant As String,
                               ByVal carrier As String, ByVal weight As Object, ByVal postalCode As String)
        Insert(table, "ID", id, "BATCHNO", batch, "PLANT_ID", plant, "CUSTOMER_ID", "C" & plant, "LOGIN_ID", 7, "STATUS", "Open",
               "SHIPDATE", "2024-03-07", "CARRIER", carrier, "SERVICE", If(carrier = "UPS", "Ground", "FedEx Ground"), "REQUESTNO", "R" & id,
               "REF1", "R" & id, "WEIGHT", weight, "QTY", 1, "SHIPTOCONTACT", "Bob", "SHIPTOADDRESSLINE1", "2 Elm St", "SHIPTOZIPCODE", postalCode, "SHIPTOCITY", "New York",
               "SHIPTOCOUNTRY", "US")
    End Sub

    ''' <summary>Shipped rows of the MIVEREL batch for plant P50 (ID, tracking number), each with a shipped
    ''' MIVEREL_SHIPMENTS row numbered 5000 + ID, and the plant's account for the carrier.</summary>
    Public Sub SeedCancelBatch(ByVal batch As String, ByVal carrier As String, ByVal ParamArray rows As Object()())
        Insert("MIVEREL_CARRIER", "PLANT_ID", "P50", "CARRIER", carrier, "ACCOUNT_NUMBER", "A" & carrier, "USER_ID", "u", "PASSWORD", "p")
        For Each row As Object() In rows
            Insert("MIVEREL_SHIPMENTS", "SHIPPING_NUM", 5000 + CInt(row(0)), "PLANT_ID", "P50", "COMPANY_ID", "C50",
                   "SHIPMENT_STATUS", "Shipped", "STATUS_CODE", "SPD", "ACTIVE_SHIPMENT", 1)
            Insert("MIVEREL_BATCH_SHIPMENTS", "ID", row(0), "BATCHNO", batch, "PLANT_ID", "P50", "CUSTOMER_ID", "C50", "CARRIER", carrier,
                   "STATUS", "Shipped", "TRACKING_NO", row(1), "ECS_SHIPPINGNO", 5000 + CInt(row(0)), "SHIPDATE", "2024-03-07")
        Next
    End Sub

    ''' <summary>Starts the built program in a new working directory holding the request file (after
    ''' beforeStart, if given, has had the file's path), waits until finished(request file, output so
    ''' far) is True (at most a minute), stops the program and returns what it printed.</summary>
    Public Function RunProgram(ByVal request As String, ByVal finished As Func(Of String, String, Boolean),
                               Optional ByVal beforeStart As Action(Of String) = Nothing) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "run-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim requestFile As String = Path.Combine(folder, "c:\Shipping\ECS\Request\BatchProcess.xml")
        File.WriteAllText(requestFile, request)
        If beforeStart IsNot Nothing Then beforeStart(requestFile)
        Dim start As New ProcessStartInfo("mono", """" & GetType(Batch).Assembly.Location & """")
        start.WorkingDirectory = folder
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        Dim output As New Text.StringBuilder
        Using program As Process = Process.Start(start)
            AddHandler program.OutputDataReceived, Sub(sender, e)
                                                       SyncLock output
                                                           output.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            program.BeginOutputReadLine()
            Dim deadline As DateTime = DateTime.Now.AddMinutes(1)
            While Not finished(requestFile, Printed(output)) AndAlso DateTime.Now < deadline
                Thread.Sleep(250)
            End While
            program.Kill()
            program.WaitForExit()
        End Using
        Return Printed(output)
    End Function

    Private Shared Function Printed(ByVal output As Text.StringBuilder) As String
        SyncLock output
            Return output.ToString()
        End SyncLock
    End Function

    ''' <summary>A batch request as the README shows it.</summary>
    Public Shared Function Request(ByVal operation As String, ByVal batchId As String, ByVal plantId As String, ByVal supplier As Boolean) As String
        Return "<BatchRequest><OPERATION>" & operation & "</OPERATION><BATCHID>" & batchId & "</BATCHID><PLANTID>" & plantId &
               "</PLANTID><SHIPPINGENGINE_URL>http://localhost/ECSAPI/Service.asmx</SHIPPINGENGINE_URL><ISSUPPIER>" &
               If(supplier, "TRUE", "FALSE") & "</ISSUPPIER><SUPPLIER_PLANTID>S9</SUPPLIER_PLANTID><BATCHDESC></BATCHDESC>" &
               "<BATCHSRC></BATCHSRC><CARRIER></CARRIER><FROMDATE></FROMDATE><TODATE></TODATE><STATUS>Open</STATUS></BatchRequest>"
    End Function
End Class

<CollectionDefinition("stand-ins")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandIns)
End Class
