''' <summary>
''' Returns a new CleanedUpMarriagePartyParent with nothing set from the input: each listed field
''' name matches a case with no statements, so no value from the list is read.
''' </summary>
Public Class MarriagePartyParentTextCleaner

    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpMarriagePartyParent
        Dim cleanMarriagePartyParent As New CleanedUpMarriagePartyParent

        ' Names not listed fall through the Select unmatched, so any list, including an empty one,
        ' gives the same result.
        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName

                Case "DocNumber"
                Case "Type"
                Case "PartyID"
                Case "FirstName"
                Case "MiddleName"
                Case "LastName"
                Case "FullName"
                Case "MaidenName"
                Case "City"
                Case "State"
                Case "POB"
                Case "Location"
                Case "Address"
                Case "Zip"

            End Select
        Next

        Return cleanMarriagePartyParent

    End Function

End Class
