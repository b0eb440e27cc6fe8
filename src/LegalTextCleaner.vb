Public Class LegalTextCleaner

    ''' <summary>
    ''' Maps the legal fields by name. TRS holds a section/township/range legal and Plats a platted
    ''' one, each as "label: value" parts like the export's "B:123 P:45": "S: 12 T: 3N R: 45W" or
    ''' "Lot: 5 Block: 2 Sub: ORIGINAL TOWN". A TRS without labels may be "12-3N-45W" or
    ''' "12 3N 45W" (numbers, N/S and E/W). A TRS or Plats value with any part not recognised is
    ''' added whole to the notes on its own line, so no legal text is lost. Section, township,
    ''' range, lot and block are cut to their Legals columns after the loop, and each cut is logged.
    ''' </summary>
    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpLegal
        Dim cleanLegal As New CleanedUpLegal
        Dim docNumber As String = String.Empty
        Dim notes As String = String.Empty
        Dim unparsed As New List(Of String)

        For Each dirtyField In dirtyFields
            Dim value As String = Trim(dirtyField.SingleValue)
            Select Case dirtyField.FieldName
                Case "DocNumber"
                    docNumber = value
                Case "Notes"
                    notes = value
                Case "TRS", "Plats"
                    If value = String.Empty Then Continue For
                    Dim parts = Text.RegularExpressions.Regex.Matches(value, "\b([A-Za-z]+)\s*:\s*(.*?)\s*(?=\b[A-Za-z]+\s*:|$)")
                    Dim plain() As String = value.Split(New Char() {"-"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim allKnown As Boolean = parts.Count > 0
                    If parts.Count = 0 AndAlso dirtyField.FieldName = "TRS" AndAlso Text.RegularExpressions.Regex.IsMatch(value, "^\d+[- ]+\d+[NS]?[- ]+\d+[EW]?$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                        cleanLegal.Sec = plain(0)
                        cleanLegal.Twp = plain(1)
                        cleanLegal.Rge = plain(2)
                        allKnown = True
                    End If
                    For Each part As Text.RegularExpressions.Match In parts
                        Dim partValue As String = part.Groups(2).Value
                        Select Case dirtyField.FieldName & " " & UCase(part.Groups(1).Value)
                            Case "TRS S", "TRS SEC", "TRS SECTION"
                                cleanLegal.Sec = partValue
                            Case "TRS T", "TRS TWP", "TRS TOWNSHIP"
                                cleanLegal.Twp = partValue
                            Case "TRS R", "TRS RGE", "TRS RNG", "TRS RANGE"
                                cleanLegal.Rge = partValue
                            Case "Plats L", "Plats LOT", "Plats LOTS"
                                cleanLegal.Lot = partValue
                            Case "Plats B", "Plats BLK", "Plats BLOCK"
                                cleanLegal.Block = partValue
                            Case "Plats S", "Plats SUB", "Plats SUBDIVISION"
                                cleanLegal.SubdivisionName = partValue
                            Case "Plats SC", "Plats SUBCODE", "Plats CODE"
                                cleanLegal.SubCode = partValue
                            Case Else
                                allKnown = False
                        End Select
                    Next
                    If Not allKnown Then unparsed.Add(value)
            End Select
        Next

        If notes <> String.Empty Then unparsed.Insert(0, notes)
        cleanLegal.Notes = String.Join(Environment.NewLine, unparsed)
        cleanLegal.Sec = DocumentTextCleaner.Cut(cleanLegal.Sec, 2, "Sec", docNumber, "Legals")
        cleanLegal.Twp = DocumentTextCleaner.Cut(cleanLegal.Twp, 7, "Twp", docNumber, "Legals")
        cleanLegal.Rge = DocumentTextCleaner.Cut(cleanLegal.Rge, 7, "Rge", docNumber, "Legals")
        cleanLegal.Lot = DocumentTextCleaner.Cut(cleanLegal.Lot, 10, "Lot", docNumber, "Legals")
        cleanLegal.Block = DocumentTextCleaner.Cut(cleanLegal.Block, 3, "Block", docNumber, "Legals")

        Return cleanLegal

    End Function

End Class
