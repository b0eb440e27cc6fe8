''' <summary>
''' Builds a CleanedUpParty from the DocNumber, PartyName, PartyType and SortOrder fields, where the
''' last value of each name wins. It then caps the party name at 70 characters and records any cut
''' in the conversion log.
''' </summary>
Public Class PartyTextCleaner
    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpParty

        Dim cleanParty As New CleanedUpParty
        Dim docNumber As String = Nothing

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "DocNumber"
                    docNumber = dirtyField.SingleValue
                    cleanParty.DocNumber = docNumber
                Case "PartyName"
                    cleanParty.PartyName = dirtyField.SingleValue
                Case "PartyType"
                    cleanParty.PartyType = dirtyField.SingleValue
                Case "SortOrder"
                    cleanParty.SortOrder = dirtyField.SingleValue
            End Select
        Next

        ' For example, an 85-character name is cut to its first 70 characters. The original and
        ' shortened values are logged before the name is replaced.
        If cleanParty.PartyName.Length > 70 Then
            Dim oldVal As String = cleanParty.PartyName
            Dim truncatedParty As String = oldVal.Substring(0, 70)
            ' The logged DocNumber is the value of the last DocNumber field in the list, or
            ' Nothing if there was none.
            Dim conLog As New ConversionStorage.Domain.ConversionLog With {.DocID = 0, .ConversionSection = "Parties", .DocNumber = docNumber, .Exception = String.Empty, .Comment = "Truncating party name", .InnerException = String.Empty, .Type = "Truncation", .NewValue = truncatedParty, .OriginalValue = oldVal}
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(conLog)
            cleanParty.PartyName = truncatedParty
        End If

        Return cleanParty

    End Function
End Class
