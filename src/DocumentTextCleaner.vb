Public Class DocumentTextCleaner

    ''' <summary>
    ''' Maps each incoming field onto the document by its name, and names not listed are ignored.
    ''' The return address comes as ReturnAdd1/ReturnAdd2/ReturnCity from ConvertDocs and as
    ''' Return2/Return3/Return4 from ConvertERDocs. Text longer than its Documents column is cut
    ''' after the loop, and each cut is logged. The state is not cut, because the routines look
    ''' up a longer value as a state name.
    ''' </summary>
    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpDocument
        Dim cleanDoc As New CleanedUpDocument

        For Each dirtyField In dirtyFields
            Dim value As String = dirtyField.SingleValue
            Select Case dirtyField.FieldName
                Case "DocNumber"
                    cleanDoc.DocNumber = value
                Case "DocumentDate"
                    cleanDoc.DocDate = CleanDate(value)
                Case "RecordDate"
                    ' Without a usable date the record date keeps the 1/1/1900 placeholder.
                    Dim recDate As Date? = CleanDate(value)
                    If recDate.HasValue Then cleanDoc.RecordDateTime = recDate.Value
                Case "ReturnTo"
                    cleanDoc.ReturnTo = value
                Case "ReturnAdd1", "Return2"
                    cleanDoc.ReturnAdd1 = value
                Case "ReturnAdd2", "Return3"
                    cleanDoc.ReturnAdd2 = value
                Case "ReturnCity", "Return4"
                    cleanDoc.ReturnCity = value
                Case "ReturnState"
                    cleanDoc.ReturnState = value
                Case "ReturnZip"
                    cleanDoc.ReturnZip = value
                Case "UserID"
                    If IsNumeric(value) Then cleanDoc.UserID = CInt(value)
                Case "Consideration"
                    If IsNumeric(value) Then cleanDoc.Consideration = CDec(value)
                Case "Notes"
                    cleanDoc.Notes = value

                ' The routines take these from their own values.
                Case "ReceivedFrom", "InstrumentCode", "InstrumentName"
                    Continue For
            End Select
        Next

        cleanDoc.ReturnTo = Cut(cleanDoc.ReturnTo, 50, "ReturnTo", cleanDoc.DocNumber, "Documents")
        cleanDoc.ReturnAdd1 = Cut(cleanDoc.ReturnAdd1, 50, "ReturnAdd1", cleanDoc.DocNumber, "Documents")
        cleanDoc.ReturnAdd2 = Cut(cleanDoc.ReturnAdd2, 50, "ReturnAdd2", cleanDoc.DocNumber, "Documents")
        cleanDoc.ReturnCity = Cut(cleanDoc.ReturnCity, 50, "ReturnCity", cleanDoc.DocNumber, "Documents")
        cleanDoc.ReturnZip = Cut(cleanDoc.ReturnZip, 10, "ReturnZip", cleanDoc.DocNumber, "Documents")

        Return cleanDoc

    End Function

    ' A value that is no date, or is dated 1800 or earlier, gives Nothing.
    Private Shared Function CleanDate(ByVal theDate As String) As Date?
        If IsDate(theDate) AndAlso Year(CDate(theDate)) > 1800 Then Return CDate(theDate)
        Return Nothing
    End Function

    ''' <summary>
    ''' Cuts text longer than its column to the column's length and stores a Truncation entry with
    ''' both values, under DocID 0 as the other cleaners do.
    ''' </summary>
    Friend Shared Function Cut(ByVal value As String, ByVal max As Integer, ByVal field As String, ByVal docNumber As String, ByVal section As String) As String
        If Len(value) <= max Then Return value
        Dim conLog As New ConversionStorage.Domain.ConversionLog With {.DocID = 0, .ConversionSection = section, .DocNumber = docNumber, .Exception = String.Empty, .Comment = "Truncating " & field, .InnerException = String.Empty, .Type = "Truncation", .NewValue = value.Substring(0, max), .OriginalValue = value}
        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(conLog)
        Return value.Substring(0, max)
    End Function

End Class
