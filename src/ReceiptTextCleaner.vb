''' <summary>
''' Returns a new CleanedUpReceipt with nothing set from the input, whatever the list holds: each
''' listed field name, from ReceiptNumber to Grantee, matches a case with no statements, so no value
''' is read.
''' </summary>
Public Class ReceiptTextCleaner
    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpReceipt
        Dim cleanRcpt As New CleanedUpReceipt

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "ReceiptNumber"
                Case "DocNumber"
                Case "ReceiptDate"
                Case "ReceiptTime"
                Case "FileNo"
                Case "Instrument"
                Case "Creator"
                Case "CustomerName"
                Case "ReturnName"
                Case "Grantor"
                Case "Grantee"
            End Select
        Next
        Return cleanRcpt
    End Function
End Class
