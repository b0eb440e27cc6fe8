Public Class PartyTextCleaner
    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpParty

        Dim cleanParty As New CleanedUpParty
        ' This is kept so the truncation entry can carry the document number. It stays Nothing if
        ' no DocNumber field arrives.
        Dim docNumber As String = Nothing

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "DocNumber"
                    docNumber = dirtyField.SingleValue
                    cleanParty.DocNumber = docNumber
                Case "PartyName"
                    Dim partyName As String = dirtyField.SingleValue
                    cleanParty.PartyName = partyName
                Case "PartyType"
                    Dim partyType As Int32 = dirtyField.SingleValue
                    cleanParty.PartyType = partyType
                Case "SortOrder"
                    Dim partySortOrder As Int32 = dirtyField.SingleValue
                    cleanParty.SortOrder = partySortOrder
            End Select
        Next

        ' Names longer than 70 characters are cut to their first 70, and shorter names pass
        ' through unchanged.
        If cleanParty.PartyName.Length > 70 Then
            Dim partyTypeString As String = String.Empty

            If cleanParty.PartyType = 1 Then
                partyTypeString = "grantor"
            ElseIf cleanParty.PartyType = 2 Then
                partyTypeString = "grantee"
            End If

            Dim oldVal As String = cleanParty.PartyName
            Dim truncatedParty As String = oldVal.Substring(0, 70)
            Dim newVal As String = truncatedParty
            Dim exception As String = String.Empty
            Dim innerException As String = String.Empty
            Dim comment As String = "Truncating party name"
            Dim section As String = "Parties"
            ' Captures both the original and the cut name under the Parties section, with DocID 0
            ' and the type "Truncation".
            Dim conLog As New ConversionStorage.Domain.ConversionLog With {.DocID = 0, .ConversionSection = section, .DocNumber = docNumber, .Exception = exception, .Comment = comment, .InnerException = innerException, .Type = "Truncation", .NewValue = newVal, .OriginalValue = oldVal}
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(conLog)
            cleanParty.PartyName = truncatedParty
        End If

        Return cleanParty

    End Function
End Class
