Imports System.Diagnostics
Imports System.Threading

''' <summary>Starts the SQL Server stand-in on a new database file and the gateway stand-in for the
''' tests that need them, and runs the built program as a user would.</summary>
Public Class StandIns
    Implements IDisposable
    Public Const ConnectionString As String = "Data Source=127.0.0.1,1433;Initial Catalog=XCarrier_Dev1;User ID=ecs;Password=ecs"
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

    ''' <summary>Starts the built program in a new working directory holding the request file, waits
    ''' until finished(request file, output so far) is True (at most a minute), stops the program and
    ''' returns what it printed.</summary>
    Public Function RunProgram(ByVal request As String, ByVal finished As Func(Of String, String, Boolean)) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "run-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim requestFile As String = Path.Combine(folder, "c:\Shipping\ECS\Request\BatchProcess.xml")
        File.WriteAllText(requestFile, request)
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
