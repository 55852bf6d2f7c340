''' <summary>
''' Carrier account settings of one plant, filled by Batch and BatchCancel from the carrier table.
''' Every field starts as "", as PLANTADDRESS's fields do.
''' </summary>
Public Class Accounts
    Public FedExAccount As String = ""
    Public FedExCSPUserid As String = ""
    Public FedExCSPPassword As String = ""
    Public FedExUserid As String = ""
    Public FedExPassword As String = ""
    Public FedExmeter As String = ""
    Public FedExURL As String = ""
    Public UPSAccount As String = ""
    Public UPSUserid As String = ""
    Public UPSPassword As String = ""
    Public UPSURL As String = ""
End Class
