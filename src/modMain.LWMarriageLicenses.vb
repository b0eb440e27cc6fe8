' Reads every line of a marriage CSV file through ODBC and rebuilds each one as a set of linked
' SQL Server rows. Each line yields an application document and an "ML" license document, each
' with an instrument, event logs and a link between them. It also yields one marriage license,
' bride and groom parties with their parents, and witness and proxy rows. Raw column text is
' gathered into DirtyFieldData lists and passed through MarriageLicenseTextCleaner and
' MarriagePartyTextCleaner before being mapped onto storage objects. Every child row needs its
' parent's identity, read back with IDENT_CURRENT right after the parent is stored, so the order
' of stores within a record matters.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain

Partial Module modMain
    ''' <summary>
    ''' Both connections must already be open. Fill opens a closed connection and then closes it
    ''' again, which would leave ExecuteReader without one, and the destination command runs scalar
    ''' queries directly. The reader keeps conSrc busy for the whole loop, so every write and lookup
    ''' goes through conDest. Only the license, bride and groom stores are wrapped in Try; an
    ''' exception from any other call leaves this Sub.
    ''' </summary>
    Public Sub ConvertLWMarriageLicenses(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmd0 As New OdbcCommand
        ' cmd is shared by every destination statement in the loop: identity reads, end-reason
        ' lookups and witness inserts. Whatever parameters it holds carry over to the next
        ' statement unless they are cleared.
        Dim cmd As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim drSrc As OdbcDataReader
        Dim dtSrc As New DataTable
        Dim intCount As Integer
        Dim strSQL As String
        Dim strSourceFilePath As String
        Dim intDeptID As Integer

        strSourceFilePath = frmMain.txtDataFile.Text
        cmd0.Connection = conSrc
        cmd.Connection = conDest
        intDeptID = GlobalMethods.GetDepartmentID(conDest, "MARRIAGE")

        ' Through ODBC the CSV file is queried as if it were a table, with every column of each
        ' line returned under its header name.
        strSQL = "SELECT * FROM [MARRIAGEP.csv]"
        cmd0.CommandText = strSQL
        da.SelectCommand = cmd0
        ' Fill loads the whole file once, only to get a row count. The same query then runs again
        ' as a forward-only reader, and that reader alone drives the conversion loop.
        da.Fill(dtSrc)
        intCount = dtSrc.Rows.Count
        drSrc = cmd0.ExecuteReader

        ' Each iteration turns one source line into one complete set of destination rows. VB keeps
        ' the value of a variable declared in a loop between iterations unless it is assigned
        ' again. That is why values without an initializer are reset explicitly before each read.
        Do While drSrc.Read

            '*** License itself
            Dim strDocNumber As String
            Dim strMarriageDate As String
            Dim strIssueDate As String
            Dim strRecordedDate As String
            Dim strBook As String
            Dim strMarriageType As String
            Dim strApplicantsRelated As String
            ' FieldsBefore collects the license-level raw values, each tagged with a field name
            ' and a ConvertedDataType, for the single cleaner call further down.
            Dim FieldsBefore As New List(Of DirtyFieldData)
            Dim blnRelatedDoc As Boolean = False

            '*** Party/Parties
            Dim lstMarriagePartyParents As List(Of MarriagePartyParent)
            Dim mpp As MarriagePartyParent

            '*** Doc/Inst
            Dim doc As Document
            Dim di As DocumentInstrument
            Dim intCurrentDocumentID As Integer
            Dim intCurrentInstID As Integer

            '*** Events
            Dim lstEvents As List(Of EventLog)
            Dim el As EventLog

            '*** License
            Dim lstLicenses As List(Of MarriageLicense)
            Dim l As MarriageLicense
            Dim intMasterLicenseID As Integer
            Dim intCurrentLicenseID As Integer

            '*** Relationships
            Dim RelatedDoc As RelatedDocument

            '*** Miscellaneous variables
            Dim s As String
            Dim intRaceID As Integer

            '*** Required fields
            Dim strMarrDate As String
            Dim strApplDateTime As String
            Dim strDTARecDateTime As String
            Dim strPageName As String

            '*** Collection variables
            Dim Fields As List(Of DirtyFieldData)
            Dim fd As DirtyFieldData

            '*** Assign some fields from DB
            Dim strMRECPNUM As String = "MRECPNUM"                  'Document number

            '*** Assign document numbers
            strDocNumber = ""
            If Not String.IsNullOrEmpty(strMRECPNUM) Then
                If Not IsDBNull(drSrc(strMRECPNUM)) Then
                    strDocNumber = Trim(drSrc(strMRECPNUM))
                End If
            End If
            ' Numbers are zero-padded to eight characters, so "1234" becomes "00001234"; longer
            ' values are left as they are. A missing number stays empty rather than becoming
            ' "00000000".
            If Not (String.IsNullOrEmpty(strDocNumber)) Then strDocNumber = strDocNumber.PadLeft(8, "0"c)

            '*** Field definitions
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "DocNumber"
            fd.SingleValue = strDocNumber
            FieldsBefore.Add(fd)

            '*** Capture books and pages outside of fielddata as they are handled differently
            strBook = ""
            strPageName = ""
            If Not IsDBNull(drSrc("MBOOK")) Then strBook = Trim(drSrc("MBOOK"))
            If Not IsDBNull(drSrc("MPAGE")) Then strPageName = Trim(drSrc("MPAGE"))
            ' Throughout the loop, strMarrDate holds the name of the column being read, whatever
            ' that column contains; here it selects the application date.
            strMarrDate = "MLICDTAPLD"
            strApplDateTime = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strApplDateTime = Trim(drSrc(strMarrDate))
                    ' A literal "0" stands for no date and becomes 1/1/1900 as a short date
                    ' string, whose format follows the current culture. Any other text goes to
                    ' FormatDateString, and a null column leaves the value empty. The result
                    ' becomes both the application document's RecDateTime and the license's
                    ' ApplicationDate.
                    If Not (strApplDateTime = "0") Then
                        strApplDateTime = GlobalMethods.FormatDateString(strApplDateTime)
                    Else
                        strApplDateTime = DateValue("1/1/1900").ToShortDateString
                    End If
                End If
            End If

            ' The recorded date follows the same steps with one addition: only a real date here
            ' sets blnRelatedDoc. That flag later decides whether the license points at the "ML"
            ' document through RecordedDocID. A null or "0" column leaves the flag False.
            strDTARecDateTime = ""
            strMarrDate = "MOFCDTRECD"
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strDTARecDateTime = Trim(drSrc(strMarrDate))
                    If Not (strDTARecDateTime = "0") Then
                        strDTARecDateTime = GlobalMethods.FormatDateString(strDTARecDateTime)
                        blnRelatedDoc = True
                    Else
                        strDTARecDateTime = DateValue("1/1/1900").ToShortDateString
                    End If
                End If
            End If

            ' The application document is stored first, under the padded number and the
            ' application date. The department is looked up again for every record.
            doc = New Document
            doc.DocNum = strDocNumber
            doc.RecDateTime = strApplDateTime
            doc.DeptID = GlobalMethods.GetDepartmentID(conDest, "MARRIAGE")
            DataController.Documents.StoreDocument(doc)

            '*** Get manufactured documents' ids
            intCurrentDocumentID = 0
            ' IDENT_CURRENT returns the last identity issued for the Documents table in any
            ' session. It names the document just stored only while nothing else inserts into
            ' Documents between the store and this read. A NULL result concatenates to an empty
            ' string, and Val turns that into 0, which later suppresses the related-document row.
            strSQL = "SELECT IDENT_CURRENT('Documents')"
            cmd.CommandText = strSQL
            intCurrentDocumentID = Val(cmd.ExecuteScalar & "")

            '*** DTA Branch does not have its own column here - only four parameters for branches considered so far
            intCurrentInstID = GlobalMethods.GetInstID(conDest, "MARRIAGE APPLICATION")
            ' The application document gets the "MARRIAGE APPLICATION" instrument plus the book
            ' and page read above, tied to the identity just read.
            di = New DocumentInstrument
            di.DocumentId = intCurrentDocumentID
            di.InstrumentId = intCurrentInstID
            di.Book = strBook
            di.Page = strPageName
            DataController.DocumentInstruments.StoreDocumentInstrument(di)

            '*** Do the events
            lstEvents = New List(Of EventLog)
            el = New EventLog
            el.Title = "Converted"
            el.Details = "Document " & strDocNumber & " was converted into Document Pro."
            el.ItemType = ItemType.Documents
            el.EventDateTime = Now.ToLongTimeString & " " & Now.ToShortDateString
            el.UserID = 1
            el.ItemID = intCurrentDocumentID
            el.WorkStation = GlobalMethods.GetMachineName()
            lstEvents.Add(el)

            el = New EventLog
            el.Title = "Created"
            el.Details = "Document " & strDocNumber & " created."
            el.ItemType = ItemType.Documents
            el.EventDateTime = Now
            el.ItemID = intCurrentDocumentID
            el.UserID = 1
            el.WorkStation = GlobalMethods.GetMachineName()
            lstEvents.Add(el)
            ' Both events go in one call, after the document and its instrument, so their ItemID
            ' already holds the new document's ID.
            DataController.EventLogProvider.StoreEventLogs(lstEvents)

            '*** Do the conversions - license and application
            doc = New Document
            doc.DocNum = strDocNumber & "ML"
            doc.RecDateTime = strDTARecDateTime
            doc.DeptID = GlobalMethods.GetDepartmentID(conDest, "MARRIAGE")
            DataController.Documents.StoreDocument(doc)

            '*** Get manufactured documents' ids
            intMasterLicenseID = 0
            ' This identity read must come straight after the "ML" document is stored. Any
            ' Documents insert in between would make intMasterLicenseID name that later row
            ' instead.
            strSQL = "SELECT IDENT_CURRENT('Documents')"
            cmd.CommandText = strSQL
            intMasterLicenseID = Val(cmd.ExecuteScalar & "")
            ' The license document gets the "MARRIAGE LICENSE" instrument with the same book and
            ' page as the application document.
            intCurrentInstID = GlobalMethods.GetInstID(conDest, "MARRIAGE LICENSE")
            di = New DocumentInstrument
            di.DocumentId = intMasterLicenseID
            di.InstrumentId = intCurrentInstID
            di.Book = strBook
            di.Page = strPageName
            DataController.DocumentInstruments.StoreDocumentInstrument(di)

            '*** Do the events
            lstEvents = New List(Of EventLog)
            el = New EventLog
            el.Title = "Converted"
            el.Details = "Document " & strDocNumber & "ML was converted into Document Pro."
            el.ItemType = ItemType.Documents
            el.EventDateTime = Now.ToLongTimeString & " " & Now.ToShortDateString
            el.UserID = 1
            el.ItemID = intMasterLicenseID
            el.WorkStation = GlobalMethods.GetMachineName()
            lstEvents.Add(el)

            el = New EventLog
            el.Title = "Created"
            el.Details = "Document " & strDocNumber & "ML created."
            el.ItemType = ItemType.Documents
            el.EventDateTime = Now
            el.ItemID = intMasterLicenseID
            el.UserID = 1
            el.WorkStation = GlobalMethods.GetMachineName()
            lstEvents.Add(el)
            DataController.EventLogProvider.StoreEventLogs(lstEvents)

            ' The license document is recorded as related to the application document, with the
            ' license as DocID. If either identity read returned 0, no link is written.
            If intMasterLicenseID > 0 AndAlso intCurrentDocumentID > 0 Then
                RelatedDoc = New RelatedDocument
                RelatedDoc.DocID = intMasterLicenseID
                RelatedDoc.RelatedDocID = intCurrentDocumentID
                DataController.relatedDocs.StoreRelatedDoc(RelatedDoc)
            End If

            '*** License from here down (first the license (program))
            strMarrDate = "MCRMNYDATE"
            strMarriageDate = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageDate = Trim(drSrc(strMarrDate))
                End If
            End If

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Date
            fd.FieldName = "MarriageDate"
            fd.SingleValue = strMarriageDate
            FieldsBefore.Add(fd)

            '*** This WY conversion has no Issue Dates as it had no receipts
            strMarrDate = ""
            strIssueDate = ""
            ' With a blank column name the guard fails, so IssueDate reaches the cleaner as an
            ' empty date field. The license's own IssueDate is set to 1/1/1900 below regardless.
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strIssueDate = Trim(drSrc(strMarrDate))
                End If
            End If

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Date
            fd.FieldName = "IssueDate"
            fd.SingleValue = strIssueDate
            FieldsBefore.Add(fd)

            ' MDATERECRD feeds the cleaner's RecordedDate. It is a different column from
            ' MOFCDTRECD, which dates the "ML" document and sets blnRelatedDoc.
            strMarrDate = "MDATERECRD"
            strRecordedDate = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strRecordedDate = Trim(drSrc(strMarrDate))
                End If
            End If

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Date
            fd.FieldName = "RecordedDate"
            fd.SingleValue = strRecordedDate
            FieldsBefore.Add(fd)

            '*** This definitely did not appear in the demo database, either the tables or the records themselves
            Dim strCeremonyType As String
            strMarrDate = "MCRMNYTYPE"
            strCeremonyType = ""
            ' The untrimmed value is compared exactly, so only "C", "R" and "S" map to Civil,
            ' Religious and Self; any other code, or a padded one, leaves the type empty. This
            ' column name is not guarded, so the source must contain MCRMNYTYPE or the read
            ' throws.
            If Not IsDBNull(drSrc(strMarrDate)) Then
                If drSrc(strMarrDate) = "C" Then
                    strCeremonyType = "Civil"
                ElseIf drSrc(strMarrDate) = "R" Then
                    strCeremonyType = "Religious"
                ElseIf drSrc(strMarrDate) = "S" Then
                    strCeremonyType = "Self"
                Else
                End If
            End If

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "CeremonyType"
            fd.SingleValue = strCeremonyType
            FieldsBefore.Add(fd)

            '*** This data is not in the data already converted
            strMarrDate = ""        'MAPLNRLTDFLG
            strApplicantsRelated = ""
            ' With the column name blank, ApplicantsRelated and HowRelated always reach the
            ' cleaner empty. If a name were filled in, only the exact text "true" would set the
            ' flag.
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    If drSrc(strMarrDate) = "true" Then
                        strApplicantsRelated = "true"
                    End If
                End If
            End If

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "ApplicantsRelated"
            fd.SingleValue = strApplicantsRelated
            FieldsBefore.Add(fd)

            Dim strHowRelated As String = String.Empty
            strMarrDate = ""                 'MAPLNREL
            strHowRelated = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strHowRelated = Trim(drSrc(strMarrDate))
                End If
            End If

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "HowRelated"
            fd.SingleValue = strHowRelated
            FieldsBefore.Add(fd)

            '*** Obviously, this is going to be when a license was issued
            strMarrDate = "MCRMNYCNTY"
            ' The raw ceremony county has its own variable because it is written to the license
            ' directly, not taken from the cleaner's result.
            Dim strCeremonyCounty As String = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strCeremonyCounty = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "CeremonyCounty"
            fd.SingleValue = strCeremonyCounty
            FieldsBefore.Add(fd)

            ' MCRMNYCTY is read into strMarriageType and sent as CeremonyCity. That variable is
            ' reused for many unrelated columns and holds only the latest one.
            strMarrDate = "MCRMNYCTY"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "CeremonyCity"
            fd.SingleValue = strMarriageType
            FieldsBefore.Add(fd)

            '*** Again, not used in this conversion
            Dim strResidenceAddress As String = String.Empty
            ' The residence fields, like IssuedByTitle below, have blank column names, so each
            ' reaches the cleaner as an empty string.
            strMarrDate = ""           'MSPPRADDRS
            strResidenceAddress = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strResidenceAddress = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "ResidenceAddress"
            fd.SingleValue = strResidenceAddress
            FieldsBefore.Add(fd)

            Dim strMarriageType2b As String = String.Empty
            strMarrDate = ""               'MSPPRCTY
            strMarriageType2b = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType2b = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "ResidenceCity"
            fd.SingleValue = strMarriageType2b
            FieldsBefore.Add(fd)

            Dim strResidenceState As String = String.Empty
            strMarrDate = ""               'MSPPRST
            strResidenceState = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strResidenceState = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "ResidenceState"
            fd.SingleValue = strResidenceState
            FieldsBefore.Add(fd)

            Dim strResidenceZip As String = String.Empty
            strMarrDate = ""           'MSPPRZIP
            strResidenceZip = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strResidenceZip = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "ResidenceZip"
            fd.SingleValue = strResidenceZip
            FieldsBefore.Add(fd)

            Dim strIssuedBy As String = String.Empty
            strMarrDate = ""           'None exists for this field
            strIssuedBy = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strIssuedBy = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "IssuedByTitle"
            fd.SingleValue = strIssuedBy
            FieldsBefore.Add(fd)

            '*** Use license cleaner here
            GlobalMethods.UpdateStatus("Converting marriage license " & strDocNumber, False)
            ' All license-level raw fields go to the cleaner in one call. The license below takes
            ' most values from the result c. The exceptions are the application date and ceremony
            ' county, which use the raw text, and the residence state, which is the cleaned text
            ' turned into a state ID.
            Dim c As CleanedUpMarriageLicense = MarriageLicenseTextCleaner.Clean(FieldsBefore)

            lstLicenses = New List(Of MarriageLicense)
            l = New MarriageLicense
            ' The license hangs off the application document, not the "ML" document. The "ML"
            ' document is reachable only through RecordedDocID, and only when the recorded date
            ' was real. For example, MOFCDTRECD "0" gives RecordedDocID 0 even though the "ML"
            ' document exists.
            l.DocID = intCurrentDocumentID
            ' Receipt, issuer, issue date and ceremony state are set to the fixed values 0, 0,
            ' 1/1/1900 and 0 for every record.
            l.ReceiptID = 0
            l.LicenseNumber = c.LicenseNumber
            l.IssuedBy = 0
            l.IssueDate = DateValue("1/1/1900")
            l.ApplicationDate = strApplDateTime
            ' IssuedByCounty is the same fixed text on every license.
            l.IssuedByCounty = "DORVEVO"
            l.CeremonyCounty = strCeremonyCounty
            l.CeremonyType = c.CeremonyType
            l.RecordedDocID = If(blnRelatedDoc, intMasterLicenseID, 0)
            l.AreApplicantsRelated = c.AreApplicantsRelated
            l.HowRelated = c.HowRelated
            l.IssuedByTitle = c.IssuedByTitle
            l.MarriageLocation = c.MarriageLocation
            l.CeremonyCity = c.CeremonyCity
            l.CeremonyState = 0
            l.RecordeByTitle = c.RecordedByTitle
            l.MarriageDate = c.MarriageDate
            l.ResidenceStreet = c.ResidenceStreet
            l.ResidenceCity = c.ResidenceCity
            ' The residence state is stored as an ID from GetStateID on the destination
            ' connection, looked up from the cleaned text.
            l.ResidenceState = GlobalMethods.GetStateID(conDest, c.ResidenceState)
            l.ResidenceZip = c.ResidenceZip
            l.RecordedDate = c.RecordedDate
            lstLicenses.Add(l)
            ' A license that cannot be stored is logged and the rest of the record (parties,
            ' parents, witnesses, proxy) skipped, as all of it hangs on the license's ID.
            Try
                DataController.MarriageLicense.StoreLicenses(lstLicenses)
            Catch ex As Exception
                GlobalMethods.WriteConversionLog(intCurrentDocumentID, strDocNumber, "", "", ex.Message, "", "Exception occurred writing marriage license record", "Marriage Licenses", "Conversion")
                Continue Do
            End Try

            '*** Find out ID of license just entered
            strSQL = "SELECT IDENT_CURRENT('MarriageLicenses')"
            cmd.CommandText = strSQL
            intCurrentLicenseID = Val(cmd.ExecuteScalar & "")

            ' A fresh field list is built for the bride. Its last entry is Type 2, while the
            ' groom's list carries Type 1.
            Fields = New List(Of DirtyFieldData)
            strMarrDate = "MBRCNTY"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "ResidenceCounty"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            '*** Bride's street address
            Dim strFullAddress As String = ""
            Dim strAddress1 As String
            Dim strAddress2 As String
            Dim strAddress3 As String
            Dim strAddress4 As String
            Dim strAddress5 As String
            ' Each non-null address piece is trimmed and followed by one space, and the unit
            ' number gains a leading "#" if it lacks one. With "123", "4", "N", a null route
            ' number and "MAIN ST", the street becomes "123 #4 N MAIN ST". A blank but non-null
            ' unit still gives "# ".
            strMarrDate = "MBRADDRS"
            strAddress1 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress1 = Trim(drSrc(strMarrDate)) & " "
                End If
            End If
            strMarrDate = "MBRUNTNUM"
            strAddress2 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress2 = Trim(drSrc(strMarrDate)) & " "
                    If Not (strAddress2.StartsWith("#")) Then strAddress2 = "#" & strAddress2
                End If
            End If
            strMarrDate = "MBRSTDIR"
            strAddress3 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress3 = Trim(drSrc(strMarrDate)) & " "
                End If
            End If
            strMarrDate = "MBRRDNUM"
            strAddress4 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress4 = Trim(drSrc(strMarrDate)) & " "
                End If
            End If
            strMarrDate = "MBRSTRNAME"
            strAddress5 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress5 = Trim(drSrc(strMarrDate))
                End If
            End If
            ' The joined text becomes the raw Street field. If the street name is null, the
            ' trailing space left by the earlier pieces goes to the cleaner as is.
            strFullAddress = strAddress1 & strAddress2 & strAddress3 & strAddress4 & strAddress5
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "Street"
            fd.SingleValue = strFullAddress
            Fields.Add(fd)

            strMarrDate = "MBRCTY"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "City"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            strMarrDate = "MBRST"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "State"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            ' No zip column is read for the bride, so Zip reaches the cleaner empty.
            Dim strZip As String = String.Empty
            strMarrDate = ""
            strZip = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strZip = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "Zip"
            fd.SingleValue = strZip
            Fields.Add(fd)

            Dim strPOB As String = String.Empty
            strMarrDate = ""
            strPOB = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strPOB = Trim(drSrc(strMarrDate))
                End If
            End If

            ' MBRBRTHPLC feeds POB, which is turned into a state ID after cleaning.
            strMarrDate = "MBRBRTHPLC"
            strMarriageType2b = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType2b = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "POB"
            fd.SingleValue = strMarriageType2b
            Fields.Add(fd)

            Dim strDOB As String = String.Empty
            ' The date of birth is passed as raw trimmed text tagged Date; any parsing is left to
            ' the cleaner.
            strMarrDate = "MBRDTBRTH"
            strDOB = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strDOB = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Date
            fd.FieldName = "DOB"
            fd.SingleValue = strDOB
            Fields.Add(fd)

            ' Race goes through the cleaner as text and is turned into an ID with GetRaceID once
            ' the cleaned result is back.
            strMarrDate = "MBRRACE"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "Race"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            strMarrDate = "MBRSSN"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "SSN"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            Dim strPreviousMarriageLocation As String = String.Empty
            Dim strBridesGroomsProof As String = String.Empty
            Dim intBridesGroomsProofID As Integer = 0
            ' Val reads leading digits and stops at the first other character, so "2" and "2ND"
            ' both give 2. Text with no leading digits gives 0, and a null column also leaves 0.
            strMarrDate = "MBRMRNUM"
            Dim intMarriageCount As Integer = 0
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    intMarriageCount = Val(drSrc(strMarrDate) & "")
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Numeric
            fd.FieldName = "MarriageCount"
            fd.SingleValue = intMarriageCount
            Fields.Add(fd)

            ' The end date is passed as plain string text, not tagged Date as the birth date is.
            strMarrDate = "MBRMRDTEND"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "DateEnded"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            Dim intEndReasonID As Integer = 0
            s = "MBRMREND"
            strMarriageType = ""
            intEndReasonID = 0
            If Not String.IsNullOrEmpty(s) Then
                If Not IsDBNull(drSrc(s)) Then
                    strMarriageType = Trim(drSrc(s))
                End If
            End If
            ' The end reason is looked up by substring. The text is wrapped in "%" for LIKE, so
            ' "DIV" matches any reason containing it, and ExecuteScalar returns the ReasonID of
            ' the first row. No match returns nothing, which Val turns into 0. An empty text skips
            ' the query and keeps 0.
            If Not String.IsNullOrEmpty(strMarriageType) Then
                strSQL = "SELECT ReasonID FROM MarriageEndReasons WHERE Reason LIKE '%' + @Reason + '%'"
                cmd.CommandText = strSQL
                ' Parameters are cleared before adding and again after running, so the shared
                ' command goes on to the next statement with none left over.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Reason", strMarriageType)
                intEndReasonID = Val(cmd.ExecuteScalar & "")
                cmd.Parameters.Clear()
            End If
            ' The raw text still reaches the cleaner as EndReason, but the party's EndReasonID
            ' comes from the lookup above, not from the cleaner's result.
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "EndReason"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            Dim intEducation As Integer = 0
            ' Both education columns are read by fixed name without the blank-name guard, so the
            ' source must contain them. Null or non-numeric values give 0.
            If Not IsDBNull(drSrc("MBREDUCELM")) Then intEducation = Val(drSrc("MBREDUCELM") & "")
            Dim intCollege As Integer = 0
            If Not IsDBNull(drSrc("MBREDUCCLG")) Then intCollege = Val(drSrc("MBREDUCCLG") & "")
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Numeric
            fd.FieldName = "Education"
            fd.SingleValue = intEducation
            Fields.Add(fd)
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Numeric
            fd.FieldName = "College"
            fd.SingleValue = intCollege
            Fields.Add(fd)

            ' MBRNAME is kept whole in strBridesFullName because it also becomes the PartyName on
            ' both documents, apart from the name parts the cleaner returns.
            strMarrDate = "MBRNAME"
            Dim strBridesFullName As String = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strBridesFullName = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "FullName"
            fd.SingleValue = strBridesFullName
            Fields.Add(fd)

            strMarrDate = "MBRMDNAME"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "BirthName"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Numeric
            fd.FieldName = "Type"
            fd.SingleValue = 2
            Fields.Add(fd)

            Dim lstMarriageParties As New List(Of MarriageParty)
            Dim CleanedBrideData As CleanedUpMarriageParty
            ' The cleaner turns the bride's raw fields into the typed values mapped onto the party
            ' below. The race text it returns is converted to an ID on the destination connection.
            CleanedBrideData = MarriagePartyTextCleaner.Clean(Fields)
            intRaceID = GlobalMethods.GetRaceID(conDest, CleanedBrideData.Race)

            Dim mp As New MarriageParty
            ' The party is tied to the license just stored, which is why intCurrentLicenseID has
            ' to be read before this point.
            mp.LicenseID = intCurrentLicenseID
            mp.Type = CleanedBrideData.PartyType
            mp.LastName = CleanedBrideData.LastName
            mp.FirstName = CleanedBrideData.FirstName
            mp.MiddleName = CleanedBrideData.MiddleName
            mp.Suffix = CleanedBrideData.Suffix
            mp.MarrigeCount = CleanedBrideData.MarriageCount
            mp.CourtType = CleanedBrideData.CourtType
            mp.College = CleanedBrideData.College
            mp.ProofTypeID = intBridesGroomsProofID
            mp.Education = CleanedBrideData.Education
            mp.ApproximateEndDate = CleanedBrideData.ApproxEndDate
            mp.ResidenceCounty = CleanedBrideData.County
            mp.BirthPlace = CleanedBrideData.BirthPlace
            mp.DOB = CleanedBrideData.DOB
            ' POB and State are looked up as state IDs only when the cleaner returned text;
            ' Nothing stores 0 without a lookup.
            mp.POB = If(CleanedBrideData.POB Is Nothing, 0, GlobalMethods.GetStateID(conDest, CleanedBrideData.POB))
            mp.RaceID = intRaceID
            mp.DateEnded = CleanedBrideData.DateEnded
            mp.EndReasonID = intEndReasonID
            ' For the bride, MaidenName and BirthName both carry the cleaned birth name taken from
            ' MBRMDNAME.
            mp.MaidenName = CleanedBrideData.BirthName
            ' Marital status, proof and the parent fields on the party row are left empty or 0
            ' here. Parent details are written to their own table further down.
            mp.MaritalStatus = String.Empty
            mp.ProofDescription = strBridesGroomsProof
            mp.MaritalStatusID = 0
            mp.SSN = CleanedBrideData.SSN
            mp.PreviousMarriageLocation = CleanedBrideData.PreviousMarriageLocation
            mp.FatherBirthLocation = String.Empty
            mp.FatherName = String.Empty
            mp.FatherPOB = 0
            mp.MotherBirthLocation = String.Empty
            mp.MotherName = String.Empty
            mp.MotherPOB = 0
            mp.Street = CleanedBrideData.Street
            mp.City = CleanedBrideData.City
            mp.State = If(CleanedBrideData.State Is Nothing, 0, GlobalMethods.GetStateID(conDest, CleanedBrideData.State))
            mp.Zip = CleanedBrideData.Zip
            mp.AltCity = String.Empty
            mp.AltCounty = String.Empty
            mp.BirthName = CleanedBrideData.BirthName
            mp.AltFirstName = CleanedBrideData.AltFirstName
            mp.AltMiddleName = CleanedBrideData.AltMiddleName
            mp.AltLastName = CleanedBrideData.AltLastName
            mp.FelonyLocation = CleanedBrideData.FelonlyLocation
            mp.HasFelonyConviction = CleanedBrideData.HasFelonyConviction
            lstMarriageParties.Add(mp)
            ' If the bride cannot be stored, the two documents, their events and the license stay
            ' in place for this record.
            Try
                DataController.MarriageParty.StoreMarriageParties(lstMarriageParties)
            Catch ex As Exception
                Dim strNotesPage As String = String.Empty
                Dim strNotesBook As String = String.Empty
                Dim strNotesDocNum As String = String.Empty
                Dim strNotesValue As String = String.Empty
                Dim strNotes As String = "Exception occurred writing bride record"
                Dim strLocation As String = "Marriage Licenses"
                Dim strEventTitle As String = String.Empty
                ' Logged, and the rest of the record skipped: the parents hang on this party's ID.
                GlobalMethods.WriteConversionLog(intCurrentDocumentID, strDocNumber, "", "", ex.Message, "", strNotes, strLocation, "Conversion")
                Continue Do
            End Try

            '*** Find the bride's party id
            Dim intBridesMarriagePartyID As Integer
            ' The bride's party ID is the last identity issued for MarriageParties. It links her
            ' parents below, so no other party insert may come between her store and this read.
            strSQL = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmd.CommandText = strSQL
            intBridesMarriagePartyID = Val(cmd.ExecuteScalar & "")

            ' Name-only Party rows list the bride on the application document and, when its ID is
            ' known, on the license document, each with party type 2 and sort order 1.
            Dim prt As New Party
            prt.DocumentID = intCurrentDocumentID
            prt.PartyName = strBridesFullName
            prt.PartyType = 2
            prt.SortOrder = 1
            DataController.Parties.StoreParty(prt)

            If intMasterLicenseID > 0 Then
                prt = New Party
                prt.DocumentID = intMasterLicenseID
                prt.PartyName = strBridesFullName
                prt.PartyType = 2
                prt.SortOrder = 1
                DataController.Parties.StoreParty(prt)
            End If

            Dim strFullNameOne As String = ""
            Dim strFirstNamesTwo As String = String.Empty
            Dim strMiddleNamesTwo As String = String.Empty
            Dim strLastNamesTwo As String = String.Empty
            Dim strParentBirthPlace As String = ""
            Dim strPreviousMarriageLocations As String = ""
            Dim intStateIDOne As Integer = 0
            Dim intStateIDTwo As Integer = 0

            ' The father's name, title and birthplace come from fixed columns. The title is kept
            ' with a leading space so it can be appended to the full name, and a birthplace
            ' becomes a state ID straight away.
            Dim strParentsFirstNames As String = String.Empty
            If Not IsDBNull(drSrc("MBRFNAME")) Then strParentsFirstNames = Trim(drSrc("MBRFNAME"))
            Dim strBridesNameSuffixOne As String = String.Empty
            If Not IsDBNull(drSrc("MBRFTITLE")) Then strBridesNameSuffixOne = " " & Trim(drSrc("MBRFTITLE"))
            If Not IsDBNull(drSrc("MBRFBTHPLC")) Then
                strParentBirthPlace = Trim(drSrc("MBRFBTHPLC"))
                intStateIDOne = GlobalMethods.GetStateID(conDest, strParentBirthPlace)
            End If

            ' A comma means the last name comes first. "DOE, JOHN A" with title "JR" gives
            ' FullName "DOE, JOHN A JR", last "DOE", first "JOHN" and middle "A"; everything after
            ' the first word is the middle name. Without a comma only FullName is set. The title
            ' is appended only when a name exists.
            If Not String.IsNullOrEmpty(strParentsFirstNames) Then
                strFullNameOne = strParentsFirstNames

                If strParentsFirstNames.Contains(",") Then
                    Dim strFirstNames As String = String.Empty
                    Dim strLastNames As String = String.Empty
                    Dim strMiddleNames As String = String.Empty

                    strLastNames = strParentsFirstNames.Substring(0, strParentsFirstNames.IndexOf(","))
                    strParentsFirstNames = Trim(Right(strParentsFirstNames, strParentsFirstNames.Length - (strParentsFirstNames.IndexOf(",") + 1)))
                    If strParentsFirstNames.Contains(" ") Then
                        strFirstNames = strParentsFirstNames.Substring(0, strParentsFirstNames.IndexOf(" "))
                        strMiddleNames = Trim(Right(strParentsFirstNames, strParentsFirstNames.Length - strParentsFirstNames.IndexOf(" ")))
                    Else
                        strFirstNames = strParentsFirstNames
                        strMiddleNames = String.Empty
                    End If

                    strFirstNamesTwo = strFirstNames
                    strMiddleNamesTwo = strMiddleNames
                    strLastNamesTwo = strLastNames
                End If

                strFullNameOne = strFullNameOne & strBridesNameSuffixOne
            End If

            '*** Store bride's father
            lstMarriagePartyParents = New List(Of MarriagePartyParent)
            ' The father row holds only name parts and a birthplace state; city, location and
            ' state stay empty or 0. It is stored together with the mother's row below.
            mpp = New MarriagePartyParent
            mpp.PartyID = intBridesMarriagePartyID
            mpp.FullName = strFullNameOne
            mpp.FirstName = strFirstNamesTwo
            mpp.MiddleName = strMiddleNamesTwo
            mpp.LastName = strLastNamesTwo
            mpp.City = String.Empty
            mpp.Location = String.Empty
            mpp.State = 0
            mpp.POB = intStateIDOne
            mpp.Type = ParentType.Father
            lstMarriagePartyParents.Add(mpp)

            '*** Buil brides's mother
            Dim strFullNameTwo As String = ""
            Dim strFirstNamesOne As String = ""
            Dim strMiddleNamesOne As String = ""
            Dim strMaidenNamesOne As String = ""
            strParentBirthPlace = ""
            strPreviousMarriageLocations = ""

            ' Resetting the state ID matters: otherwise a mother with a null birthplace would
            ' inherit the father's state. The name variables are cleared for the same reason.
            intStateIDOne = 0
            intStateIDTwo = 0
            strParentsFirstNames = String.Empty
            If Not IsDBNull(drSrc("MBRMMDNAME")) Then strParentsFirstNames = Trim(drSrc("MBRMMDNAME"))
            If Not IsDBNull(drSrc("MBRMBTHPLC")) Then
                strParentBirthPlace = Trim(drSrc("MBRMBTHPLC"))
                intStateIDOne = GlobalMethods.GetStateID(conDest, strParentBirthPlace)
            End If

            ' The mother's name is split the same way, except that the part before the comma
            ' becomes her maiden name and no title is appended. "SMITH, MARY ANN" gives maiden
            ' "SMITH", first "MARY" and middle "ANN", with LastName left empty.
            If Not String.IsNullOrEmpty(strParentsFirstNames) Then
                strFullNameTwo = strParentsFirstNames

                If strParentsFirstNames.Contains(",") Then
                    Dim strFirstNames As String = String.Empty
                    Dim strLastNames As String = String.Empty
                    Dim strMiddleNames As String = String.Empty

                    strLastNames = strParentsFirstNames.Substring(0, strParentsFirstNames.IndexOf(","))
                    strParentsFirstNames = Trim(Right(strParentsFirstNames, strParentsFirstNames.Length - (strParentsFirstNames.IndexOf(",") + 1)))
                    If strParentsFirstNames.Contains(" ") Then
                        strFirstNames = strParentsFirstNames.Substring(0, strParentsFirstNames.IndexOf(" "))
                        strMiddleNames = Trim(Right(strParentsFirstNames, strParentsFirstNames.Length - strParentsFirstNames.IndexOf(" ")))
                    Else
                        strFirstNames = strParentsFirstNames
                        strMiddleNames = String.Empty
                    End If

                    strFirstNamesOne = strFirstNames
                    strMiddleNamesOne = strMiddleNames
                    strMaidenNamesOne = strLastNames
                End If
            End If

            '*** Store bride's mother
            mpp = New MarriagePartyParent
            mpp.PartyID = intBridesMarriagePartyID
            mpp.FullName = strFullNameTwo
            mpp.FirstName = strFirstNamesOne
            mpp.MiddleName = strMiddleNamesOne
            mpp.LastName = String.Empty
            mpp.MaidenName = strMaidenNamesOne
            mpp.City = String.Empty
            mpp.State = 0
            mpp.POB = intStateIDOne
            mpp.Type = ParentType.Mother
            lstMarriagePartyParents.Add(mpp)
            ' Both parents go in one call, father first. This call is not inside a Try, so a
            ' failure here ends the whole conversion rather than skipping just this record.
            DataController.MarriagePartyParent.StoreMarriagePartyParents(lstMarriagePartyParents)

            '*** GROOM BEGINS 
            Fields = New List(Of DirtyFieldData)
            strMarrDate = "MGRCNTY"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "ResidenceCounty"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            Dim strGroomAddress As String = String.Empty
            strMarrDate = "MGRADDRS"
            strAddress1 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress1 = Trim(drSrc(strMarrDate)) & " "
                End If
            End If

            strMarrDate = "MGRUNTNUM"
            strAddress2 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress2 = Trim(drSrc(strMarrDate)) & " "
                    If Not (strAddress2.StartsWith("#")) Then strAddress2 = "#" & strAddress2
                End If
            End If

            strMarrDate = "MGRSTDIR"
            strAddress3 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress3 = Trim(drSrc(strMarrDate)) & " "
                End If
            End If

            strMarrDate = "MGRRDNUM"
            strAddress4 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress4 = Trim(drSrc(strMarrDate)) & " "
                End If
            End If

            strMarrDate = "MGRSTRNAME"
            strAddress5 = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strAddress5 = Trim(drSrc(strMarrDate))
                End If
            End If

            ' The street is built exactly as the bride's: trimmed pieces joined by single spaces,
            ' with "#" before the unit number.
            strGroomAddress = strAddress1 & strAddress2 & strAddress3 & strAddress4 & strAddress5
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "Street"
            fd.SingleValue = strGroomAddress
            Fields.Add(fd)

            strMarrDate = "MGRCTY"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "City"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            strMarrDate = "MGRST"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "State"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            Dim strGroomZip As String = String.Empty
            ' As for the bride, no zip column is read, so Zip reaches the cleaner empty.
            strMarrDate = ""      'MSPPRZIP
            strGroomZip = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strGroomZip = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "Zip"
            fd.SingleValue = strGroomZip
            Fields.Add(fd)

            Dim strGroomPOB As String = String.Empty
            strMarrDate = ""         'MBRPOBPLC
            strGroomPOB = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strGroomPOB = Trim(drSrc(strMarrDate))
                End If
            End If

            strMarrDate = "MGRBRTHPLC"
            strMarriageType2b = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType2b = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "POB"
            fd.SingleValue = strMarriageType2b
            Fields.Add(fd)

            strMarrDate = "MGRDTBRTH"
            Dim strGroomDOB As String = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strGroomDOB = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Date
            fd.FieldName = "DOB"
            fd.SingleValue = strGroomDOB
            Fields.Add(fd)

            strMarrDate = "MGRRACE"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "Race"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            strMarrDate = "MGRSSN"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "SSN"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            Dim strPreviousMarriageLocation2 As String = String.Empty
            Dim strBridesGroomsProof2 As String = String.Empty
            Dim intBridesGroomsProofID2 As Integer = 0
            ' Val again keeps only the leading number, so a null or non-numeric count gives 0.
            strMarrDate = "MGRMRNUM"
            Dim intMarriageCount2 As Integer = 0
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    intMarriageCount2 = Val(drSrc(strMarrDate) & "")
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Numeric
            fd.FieldName = "MarriageCount"
            fd.SingleValue = intMarriageCount2
            Fields.Add(fd)

            strMarrDate = "MGRMRDTEND"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If

            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "DateEnded"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            Dim intEndReasonID2 As Integer = 0
            s = "MGRMREND"
            strMarriageType = ""
            intEndReasonID2 = 0
            If Not String.IsNullOrEmpty(s) Then
                If Not IsDBNull(drSrc(s)) Then
                    strMarriageType = Trim(drSrc(s))
                End If
            End If

            ' The groom's end reason uses the same substring lookup and parameter clearing as the
            ' bride's. It keeps its own ID variable so the bride's value cannot leak into his row.
            If Not String.IsNullOrEmpty(strMarriageType) Then
                strSQL = "SELECT ReasonID FROM MarriageEndReasons WHERE Reason LIKE '%' + @Reason + '%'"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Reason", strMarriageType)
                intEndReasonID2 = Val(cmd.ExecuteScalar & "")
                cmd.Parameters.Clear()
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "EndReason"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            Dim intEducation2 As Integer = 0
            If Not IsDBNull(drSrc("MGREDUCELM")) Then intEducation2 = Val(drSrc("MGREDUCELM") & "")
            Dim intCollege2 As Integer = 0
            If Not IsDBNull(drSrc("MGREDUCCLG")) Then intCollege2 = Val(drSrc("MGREDUCCLG") & "")
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Numeric
            fd.FieldName = "Education"
            fd.SingleValue = intEducation2
            Fields.Add(fd)
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Numeric
            fd.FieldName = "College"
            fd.SingleValue = intCollege2
            Fields.Add(fd)

            strMarrDate = "MGRNAME"
            Dim strGroomsFullName As String = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strGroomsFullName = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "FullName"
            fd.SingleValue = strGroomsFullName
            Fields.Add(fd)

            strMarrDate = "MGRTITLE"
            strMarriageType = ""
            If Not String.IsNullOrEmpty(strMarrDate) Then
                If Not IsDBNull(drSrc(strMarrDate)) Then
                    strMarriageType = Trim(drSrc(strMarrDate))
                End If
            End If
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.String
            fd.FieldName = "Suffix"
            fd.SingleValue = strMarriageType
            Fields.Add(fd)

            ' Type 1 marks this list as the groom's, against 2 for the bride, matching the party
            ' type used on his Party rows below.
            fd = New DirtyFieldData
            fd.DataType = ConvertedDataType.Numeric
            fd.FieldName = "Type"
            fd.SingleValue = 1
            Fields.Add(fd)

            Dim lstMarriageParties2 As New List(Of MarriageParty)
            Dim CleanedGroomData As CleanedUpMarriageParty
            CleanedGroomData = MarriagePartyTextCleaner.Clean(Fields)
            intRaceID = GlobalMethods.GetRaceID(conDest, CleanedGroomData.Race)

            mp = New MarriageParty
            mp.LicenseID = intCurrentLicenseID
            mp.Type = CleanedGroomData.PartyType
            mp.LastName = CleanedGroomData.LastName
            mp.FirstName = CleanedGroomData.FirstName
            mp.MiddleName = CleanedGroomData.MiddleName
            mp.Suffix = CleanedGroomData.Suffix
            mp.MarrigeCount = CleanedGroomData.MarriageCount
            mp.CourtType = CleanedGroomData.CourtType
            mp.College = CleanedGroomData.College
            mp.ProofTypeID = intBridesGroomsProofID2
            mp.Education = CleanedGroomData.Education
            mp.ApproximateEndDate = CleanedGroomData.ApproxEndDate
            mp.ResidenceCounty = CleanedGroomData.County
            mp.BirthPlace = CleanedGroomData.BirthPlace
            mp.DOB = CleanedGroomData.DOB
            mp.POB = If(CleanedGroomData.POB Is Nothing, 0, GlobalMethods.GetStateID(conDest, CleanedGroomData.POB))
            mp.RaceID = intRaceID
            mp.DateEnded = CleanedGroomData.DateEnded
            mp.EndReasonID = intEndReasonID2
            ' Unlike the bride's, the groom's MaidenName and BirthName are always empty. His
            ' suffix comes from MGRTITLE through the cleaner.
            mp.MaidenName = String.Empty
            mp.MaritalStatus = String.Empty
            mp.ProofDescription = strBridesGroomsProof2
            mp.MaritalStatusID = 0
            mp.SSN = CleanedGroomData.SSN
            mp.PreviousMarriageLocation = CleanedGroomData.PreviousMarriageLocation
            mp.FatherBirthLocation = String.Empty
            mp.FatherName = String.Empty
            mp.FatherPOB = 0
            mp.MotherBirthLocation = String.Empty
            mp.MotherName = String.Empty
            mp.MotherPOB = 0
            mp.Street = CleanedGroomData.Street
            mp.City = CleanedGroomData.City
            mp.State = If(CleanedGroomData.State Is Nothing, 0, GlobalMethods.GetStateID(conDest, CleanedGroomData.State))
            mp.Zip = CleanedGroomData.Zip
            mp.AltCity = String.Empty
            mp.AltCounty = String.Empty
            mp.BirthName = String.Empty
            mp.AltFirstName = CleanedGroomData.AltFirstName
            mp.AltMiddleName = CleanedGroomData.AltMiddleName
            mp.AltLastName = CleanedGroomData.AltLastName
            mp.FelonyLocation = CleanedGroomData.FelonlyLocation
            mp.HasFelonyConviction = CleanedGroomData.HasFelonyConviction
            lstMarriageParties2.Add(mp)
            ' A failed groom store leaves the license, the bride and her parents already written
            ' for this record.
            Try
                DataController.MarriageParty.StoreMarriageParties(lstMarriageParties2)
            Catch ex As Exception
                Dim strNotesPage As String = String.Empty
                Dim strNotesBook As String = String.Empty
                Dim strNotesDocNum As String = String.Empty
                Dim strNotesValue As String = String.Empty
                Dim strNotes As String = "Exception occurred writing groom record"
                Dim strLocation As String = "Marriage Licenses"
                Dim strEventTitle As String = String.Empty
                ' Logged, and the rest of the record skipped: the parents hang on this party's ID.
                GlobalMethods.WriteConversionLog(intCurrentDocumentID, strDocNumber, "", "", ex.Message, "", strNotes, strLocation, "Conversion")
                Continue Do
            End Try

            Dim intGroomsMarriagePartyID As Integer
            ' This identity read must follow the groom's store directly, before any other
            ' MarriageParties insert, or his parents would attach to the wrong party.
            strSQL = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmd.CommandText = strSQL
            intGroomsMarriagePartyID = Val(cmd.ExecuteScalar & "")

            ' The groom gets the same pair of Party rows as the bride, with party type 1 instead
            ' of 2.
            prt = New Party
            prt.DocumentID = intCurrentDocumentID
            prt.PartyName = strGroomsFullName
            prt.PartyType = 1
            prt.SortOrder = 1
            DataController.Parties.StoreParty(prt)

            If intMasterLicenseID > 0 Then
                prt = New Party
                prt.DocumentID = intMasterLicenseID
                prt.PartyName = strGroomsFullName
                prt.PartyType = 1
                prt.SortOrder = 1
                DataController.Parties.StoreParty(prt)
            End If

            ' These variables still hold the bride's father's values. Clearing them keeps a
            ' groom's father without a comma, or with no name at all, from inheriting her father's
            ' name parts or state.
            strFullNameOne = ""
            strFirstNamesTwo = String.Empty
            strMiddleNamesTwo = String.Empty
            strLastNamesTwo = String.Empty
            strParentBirthPlace = ""
            strPreviousMarriageLocations = ""
            intStateIDOne = 0
            intStateIDTwo = 0

            strParentsFirstNames = String.Empty
            If Not IsDBNull(drSrc("MGRFNAME")) Then strParentsFirstNames = Trim(drSrc("MGRFNAME"))
            Dim strGroomsNameSuffixOne As String = String.Empty
            If Not IsDBNull(drSrc("MGRFTITLE")) Then strGroomsNameSuffixOne = " " & Trim(drSrc("MGRFTITLE"))
            If Not IsDBNull(drSrc("MGRFBTHPLC")) Then
                strParentBirthPlace = Trim(drSrc("MGRFBTHPLC"))
                intStateIDOne = GlobalMethods.GetStateID(conDest, strParentBirthPlace)
            End If

            ' This uses the same comma split and title suffix as the bride's father, reading
            ' MGRFNAME and MGRFTITLE.
            If Not String.IsNullOrEmpty(strParentsFirstNames) Then
                strFullNameOne = strParentsFirstNames

                If strParentsFirstNames.Contains(",") Then
                    Dim strFirstNames As String = String.Empty
                    Dim strLastNames As String = String.Empty
                    Dim strMiddleNames As String = String.Empty

                    strLastNames = strParentsFirstNames.Substring(0, strParentsFirstNames.IndexOf(","))
                    strParentsFirstNames = Trim(Right(strParentsFirstNames, strParentsFirstNames.Length - (strParentsFirstNames.IndexOf(",") + 1)))
                    If strParentsFirstNames.Contains(" ") Then
                        strFirstNames = strParentsFirstNames.Substring(0, strParentsFirstNames.IndexOf(" "))
                        strMiddleNames = Trim(Right(strParentsFirstNames, strParentsFirstNames.Length - strParentsFirstNames.IndexOf(" ")))
                    Else
                        strFirstNames = strParentsFirstNames
                        strMiddleNames = String.Empty
                    End If

                    strFirstNamesTwo = strFirstNames
                    strMiddleNamesTwo = strMiddleNames
                    strLastNamesTwo = strLastNames
                End If

                strFullNameOne = strFullNameOne & strGroomsNameSuffixOne
            End If

            '*** Store groom's father
            lstMarriagePartyParents = New List(Of MarriagePartyParent)
            mpp = New MarriagePartyParent
            mpp.PartyID = intGroomsMarriagePartyID
            mpp.FullName = strFullNameOne
            mpp.FirstName = strFirstNamesTwo
            mpp.MiddleName = strMiddleNamesTwo
            mpp.LastName = strLastNamesTwo
            mpp.City = String.Empty
            mpp.Location = String.Empty
            mpp.State = 0
            mpp.POB = intStateIDOne
            mpp.Type = ParentType.Father
            lstMarriagePartyParents.Add(mpp)

            ' These are cleared again so the groom's mother starts empty rather than with the
            ' father's state or the bride's mother's name parts.
            strFullNameTwo = ""
            strFirstNamesOne = ""
            strMiddleNamesOne = ""
            strMaidenNamesOne = ""
            strParentBirthPlace = ""
            strPreviousMarriageLocations = ""

            intStateIDOne = 0
            intStateIDTwo = 0
            strParentsFirstNames = String.Empty
            If Not IsDBNull(drSrc("MGRMMDNAME")) Then strParentsFirstNames = Trim(drSrc("MGRMMDNAME"))
            If Not IsDBNull(drSrc("MGRMBTHPLC")) Then
                strParentBirthPlace = Trim(drSrc("MGRMBTHPLC"))
                intStateIDOne = GlobalMethods.GetStateID(conDest, strParentBirthPlace)
            End If

            ' This is the same maiden-name split as for the bride's mother, applied to MGRMMDNAME.
            If Not String.IsNullOrEmpty(strParentsFirstNames) Then
                strFullNameTwo = strParentsFirstNames

                If strParentsFirstNames.Contains(",") Then
                    Dim strFirstNames As String = String.Empty
                    Dim strLastNames As String = String.Empty
                    Dim strMiddleNames As String = String.Empty

                    strLastNames = strParentsFirstNames.Substring(0, strParentsFirstNames.IndexOf(","))
                    strParentsFirstNames = Trim(Right(strParentsFirstNames, strParentsFirstNames.Length - (strParentsFirstNames.IndexOf(",") + 1)))
                    If strParentsFirstNames.Contains(" ") Then
                        strFirstNames = strParentsFirstNames.Substring(0, strParentsFirstNames.IndexOf(" "))
                        strMiddleNames = Trim(Right(strParentsFirstNames, strParentsFirstNames.Length - strParentsFirstNames.IndexOf(" ")))
                    Else
                        strFirstNames = strParentsFirstNames
                        strMiddleNames = String.Empty
                    End If

                    strFirstNamesOne = strFirstNames
                    strMiddleNamesOne = strMiddleNames
                    strMaidenNamesOne = strLastNames
                End If
            End If

            '*** Store groom's mother
            mpp = New MarriagePartyParent
            mpp.PartyID = intGroomsMarriagePartyID
            mpp.FullName = strFullNameTwo
            mpp.FirstName = strFirstNamesOne
            mpp.MiddleName = strMiddleNamesOne
            mpp.LastName = String.Empty
            mpp.MaidenName = strMaidenNamesOne
            mpp.City = String.Empty
            mpp.State = 0
            mpp.POB = intStateIDOne
            mpp.Type = ParentType.Mother
            lstMarriagePartyParents.Add(mpp)
            ' The groom's parents are stored in one call, also outside any Try.
            DataController.MarriagePartyParent.StoreMarriagePartyParents(lstMarriagePartyParents)

            '*** First witness
            Dim WitOneName As String = String.Empty
            Dim strWit1Name As String = String.Empty
            Dim WitOneFirstName As String = String.Empty
            Dim WitOneLastName As String = String.Empty
            Dim WitOneCity As String = String.Empty
            Dim WitOneState As String = String.Empty
            Dim WitOneStateID As Integer = 0

            ' Name keeps the whole text. The name is split only when it contains a comma:
            ' LastName the part before the comma, and FirstName the first word after it. "DOE,
            ' JANE Q" gives Name "DOE, JANE Q", last "DOE" and first "JANE"; the middle part
            ' is not stored. "JANE DOE" gives Name "JANE DOE" and no first or last name.
            If Not IsDBNull(drSrc("MWIT1NAME")) Then
                WitOneName = Trim(drSrc("MWIT1NAME"))
                strWit1Name = WitOneName
                If WitOneName.Contains(",") Then
                    WitOneLastName = WitOneName.Substring(0, WitOneName.IndexOf(","))
                    WitOneName = Trim(Right(WitOneName, WitOneName.Length - (WitOneName.IndexOf(",") + 1)))
                    If WitOneName.Contains(" ") Then
                        WitOneFirstName = WitOneName.Substring(0, WitOneName.IndexOf(" "))
                    Else
                        WitOneFirstName = WitOneName
                    End If
                End If
            End If
            ' City is kept as raw text, while the state is stored as an ID looked up from the raw
            ' state text.
            If Not IsDBNull(drSrc("MWIT1CTY")) Then WitOneCity = Trim(drSrc("MWIT1CTY"))
            If Not IsDBNull(drSrc("MWIT1ST")) Then
                WitOneState = Trim(drSrc("MWIT1ST"))
                WitOneStateID = GlobalMethods.GetStateID(conDest, WitOneState)
            End If
            ' The insert depends on the name left after the comma split, not on the full text.
            ' "DOE," with nothing after the comma leaves WitOneName empty and writes no witness
            ' row, while "JANE DOE" is written.
            If Not String.IsNullOrEmpty(WitOneName) Then
                ' Type 1 is a literal in the SQL, and the row is tied to the license only through
                ' intCurrentLicenseID.
                strSQL = "INSERT INTO MarriageWitnesses ([Name], [City], [State], [FirstName], [LastName], [Type], [LicenseID]) VALUES (@Name, @City, @State, @FirstName, @LastName, 1, @LicenseID)"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Name", strWit1Name)
                cmd.Parameters.AddWithValue("@City", WitOneCity)
                cmd.Parameters.AddWithValue("@State", WitOneStateID)
                cmd.Parameters.AddWithValue("@FirstName", WitOneFirstName)
                cmd.Parameters.AddWithValue("@LastName", WitOneLastName)
                cmd.Parameters.AddWithValue("@LicenseID", intCurrentLicenseID)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End If

            '*** Now, output second witness
            Dim WitTwoName As String = String.Empty
            Dim strWit2Full As String = String.Empty
            Dim WitTwoFirstName As String = String.Empty
            Dim WitTwoLastName As String = String.Empty
            Dim WitTwoCity As String = String.Empty
            Dim WitTwoState As String = String.Empty
            Dim WitTwoStateID As Integer = 0

            ' The second witness is read and split exactly as the first, from the MWIT2 columns.
            If Not IsDBNull(drSrc("MWIT2NAME")) Then
                WitTwoName = Trim(drSrc("MWIT2NAME"))
                strWit2Full = WitTwoName
                If WitTwoName.Contains(",") Then
                    WitTwoLastName = WitTwoName.Substring(0, WitTwoName.IndexOf(","))
                    WitTwoName = Trim(Right(WitTwoName, WitTwoName.Length - (WitTwoName.IndexOf(",") + 1)))
                    If WitTwoName.Contains(" ") Then
                        WitTwoFirstName = WitTwoName.Substring(0, WitTwoName.IndexOf(" "))
                    Else
                        WitTwoFirstName = WitTwoName
                    End If
                End If
            End If
            If Not IsDBNull(drSrc("MWIT2CTY")) Then WitTwoCity = Trim(drSrc("MWIT2CTY"))
            If Not IsDBNull(drSrc("MWIT2ST")) Then
                WitTwoState = Trim(drSrc("MWIT2ST"))
                WitTwoStateID = GlobalMethods.GetStateID(conDest, WitTwoState)
            End If
            If Not String.IsNullOrEmpty(WitTwoName) Then
                ' The same statement is used as for the first witness, including Type 1, so the
                ' two witness rows differ only in their values.
                strSQL = "INSERT INTO MarriageWitnesses ([Name], [City], [State], [FirstName], [LastName], [Type], [LicenseID]) VALUES (@Name, @City, @State, @FirstName, @LastName, 1, @LicenseID)"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Name", strWit2Full)
                cmd.Parameters.AddWithValue("@City", WitTwoCity)
                cmd.Parameters.AddWithValue("@State", WitTwoStateID)
                cmd.Parameters.AddWithValue("@FirstName", WitTwoFirstName)
                cmd.Parameters.AddWithValue("@LastName", WitTwoLastName)
                cmd.Parameters.AddWithValue("@LicenseID", intCurrentLicenseID)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End If

            '*** Now for Special Proxy
            Dim strSpecialProxyName As String = String.Empty
            Dim strSpecialProxyFull As String = String.Empty
            Dim strSpecialProxyFirstName As String = String.Empty
            Dim strSpecialProxyLastName As String = String.Empty
            Dim strSpecialProxyAddress As String = String.Empty
            Dim strSpecialProxyCity As String = String.Empty
            Dim strSpecialProxyState As String = String.Empty
            Dim strSpecialProxyTitle As String = String.Empty
            Dim intSpecialProxyState As Integer = 0
            Dim strZipSpec As String = String.Empty

            ' The proxy name is split like a witness's, but the full text is kept separately in
            ' strSpecialProxyFull.
            If Not IsDBNull(drSrc("MPSNPRFNME")) Then
                strSpecialProxyName = Trim(drSrc("MPSNPRFNME"))
                strSpecialProxyFull = strSpecialProxyName
                If strSpecialProxyName.Contains(",") Then
                    strSpecialProxyLastName = strSpecialProxyName.Substring(0, strSpecialProxyName.IndexOf(","))
                    strSpecialProxyName = Trim(Right(strSpecialProxyName, strSpecialProxyName.Length - (strSpecialProxyName.IndexOf(",") + 1)))
                    If strSpecialProxyName.Contains(" ") Then
                        strSpecialProxyFirstName = strSpecialProxyName.Substring(0, strSpecialProxyName.IndexOf(" "))
                    Else
                        strSpecialProxyFirstName = strSpecialProxyName
                    End If
                End If
            End If
            If Not IsDBNull(drSrc("MPSNPRFTLE")) Then strSpecialProxyTitle = Trim(drSrc("MPSNPRFTLE"))
            If Not IsDBNull(drSrc("MPSNPRFSTR")) Then strSpecialProxyAddress = Trim(drSrc("MPSNPRFSTR"))
            If Not IsDBNull(drSrc("MPSNPRFCTY")) Then strSpecialProxyCity = Trim(drSrc("MPSNPRFCTY"))
            If Not IsDBNull(drSrc("MPSNPRFST")) Then
                strSpecialProxyState = Trim(drSrc("MPSNPRFST"))
                intSpecialProxyState = GlobalMethods.GetStateID(conDest, strSpecialProxyState)
            End If
            ' Zip is read from MPSNPRZIP and title from MPSNPRFTLE; all proxy columns are read by
            ' fixed name, so the source must contain them.
            If Not IsDBNull(drSrc("MPSNPRZIP")) Then strZipSpec = Trim(drSrc("MPSNPRZIP"))
            ' The proxy is written only when it has a name, split as a witness's is. Title,
            ' street, city, state and zip are read either way but go unused without a name.
            If Not String.IsNullOrEmpty(strSpecialProxyFull) Then
                ' The proxy row also carries title, zip and street and is written with Type 4. Its
                ' test uses the full name, so "DOE," is still written, with last name "DOE" and an
                ' empty first name.
                strSQL = "INSERT INTO MarriageWitnesses ([Name], [City], [State], [FirstName], [LastName], [Title], [Zip], [Street], [Type], [LicenseID]) VALUES (@Name, @City, @State, @FirstName, @LastName, @Title, @Zip, @Street, 4, @LicenseID)"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Name", strSpecialProxyFull)
                cmd.Parameters.AddWithValue("@City", strSpecialProxyCity)
                cmd.Parameters.AddWithValue("@State", intSpecialProxyState)
                cmd.Parameters.AddWithValue("@FirstName", strSpecialProxyFirstName)
                cmd.Parameters.AddWithValue("@LastName", strSpecialProxyLastName)
                cmd.Parameters.AddWithValue("@Title", strSpecialProxyTitle)
                cmd.Parameters.AddWithValue("@Zip", strZipSpec)
                cmd.Parameters.AddWithValue("@Street", strSpecialProxyAddress)
                cmd.Parameters.AddWithValue("@LicenseID", intCurrentLicenseID)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End If
        Loop
        ' The reader is closed once every row has been processed, which frees the source
        ' connection.
        drSrc.Close()

        ' A closing log entry with no document marks the end of the marriage license section.
        GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished marriage licenses", "Conversion", "End section")

        ' Only the two commands are disposed; both connections are left open for the caller.
        cmd0.Dispose()
        cmd.Dispose()
    End Sub
End Module
