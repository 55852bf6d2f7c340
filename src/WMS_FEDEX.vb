''' <summary>
''' Ships (processShipment_SOAP) or voids (voidShipment_SOAP) one FedEx parcel through the shipping
''' gateway at shippingurl. Callers set the public fields before each call.
''' </summary>
Public Class WMS_FEDEX
    Public d As DataRow
    Public s As DataRow
    Public service As String = ""
    Public plant As New PLANTADDRESS
    Public account As New Accounts
    Public ID As String = ""
    Public fbatchid As String = ""
    Public fPLANTID As String = ""
    Public connectionstring As String = ""
    Public shippingurl As String = ""
    Public SUPPLIER_PLANTID As String = ""
    Public TrackingNo As String = ""

    Public Sub processShipment_SOAP()
    End Sub

    Public Sub voidShipment_SOAP()
    End Sub
End Class
