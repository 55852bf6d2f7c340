' Part of the SQL Server stand-in: the stored procedures the program calls, written from what their
' callers send and read back.
Partial Public Class SqlServerStandIn
    Private Sub CallProcedure(ByVal name As String, ByVal params As List(Of RpcParam), ByVal reply As TdsWriter)
        Select Case name.ToUpperInvariant()
            Case "USP_INSERT_XCARRIER_BATCH_SHIPMENT_DATA"
                BatchShipments("XCARRIER_BATCH_SHIPMENTS", params, reply)
            Case "USP_INSERT_XCARRIER_SUPPLIER_BATCH_SHIPMENT_DATA"
                BatchShipments("XCARRIER_SUPPLIER_BATCH_SHIPMENTS", params, reply)
            Case "USP_INSERT_MIVEREL_BATCH_SHIPMENT_DATA"
                BatchShipments("MIVEREL_BATCH_SHIPMENTS", params, reply)
            Case "USP_INSERT_XCARRIER_PACK_DETAILS"
                PackDetails("XCARRIER_PACKAGE_MASTER", "XCARRIER_PACKAGE_ITEMS", params)
            Case "USP_INSERT_XCARRIER_SUPPLIER_PACK_DETAILS"
                PackDetails("XCARRIER_SUPPLIER_PACKAGE_MASTER", "XCARRIER_SUPPLIER_PACKAGE_ITEMS", params)
            Case "USP_CRUD_XCARRIER_BATCHSHIPMENTS_IN_ECS"
                InsertShipment("XCARRIER_SHIPMENTS", params)
            Case "USP_CRUD_XCARRIER_SUPPLIER_BATCHSHIPMENTS_IN_ECS"
                InsertShipment("XCARRIER_SUPPLIER_SHIPMENTS", params)
            Case Else
                Throw New Exception("Could not find stored procedure '" & name & "'.")
        End Select
    End Sub

    Private Shared Function Find(ByVal params As List(Of RpcParam), ByVal name As String) As RpcParam
        Return params.Find(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Sub RequireOperation(ByVal params As List(Of RpcParam), ByVal name As String, ByVal ParamArray allowed() As String)
        Dim operation As RpcParam = Find(params, name)
        If operation Is Nothing OrElse Array.IndexOf(allowed, CStr(operation.Value).ToUpperInvariant()) < 0 Then
            Throw New Exception("The stand-in's procedure takes " & name & " " & String.Join(" or ", allowed) & " only.")
        End If
    End Sub

    ''' <summary>BACKGROUNDJOB: the rows of the batch @BATCH_ID with status @STATUS, narrowed by
    ''' @PLANT_ID, @CARRIER and the SHIPDATE range @FROMDATE..@TODATE where these are sent.</summary>
    Private Sub BatchShipments(ByVal table As String, ByVal params As List(Of RpcParam), ByVal reply As TdsWriter)
        RequireOperation(params, "@OPERATION", "BACKGROUNDJOB")
        Dim sql As String = "select * from " & table & " where 1=1"
        Dim used As New List(Of RpcParam)
        For Each filter As String() In {New String() {"@BATCH_ID", "BATCHNO"}, New String() {"@STATUS", "STATUS"},
                                        New String() {"@PLANT_ID", "PLANT_ID"}, New String() {"@CARRIER", "CARRIER"}}
            Dim p As RpcParam = Find(params, filter(0))
            If p Is Nothing Then Continue For
            sql &= " and " & filter(1) & " = " & filter(0) & " collate nocase"
            used.Add(p)
        Next
        Dim result As ResultSet = Execute(sql, used).Results(0)
        Dim shipDate As Integer = result.Names.FindIndex(Function(n) n.ToUpperInvariant() = "SHIPDATE")
        Dim fromDate As RpcParam = Find(params, "@FROMDATE")
        Dim toDate As RpcParam = Find(params, "@TODATE")
        result.Rows.RemoveAll(Function(row) (fromDate IsNot Nothing AndAlso Not (AsDate(row(shipDate)) >= AsDate(fromDate.Value))) OrElse
                                            (toDate IsNot Nothing AndAlso Not (AsDate(row(shipDate)) <= AsDate(toDate.Value))))
        reply.Results(result)
        reply.Done(&HFF, DoneMore Or DoneCount, result.Rows.Count)
    End Sub

    Private Shared Function AsDate(ByVal value As Object) As DateTime?
        Dim parsed As DateTime
        If TypeOf value Is DateTime Then Return CDate(value)
        If value IsNot Nothing AndAlso DateTime.TryParse(CStr(value), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then Return parsed
        Return Nothing
    End Function

    ''' <summary>INSERTPACKAGE adds a package with ID @ID + 1 and a new handling unit, returned in
    ''' @MAXHANDLING_UNIT; INSERTPACKINGITEMS adds an item row for @HANDLING_UNIT.</summary>
    Private Sub PackDetails(ByVal packageTable As String, ByVal itemTable As String, ByVal params As List(Of RpcParam))
        RequireOperation(params, "@OPERATION", "INSERTPACKAGE", "INSERTPACKINGITEMS")
        If CStr(Find(params, "@OPERATION").Value).ToUpperInvariant() = "INSERTPACKINGITEMS" Then
            InsertRow(itemTable, params)
            Return
        End If
        Dim id As RpcParam = Find(params, "@ID")
        id.Value = Convert.ToInt64(If(id.Value, 0)) + 1
        Dim handlingUnit As New RpcParam With {.Name = "@HANDLING_UNIT",
            .Value = "HU" & (NextNumber(packageTable, "rowid")).ToString("D8")}
        InsertRow(packageTable, params, handlingUnit)
        Find(params, "@MAXHANDLING_UNIT").Value = handlingUnit.Value
    End Sub

    ''' <summary>INSERT adds a shipment row with every sent parameter in the column of its name and a
    ''' new SHIPPING_NUM, returned in @SHIPPINGNUM_IDENTITY.</summary>
    Private Sub InsertShipment(ByVal table As String, ByVal params As List(Of RpcParam))
        RequireOperation(params, "@OPERATIONS", "INSERT")
        Dim shippingNumber As New RpcParam With {.Name = "@SHIPPING_NUM", .Value = NextNumber(table, "SHIPPING_NUM")}
        InsertRow(table, params, shippingNumber)
        Find(params, "@SHIPPINGNUM_IDENTITY").Value = shippingNumber.Value
    End Sub

    Private Function NextNumber(ByVal table As String, ByVal column As String) As Long
        Dim last As Object = Execute("select max(" & column & ") from " & table, New List(Of RpcParam)).Results(0).Rows(0)(0)
        Return Convert.ToInt64(If(last, 0L)) + 1
    End Function

    ''' <summary>Inserts the sent input parameters, less the operation, each into the column of its
    ''' name, with the extra values given.</summary>
    Private Sub InsertRow(ByVal table As String, ByVal params As List(Of RpcParam), ByVal ParamArray extra() As RpcParam)
        Dim values As List(Of RpcParam) = params.FindAll(Function(p) Not p.Output AndAlso Not p.Name.ToUpperInvariant().StartsWith("@OPERATION"))
        values.AddRange(extra)
        Dim columns As String = String.Join(",", values.ConvertAll(Function(p) "[" & p.Name.TrimStart("@"c) & "]"))
        Dim names As String = String.Join(",", values.ConvertAll(Function(p) p.Name))
        Execute("insert into " & table & " (" & columns & ") values (" & names & ")", values)
    End Sub
End Class
