''' <summary>
''' Returns a new CleanedUpMarriageWitness with nothing set from the input: each listed field name
''' matches a case with no statements, and any other name matches none.
''' </summary>
Public Class MarriageWitnessTextCleaner
    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpMarriageWitness

        Dim cleanWitness As New CleanedUpMarriageWitness

        ' An empty list gives the same result as a full one.
        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "DocNumber"
                Case "LicenseID"
                Case "Name"
                Case "City"
                Case "Type"
                Case "County"
                Case "State"
                Case "FirstName"
                Case "LastName"
                Case "Title"
                Case "Street"
                Case "Zip"
                Case "CredentialsRecorded"
            End Select
        Next

        Return cleanWitness

    End Function
End Class
