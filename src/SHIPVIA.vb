''' <summary>
''' Returns the first shipviacode entry starting with the given prefix, or an empty string if none
''' matches.
''' </summary>
Public Class SHIPVIA
    Public shipviacode() As String
    Public Function getCarrierAndService(ByVal via As String) As String
        Try
            Dim i As Integer
            For i = 0 To shipviacode.Length - 1
                If shipviacode(i).StartsWith(via) Then Return shipviacode(i)
            Next
        Catch ex As Exception
        End Try
        ' Also returned when the array or an entry is Nothing, since the exception is swallowed.
        Return ""
    End Function
End Class
