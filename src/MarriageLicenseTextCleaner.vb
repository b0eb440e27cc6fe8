''' <summary>
''' Turns a list of named raw field values for one marriage license into a CleanedUpMarriageLicense
''' by copying text fields, parsing dates and splitting a one-line residence. Clean walks the list
''' once, so a later field of the same name overwrites an earlier one. Residence parts are held in
''' four local strings during the loop and are written to the result only after it ends. Where a
''' ResidenceAddress split and a separate non-empty ResidenceStreet, ResidenceCity, ResidenceState
''' or ResidenceZip field both set a part, whichever comes later in the list decides it.
''' </summary>
Public Class MarriageLicenseTextCleaner

    Public Shared Function Clean(ByVal dirtyFields As List(Of DirtyFieldData)) As CleanedUpMarriageLicense
        Dim cleanMarriageLicense As New CleanedUpMarriageLicense
        Dim resAddress As String = String.Empty
        Dim resCity As String = String.Empty
        Dim resState As String = String.Empty
        Dim resZip As String = String.Empty
        ' Names not listed below match no case and are ignored. The cases that run Continue For
        ' are ignored in the same way, since the Select is the last statement in the loop.
        For Each dirtyField In dirtyFields
            Select Case dirtyField.FieldName
                Case "DocNumber"
                    ' The license number comes from the DocNumber field, and a LicenseNumber field
                    ' is skipped.
                    cleanMarriageLicense.LicenseNumber = dirtyField.SingleValue

                Case "LicenseNumber"
                    Continue For

                Case "ApplicationDate"
                    Dim theDate As String = dirtyField.SingleValue
                    ' A value shorter than 6 characters counts as no date. A longer value goes
                    ' through GlobalMethods.FormatDateString and is kept only if IsDate accepts it
                    ' and its year is after 1800, so a parsed year of 1800 or earlier also gives
                    ' Nothing.
                    If theDate.Length >= 6 Then
                        theDate = GlobalMethods.FormatDateString(theDate)
                        If IsDate(theDate) AndAlso Year(CDate(theDate)) > 1800 Then
                            cleanMarriageLicense.ApplicationDate = CDate(theDate)
                        Else 'This is set because the value may not be set from a previous iteration of the foreach loop
                            cleanMarriageLicense.ApplicationDate = Nothing
                        End If
                    Else
                        cleanMarriageLicense.ApplicationDate = Nothing
                    End If

                Case "MarriageDate"
                    Dim theDate As String = dirtyField.SingleValue
                    ' The rules match ApplicationDate: a value under 6 characters, an unparsable
                    ' value or a year of 1800 or earlier gives Nothing.
                    If theDate.Length >= 6 Then
                        theDate = GlobalMethods.FormatDateString(theDate)
                        If IsDate(theDate) AndAlso Year(CDate(theDate)) > 1800 Then
                            cleanMarriageLicense.MarriageDate = CDate(theDate)
                        Else 'This is set because the value may not be set from a previous iteration of the foreach loop
                            cleanMarriageLicense.MarriageDate = Nothing
                        End If
                    Else
                        cleanMarriageLicense.MarriageDate = Nothing
                    End If

                Case "IssuedBy"
                    cleanMarriageLicense.IssuedBy = dirtyField.SingleValue

                Case "IssuedByCounty"
                    Continue For

                Case "IssuedByTitle"
                    cleanMarriageLicense.IssuedByTitle = dirtyField.SingleValue

                Case "CeremonyType"
                    cleanMarriageLicense.CeremonyType = dirtyField.SingleValue

                Case "ApplicantsRelated"
                    ' Only the exact lowercase text "true" sets the flag. "True", "TRUE", "yes" or
                    ' an empty value all give False.
                    If dirtyField.SingleValue = "true" Then
                        cleanMarriageLicense.AreApplicantsRelated = True
                    Else
                        cleanMarriageLicense.AreApplicantsRelated = False
                    End If

                Case "HowRelated"
                    cleanMarriageLicense.HowRelated = dirtyField.SingleValue

                Case "MaritalStatus"
                    Continue For

                Case "CeremonyCity"
                    cleanMarriageLicense.CeremonyCity = dirtyField.SingleValue

                Case "CeremonyCounty"
                    ' The ceremony county is stored as IssuedByCounty, and the IssuedByCounty
                    ' field itself is skipped.
                    cleanMarriageLicense.IssuedByCounty = dirtyField.SingleValue

                Case "CeremonyState"
                    Continue For

                Case "ReturnedDate"
                    Continue For

                Case "ReturnedBy"
                    Continue For

                Case "ReturnedByTitle"
                    Continue For

                Case "ResidenceAddress"
                    ' resAddress takes the whole value first and keeps it unless the city split
                    ' below finds a space, so a bare "62701" is left in the street as well as in
                    ' the zip.
                    resAddress = dirtyField.SingleValue

                    Dim tmpAdd As String = resAddress

                    ' Only a value whose last 4 characters are numeric gets a zip and state taken
                    ' off. Otherwise the whole value goes to the city and street split. A value
                    ' with no space, such as a bare "62701", is all zip.
                    If IsNumeric(Right(tmpAdd, 4)) Then
                        ' For example, "12 Oak St Springfield, IL 62701" ends in "2701", so the
                        ' zip is the text after the last space, "62701". Removing it and trimming
                        ' leaves "12 Oak St Springfield, IL". The last word, "IL", then becomes
                        ' the state and "12 Oak St Springfield," remains.
                        resZip = tmpAdd.Substring(tmpAdd.LastIndexOf(" ") + 1)
                        tmpAdd = Trim(tmpAdd.Substring(0, tmpAdd.Length - resZip.Length))
                        resZip = Trim(resZip)

                        If tmpAdd.Contains(" ") Then
                            resState = tmpAdd.Substring(tmpAdd.LastIndexOf(" ") + 1)
                            tmpAdd = Trim(tmpAdd.Substring(0, tmpAdd.LastIndexOf(" ")))
                        End If
                    End If

                    ' A trailing comma before the state, as in "Springfield,", is dropped so that
                    ' it does not end up in the city.
                    If tmpAdd.EndsWith(",") Then
                        tmpAdd = tmpAdd.Substring(0, tmpAdd.Length - 1)
                    End If

                    If tmpAdd.Contains(" ") Then
                        ' Only the last space-separated word becomes the city: "12 Oak St
                        ' Springfield" gives city "Springfield" and street "12 Oak St". The
                        ' substring keeps its leading space, so its length also removes that space
                        ' from the street before the trim.
                        resCity = tmpAdd.Substring(tmpAdd.LastIndexOf(" "), tmpAdd.Length - tmpAdd.LastIndexOf(" "))
                        tmpAdd = Trim(tmpAdd.Substring(0, tmpAdd.Length - resCity.Length))
                        resCity = Trim(resCity)
                        resAddress = tmpAdd
                    End If

                ' ConvertMarriageLicenses sends the residence in parts. An empty part leaves what
                ' a ResidenceAddress split gave.
                Case "ResidenceStreet"
                    If dirtyField.SingleValue <> "" Then resAddress = dirtyField.SingleValue
                Case "ResidenceCity"
                    If dirtyField.SingleValue <> "" Then resCity = dirtyField.SingleValue
                Case "ResidenceState"
                    If dirtyField.SingleValue <> "" Then resState = dirtyField.SingleValue
                Case "ResidenceZip"
                    If dirtyField.SingleValue <> "" Then resZip = dirtyField.SingleValue

                Case "IssueDate"
                    Continue For

                Case "MarriageLocation"
                    Continue For

                Case "RecordedDate"
                    Dim theDate As String = dirtyField.SingleValue
                    ' The date rules match ApplicationDate. The length test reads
                    ' dirtyField.SingleValue, which equals theDate at this point.
                    If dirtyField.SingleValue.Length >= 6 Then
                        theDate = GlobalMethods.FormatDateString(theDate)
                        If IsDate(theDate) AndAlso Year(CDate(theDate)) > 1800 Then
                            cleanMarriageLicense.RecordedDate = CDate(theDate)
                        Else 'This is set because the value may not be set from a previous iteration of the foreach loop
                            cleanMarriageLicense.RecordedDate = Nothing
                        End If
                    Else
                        cleanMarriageLicense.RecordedDate = Nothing
                    End If

                Case "RecordedBy"
                    Continue For

                Case "RecordedByTitle"
                    Continue For

            End Select
        Next

        ' With no ResidenceAddress field and no residence parts, all four are empty strings.
        cleanMarriageLicense.ResidenceStreet = resAddress
        ' These are assigned after the loop so that whichever residence source came last in the
        ' list decides each part.
        cleanMarriageLicense.ResidenceCity = resCity
        cleanMarriageLicense.ResidenceState = resState
        cleanMarriageLicense.ResidenceZip = resZip

        Return cleanMarriageLicense

    End Function

End Class
