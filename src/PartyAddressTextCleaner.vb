''' <summary>
''' Returns a new CleanedUpPartyAddress with nothing set from the input, whatever the list holds,
''' since each listed field name matches a case with no statements.
''' </summary>
Public Class PartyAddressTextCleaner

    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpPartyAddress

        Dim cleanAddress As New CleanedUpPartyAddress

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "PartyID"
                Case "Address1"
                Case "Address2"
                Case "City"
                Case "State"
                Case "Zip"
                Case "CityStateZip"
            End Select
        Next

        Return cleanAddress

    End Function

End Class
