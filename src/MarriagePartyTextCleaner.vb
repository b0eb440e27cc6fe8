''' <summary>
''' Turns a list of named raw field values for one marriage party into a CleanedUpMarriageParty.
''' Clean walks the list once and maps each known name to a property. Most text is copied as is,
''' while dates go through GlobalMethods.FormatDateString and IsDate, counts go through Val,
''' nine-character SSNs get dashes and a "Last, First Middle" full name is split. Properties are set
''' as each field arrives, so a later field overwrites an earlier one. The order of FullName and the
''' separate FirstName, MiddleName and LastName fields therefore decides which names are kept.
''' </summary>
Public Class MarriagePartyTextCleaner
    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpMarriageParty

        Dim cleanMarriageParty As New CleanedUpMarriageParty

        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                ' DocNumber is matched but not stored on the party.
                Case "DocNumber"
                Case "ResidenceCounty"
                    cleanMarriageParty.County = dirtyField.SingleValue
                Case "Street"
                    cleanMarriageParty.Street = dirtyField.SingleValue
                Case "City"
                    cleanMarriageParty.City = dirtyField.SingleValue
                Case "State"
                    cleanMarriageParty.State = dirtyField.SingleValue
                Case "POB"
                    cleanMarriageParty.POB = dirtyField.SingleValue
                Case "DOB"
                    Dim theDate As String = dirtyField.SingleValue
                    ' An empty or null DOB leaves DOB as it was. A value that does not parse, or
                    ' that parses to a year of 1800 or earlier, sets DOB to Nothing.
                    If Not String.IsNullOrEmpty(theDate) Then
                        theDate = GlobalMethods.FormatDateString(theDate)
                        If IsDate(theDate) AndAlso Year(CDate(theDate)) > 1800 Then
                            cleanMarriageParty.DOB = CDate(theDate)
                        Else
                            cleanMarriageParty.DOB = Nothing
                        End If
                    End If
                Case "Race"
                    cleanMarriageParty.Race = dirtyField.SingleValue
                Case "SSN"
                    Dim ssn As String = dirtyField.SingleValue
                    If Not String.IsNullOrEmpty(ssn) Then
                        ' Nine-character values are split 3-2-4 with dashes, so "123456789"
                        ' becomes "123-45-6789". Any other length, including text that already has
                        ' dashes, is stored unchanged.
                        If ssn.Length = 9 Then
                            ssn = Left(ssn, 3) & "-" & ssn.Substring(3, 2) & "-" & Right(ssn, 4)
                        End If
                    End If
                    cleanMarriageParty.SSN = ssn
                Case "MarriageCount"
                    ' Val reads the leading number, as the callers do; empty or non-numeric text
                    ' gives 0.
                    cleanMarriageParty.MarriageCount = Val(dirtyField.SingleValue)
                Case "DateEnded"
                    Dim theDate As String = dirtyField.SingleValue
                    If Not String.IsNullOrEmpty(theDate) Then
                        theDate = GlobalMethods.FormatDateString(theDate)
                        ' A hyphen left after formatting marks text that is not a single date: it
                        ' is kept in ApproxEndDate and DateEnded is cleared. A date that parses
                        ' sets DateEnded and leaves ApproxEndDate unchanged. One that fails, or
                        ' has a year of 1800 or earlier, clears both. Empty input changes neither.
                        If Not theDate.Contains("-") Then
                            If IsDate(theDate) AndAlso Year(CDate(theDate)) > 1800 Then
                                cleanMarriageParty.DateEnded = CDate(theDate)
                            Else
                                cleanMarriageParty.ApproxEndDate = String.Empty
                                cleanMarriageParty.DateEnded = Nothing
                            End If
                        Else
                            cleanMarriageParty.ApproxEndDate = theDate
                            cleanMarriageParty.DateEnded = Nothing
                        End If
                    End If
                Case "EndReason"
                    cleanMarriageParty.PreviousEndReason = dirtyField.SingleValue
                Case "Education"
                    ' Education, College and Type all go through Val, so "12th" gives 12 and blank
                    ' text gives 0.
                    cleanMarriageParty.Education = Val(dirtyField.SingleValue)
                Case "College"
                    cleanMarriageParty.College = Val(dirtyField.SingleValue)
                Case "FullName"
                    Dim fullName As String = dirtyField.SingleValue
                    ' For example, "Smith, John Paul" gives last name "Smith", first name "John"
                    ' and middle name "Paul", while "Smith, John" gives an empty middle name.
                    ' Everything after the first space stays together, so "Smith, John Paul Jr"
                    ' has middle name "Paul Jr". A value with no comma sets no names.
                    If fullName.Contains(",") Then
                        Dim lastName As String = String.Empty
                        Dim firstName As String = String.Empty
                        Dim middleName As String = String.Empty

                        lastName = fullName.Substring(0, fullName.IndexOf(","))
                        fullName = Trim(Microsoft.VisualBasic.Right(fullName, fullName.Length - (fullName.IndexOf(",") + 1)))

                        If fullName.Contains(" ") Then
                            firstName = fullName.Substring(0, fullName.IndexOf(" "))
                            middleName = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Right(fullName, fullName.Length - fullName.IndexOf(" ")))
                        Else
                            firstName = fullName
                            middleName = String.Empty
                        End If

                        cleanMarriageParty.FirstName = firstName
                        cleanMarriageParty.MiddleName = middleName
                        cleanMarriageParty.LastName = lastName
                    End If
                Case "Suffix"
                    cleanMarriageParty.Suffix = dirtyField.SingleValue
                Case "BirthName"
                    cleanMarriageParty.BirthName = dirtyField.SingleValue
                Case "Type"
                    cleanMarriageParty.PartyType = Val(dirtyField.SingleValue)
                ' ConvertMarriageLicenses sends the names in parts and these fields, under their
                ' own names.
                Case "FirstName"
                    ' These overwrite any names split from a FullName that came earlier in the
                    ' list, and a later FullName containing a comma overwrites them in turn.
                    cleanMarriageParty.FirstName = dirtyField.SingleValue
                Case "MiddleName"
                    cleanMarriageParty.MiddleName = dirtyField.SingleValue
                Case "LastName"
                    cleanMarriageParty.LastName = dirtyField.SingleValue
                Case "PreviousLastName"
                    cleanMarriageParty.PrevLastName = dirtyField.SingleValue
                Case "AltFirstName"
                    cleanMarriageParty.AltFirstName = dirtyField.SingleValue
                Case "AltMiddleName"
                    cleanMarriageParty.AltMiddleName = dirtyField.SingleValue
                Case "AltLastName"
                    cleanMarriageParty.AltLastName = dirtyField.SingleValue
                Case "Zip"
                    cleanMarriageParty.Zip = dirtyField.SingleValue
                Case "BirthPlace"
                    cleanMarriageParty.BirthPlace = dirtyField.SingleValue
                Case "PreviousMarriageLocation"
                    cleanMarriageParty.PreviousMarriageLocation = dirtyField.SingleValue
                Case "FelonyLocation"
                    cleanMarriageParty.FelonlyLocation = dirtyField.SingleValue
                Case "HasFelonyConviction"
                    ' Yes/No text such as "True", "Y" or "1" sets the flag, anything else clears it.
                    cleanMarriageParty.HasFelonyConviction = Array.IndexOf(New String() {"TRUE", "T", "Y", "YES", "1", "-1"}, UCase(Trim(dirtyField.SingleValue))) >= 0
            End Select
        Next
        Return cleanMarriageParty

    End Function
End Class
