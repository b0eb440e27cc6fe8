' Converts each row of the amended-marriage CSV, read over ODBC, into rows of the destination SQL
' Server database. For every row it creates an application document and a licence document (the
' same number plus "ML"), with their instruments, event logs and a link between them. It then
' writes one MarriageLicense, two MarriageParty rows each with a father and a mother, Party rows
' on both documents, and up to three MarriageWitnesses rows. Raw column values are gathered into
' DirtyFieldData lists and passed to MarriageLicenseTextCleaner or MarriagePartyTextCleaner, and
' the cleaned output fills the domain objects stored through DataController. Each child row finds
' its parent by reading IDENT_CURRENT on the parent table straight after the parent is stored, so
' within a row the order of store, identity read and child writes must be kept. A failure storing
' the licence or either party is logged, and the rest of that row is skipped.
Imports ConversionStorage
Imports System.Data.Odbc
Imports System.Data.SqlClient

Partial Module modMain
    ''' <summary>
    ''' Both connections must already be open, because ExecuteReader runs on conSrc and
    ''' ExecuteScalar and ExecuteNonQuery run on conDest without any Open call here. The sub closes
    ''' only its own reader and disposes only its two commands, so the connections stay with the
    ''' caller.
    ''' </summary>
    Public Sub ConvertLWMarriageAmendments(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSource As New OdbcCommand
        Dim cmdDestination As New SqlCommand
        Dim odaSource As New OdbcDataAdapter
        Dim odrSource As OdbcDataReader
        Dim tblSource As New DataTable
        Dim total As Integer
        Dim strSql As String
        Dim DataFile As String = frmMain.txtDataFile.Text
        Dim DeptID As Integer
        Dim fldName As String
        ' Column that holds the document number. It is a fixed non-empty name, so the
        ' IsNullOrEmpty guard before it is read always passes.
        Dim strKeyNumber As String = "AAMRECPNUM"
        Dim strValue As String
        Dim typ As String
        Dim hasMod As Boolean
        Dim bRelatedDoc As Boolean

        Dim Book As String
        Dim Page As String
        Dim marrRecDate As String

        ' dfdList first collects the licence fields and is later replaced by a new list for the
        ' second party's fields. rawFields holds the first party's fields, so the two party lists
        ' never mix.
        Dim dfdList As List(Of DirtyFieldData)
        Dim dfdItem As DirtyFieldData

        Dim doc As ConversionStorage.Domain.Document
        Dim di As ConversionStorage.Domain.DocumentInstrument
        Dim eventList As List(Of ConversionStorage.Domain.EventLog)
        Dim evntInitiated, evntCreated As ConversionStorage.Domain.EventLog
        Dim intInstId As Integer
        Dim MarrLicenseInstID As Integer
        ' ApdocId is the application document's identity and MLdocId the licence document's. Both
        ' are re-read for every source row before anything that depends on them is written.
        Dim MLdocId, ApdocId As Integer

        Dim cleanedMarriage As CleanedUpMarriageParty
        Dim cleanedLicense As CleanedUpMarriageLicense

        Dim Parents As List(Of Domain.MarriagePartyParent)
        Dim mpp As Domain.MarriagePartyParent
        Dim fatherFullName As String
        Dim motherFullName As String
        Dim gFName, gMName, gLName, gTitle As String
        Dim bFName, bMName, bLName As String
        Dim gFirstName, gMiddleName, groomSrc As String
        Dim bFirstName, bMiddleName, brideSrc As String
        Dim marrFather, marrMother As String
        Dim marrFatherPOB, marrMotherPOB As String
        Dim fatherPOBId, motherPOBId As Integer

        Dim brideParty As Domain.MarriageParty
        Dim groomParty As Domain.MarriageParty
        Dim groomSet As List(Of Domain.MarriageParty)
        ' Holds the most recent MarriageParties identity. The second party overwrites it before
        ' that party's parents are written, so each pair of parents is tied to the party stored
        ' just before it.
        Dim insertID As Integer
        Dim marrLicenseId As Integer

        Dim marrCounty As String
        Dim brideAddressNumber As String
        Dim groomAddressNumber As String
        Dim groomUnitNumber As String
        Dim marrDOB As String
        Dim marrProofDescription As String
        Dim marrProofId As Integer
        Dim intBrideEducation As Integer
        Dim bCollegeReceived As Integer
        Dim pMarrCnt As Integer
        Dim pMarrRelatedDate As String
        Dim pRelatedEnded As String
        Dim pRelatedEndedId As Integer
        Dim bMarrCnt As Integer
        Dim bMarrRelatedDate As String
        Dim raceId As Integer
        Dim raceIdGroom As Integer
        Dim ceremonyCounty As String
        Dim strPOB As String
        Dim bPOB As String
        Dim bSource As String
        Dim bRace As String
        Dim strGroomSSN As String

        '// Cleaned fields for license
        Dim rawFields As List(Of DirtyFieldData)
        Dim dfd As DirtyFieldData

        Dim strSqlWIT As String
        Dim witName1, witFullName1, witFName1, witLName1, witCity1, witState1 As String
        Dim witState1Id As Integer
        Dim witName2, witFullName2, witFName2, witLName2, witCity2, witState2 As String
        Dim witState2Id As Integer
        Dim witBName, witBFullName, witBFirstName, witBLastName, witBStreet, witBCity, witBState, witBTitle, witBZip As String
        Dim witBStateId As Integer

        ' Both commands are bound once and reused for every query and insert in the loop. This is
        ' why cmdDestination's parameters are cleared around each parameterised statement.
        cmdSource.Connection = conSrc
        cmdDestination.Connection = conDest

        DeptID = GlobalMethods.GetDepartmentID(conDest, "MARRIAGE")

        ' The ODBC text source exposes the CSV file as a table, so the bracketed file name serves
        ' as the table name. Each row of the file becomes one converted amended licence.
        strSql = "SELECT * FROM [MARAMENDP.csv]"

        cmdSource.CommandText = strSql
        odaSource.SelectCommand = cmdSource
        ' Fill loads the whole file into tblSource, and total takes its row count. The conversion
        ' work then runs the same query again through the forward-only reader below, so the file
        ' is read twice.
        odaSource.Fill(tblSource)
        total = tblSource.Rows.Count

        ' The reader stays open across the whole loop, and each Read moves to the next CSV row. It
        ' is closed once after the loop ends.
        odrSource = cmdSource.ExecuteReader()

        '//Loop through all the records in the data source
        Do While odrSource.Read = True
            ' Each row starts a fresh licence field list and resets bRelatedDoc. Only a real
            ' AOFCDTRECD date further down can set that flag again.
            dfdList = New List(Of DirtyFieldData)
            bRelatedDoc = False
            strValue = String.Empty

            '// Set the value for the document number which is identified by the string STRKEYNUMER 
            If Not String.IsNullOrEmpty(strKeyNumber) Then
                ' A DBNull key leaves strValue empty. The documents are still created, with an
                ' empty number and an "ML" number.
                If Not IsDBNull(odrSource(strKeyNumber)) Then strValue = Trim(CStr(odrSource(strKeyNumber)))
            End If
            If Not String.IsNullOrEmpty(strValue) Then
                ' Document numbers are left-padded with zeros to eight characters, so "1234"
                ' becomes "00001234". A value of eight or more characters stays as it is. The
                ' licence document reuses this padded value with "ML" appended.
                strValue = strValue.PadLeft(8, "0")
            End If

            '// Insert the value into the data field that represents it's name
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "DocNumber"
            dfdItem.SingleValue = strValue
            ' DocNumber goes to the licence cleaner with the other licence fields.
            ' marrLicense.LicenseNumber is later taken from the cleaner's result, not from
            ' strValue directly.
            dfdList.Add(dfdItem)

            Book = String.Empty
            Page = String.Empty

            ' Book and Page are shared by both instrument rows of this record, the application and
            ' the licence. They stay empty when their columns are DBNull.
            If Not IsDBNull(odrSource("AAMENDBOOK")) Then
                Book = Trim(CStr(odrSource("AAMENDBOOK")))
            End If

            If Not IsDBNull(odrSource("AAMENDPAGE")) Then
                Page = Trim(CStr(odrSource("AAMENDPAGE")))
            End If

            Dim sRcdDate As String
            Dim fldFSrc As String

            ' typ and fldName are reused throughout as column-name holders. ALICDTAPLD supplies
            ' the application document's RecDateTime and later the licence ApplicationDate.
            typ = "ALICDTAPLD"

            sRcdDate = String.Empty

            If Not String.IsNullOrEmpty(typ) Then
                ' hasMod is reused in every block as a simple not-DBNull flag for the column being
                ' read. It carries no meaning from one block to the next.
                hasMod = odrSource(typ) IsNot DBNull.Value

                If hasMod Then
                    sRcdDate = Trim(CStr(odrSource(typ)))
                    ' Three outcomes are possible. DBNull leaves sRcdDate empty. The literal "0"
                    ' becomes the short date string for 1 January 1900. Any other text goes
                    ' through GlobalMethods.FormatDateString.
                    If sRcdDate <> "0" Then
                        sRcdDate = GlobalMethods.FormatDateString(sRcdDate)
                    Else
                        sRcdDate = DateValue("1/1/1900").ToShortDateString()
                    End If
                End If
            End If

            marrRecDate = String.Empty
            ' AOFCDTRECD supplies the licence document's RecDateTime. Only a present value other
            ' than "0" sets bRelatedDoc. A "0" still produces the 1900 date but leaves the flag
            ' False, and that flag later decides RecordedDocID.
            fldFSrc = "AOFCDTRECD"
            If Not String.IsNullOrEmpty(fldFSrc) Then
                hasMod = odrSource(fldFSrc) IsNot DBNull.Value

                If hasMod Then
                    marrRecDate = Trim(CStr(odrSource(fldFSrc)))
                    If Not (marrRecDate = "0") Then
                        marrRecDate = GlobalMethods.FormatDateString(marrRecDate)
                        bRelatedDoc = True
                    Else
                        marrRecDate = DateValue("1/1/1900").ToShortDateString()
                    End If
                End If
            End If

            'verify the document number
            doc = New Domain.Document
            ' The application document takes the padded number and the formatted application date.
            ' Its department is looked up by name for each row.
            doc.DocNum = strValue
            doc.RecDateTime = sRcdDate
            doc.DeptID = GlobalMethods.GetDepartmentID(conDest, "MARRIAGE")
            DataController.Documents.StoreDocument(doc)
            ApdocId = 0
            ' ApdocId is read with IDENT_CURRENT right after StoreDocument. The instrument, both
            ' events, the related-document link, the licence's DocID and the Party rows all depend
            ' on no other Documents insert coming in between. If the scalar is null, concatenating
            ' "" turns it into an empty string, and Val then gives 0.
            strSql = "SELECT IDENT_CURRENT('Documents')"
            cmdDestination.CommandText = strSql
            ApdocId = Val(cmdDestination.ExecuteScalar() & "")

            ' The instrument type id is looked up by name on every row rather than once before the
            ' loop.
            intInstId = GlobalMethods.GetInstID(conDest, "MARRIAGE APPLICATION")

            di = New Domain.DocumentInstrument
            di.DocumentId = ApdocId
            di.InstrumentId = intInstId
            di.Book = Book
            di.Page = Page

            DataController.DocumentInstruments.StoreDocumentInstrument(di)

            eventList = New List(Of Domain.EventLog)
            evntInitiated = New Domain.EventLog
            evntInitiated.Title = "Converted"
            ' Each document gets two events. "Converted" carries EventDateTime built as long-time
            ' text followed by short-date text. "Created" carries Now(). Both use user id 1 and
            ' this machine's name, and both are stored in one call.
            evntInitiated.Details = "Document " & strValue & " was converted into Document Pro."
            evntInitiated.ItemType = ItemType.Documents
            evntInitiated.EventDateTime = (Now.ToLongTimeString & " " & Now.ToShortDateString())
            evntInitiated.UserID = 1
            evntInitiated.ItemID = ApdocId
            evntInitiated.WorkStation = GlobalMethods.GetMachineName()
            eventList.Add(evntInitiated)

            evntCreated = New Domain.EventLog
            evntCreated.Title = "Created"
            evntCreated.Details = "Document " & strValue & " created."
            evntCreated.ItemType = ItemType.Documents
            evntCreated.EventDateTime = Now()
            evntCreated.ItemID = ApdocId
            evntCreated.UserID = 1
            evntCreated.WorkStation = GlobalMethods.GetMachineName()
            eventList.Add(evntCreated)

            DataController.EventLogProvider.StoreEventLogs(eventList)

            '//BEGIN: LICENSE RECORD CREATION
            'create the license record
            'find the doc number in the destination, write license record
            'compile the dirty fields

            'verify the document number
            doc = New Domain.Document
            ' The licence document is a second Documents row numbered with the padded key plus
            ' "ML", for example "00001234ML". Its RecDateTime is marrRecDate, which is empty when
            ' AOFCDTRECD is DBNull.
            doc.DocNum = strValue & "ML"
            doc.RecDateTime = marrRecDate
            doc.DeptID = GlobalMethods.GetDepartmentID(conDest, "MARRIAGE")
            DataController.Documents.StoreDocument(doc)
            MLdocId = 0
            strSql = "SELECT IDENT_CURRENT('Documents')"
            cmdDestination.CommandText = strSql
            ' MLdocId is read the same way as ApdocId and must directly follow StoreDocument. It
            ' feeds the licence instrument, its events, the related-document link, RecordedDocID
            ' and the second Party row for each applicant.
            MLdocId = Val(cmdDestination.ExecuteScalar() & "")

            MarrLicenseInstID = GlobalMethods.GetInstID(conDest, "MARRIAGE LICENSE")

            di = New Domain.DocumentInstrument
            di.DocumentId = MLdocId
            di.InstrumentId = MarrLicenseInstID
            di.Book = Book
            di.Page = Page
            DataController.DocumentInstruments.StoreDocumentInstrument(di)

            eventList = New List(Of Domain.EventLog)
            evntInitiated = New Domain.EventLog
            evntInitiated.Title = "Converted"
            ' The event details repeat the padded number with "ML" appended, matching the licence
            ' document's DocNum.
            evntInitiated.Details = "Document " & strValue & "ML was converted into Document Pro."
            evntInitiated.ItemType = ItemType.Documents
            evntInitiated.EventDateTime = (Now.ToLongTimeString & " " & Now.ToShortDateString())
            evntInitiated.UserID = 1
            evntInitiated.ItemID = MLdocId
            evntInitiated.WorkStation = GlobalMethods.GetMachineName()
            eventList.Add(evntInitiated)

            evntCreated = New Domain.EventLog
            evntCreated.Title = "Created"
            evntCreated.Details = "Document " & strValue & "ML created."
            evntCreated.ItemType = ItemType.Documents
            evntCreated.EventDateTime = Now()
            evntCreated.ItemID = MLdocId
            evntCreated.UserID = 1
            evntCreated.WorkStation = GlobalMethods.GetMachineName()
            eventList.Add(evntCreated)

            DataController.EventLogProvider.StoreEventLogs(eventList)

            ' The link runs from the licence document to the application document. It is written
            ' only when both identities came back non-zero, so a 0 from either read means no
            ' RelatedDocument row.
            If MLdocId > 0 AndAlso ApdocId > 0 Then
                Dim rDoc As New Domain.RelatedDocument
                rDoc.DocID = MLdocId
                rDoc.RelatedDocID = ApdocId
                DataController.relatedDocs.StoreRelatedDoc(rDoc)
            End If

            '//WRITE LICENSE RECORD HERE
            Dim strRecordedDate As String
            'Insert the marriageDate field value 
            fldName = "ACRMNYDATE"
            ' ACRMNYDATE is passed trimmed but otherwise untouched as a Date-typed field. It does
            ' not go through FormatDateString the way the document dates do. The stored
            ' MarriageDate comes from the cleaner's result.
            strRecordedDate = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strRecordedDate = Trim(CStr(odrSource(fldName)))

                End If
            End If

            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.Date
            dfdItem.FieldName = "MarriageDate"
            dfdItem.SingleValue = strRecordedDate
            dfdList.Add(dfdItem)

            ' Store IssueDate
            fldName = ""
            ' With fldName set to an empty string the read is skipped, so IssueDate always reaches
            ' the cleaner empty. The stored licence sets its own IssueDate to 1 January 1900 in
            ' any case.
            Dim strIssueDate As String = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strIssueDate = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.Date
            dfdItem.FieldName = "IssueDate"
            dfdItem.SingleValue = strIssueDate
            dfdList.Add(dfdItem)


            'RecordedDate
            fldName = "AAMDATRCRD"
            ' strRecordedDate is reused here after the marriage date was already added to the
            ' list. AAMDATRCRD reaches the licence RecordedDate only through the cleaner.
            strRecordedDate = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strRecordedDate = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.Date
            dfdItem.FieldName = "RecordedDate"
            dfdItem.SingleValue = strRecordedDate
            dfdList.Add(dfdItem)

            'marriage license type
            fldName = "ACRMNYTYPE"
            Dim marrCeremonyType As String = String.Empty
            ' Only the column values C, R and S map to a ceremony type name, and the value is
            ' compared without trimming. Any other code, or DBNull, sends an empty CeremonyType.
            ' The licence stores cleanedLicense.CeremonyType.
            If Not IsDBNull(odrSource(fldName)) Then
                If odrSource(fldName) = "C" Then
                    marrCeremonyType = "Civil"
                ElseIf odrSource(fldName) = "R" Then
                    marrCeremonyType = "Religious"
                ElseIf odrSource(fldName) = "S" Then
                    marrCeremonyType = "Self"
                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "CeremonyType"
            dfdItem.SingleValue = marrCeremonyType
            dfdList.Add(dfdItem)

            'StoreApplicantsRelated
            typ = ""
            ' With typ empty this block reads nothing, so ApplicantsRelated is always sent empty.
            ' If a column were named, only the exact text "true" would set it.
            Dim strApplicantsRelated As String = String.Empty
            If Not String.IsNullOrEmpty(typ) Then
                hasMod = odrSource(typ) IsNot DBNull.Value

                If hasMod Then
                    If odrSource(typ) = "true" Then strApplicantsRelated = "true"
                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "ApplicantsRelated"
            dfdItem.SingleValue = strApplicantsRelated
            dfdList.Add(dfdItem)

            'StoreHowRelated
            typ = ""
            ' HowRelated has no source column named either, so it reaches the cleaner as an empty
            ' string. The licence takes cleanedLicense.HowRelated.
            Dim strHowRelated As String = String.Empty
            If Not String.IsNullOrEmpty(typ) Then
                hasMod = odrSource(typ) IsNot DBNull.Value

                If hasMod Then
                    strHowRelated = Trim(CStr(odrSource(typ)))

                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "HowRelated"
            dfdItem.SingleValue = strHowRelated
            dfdList.Add(dfdItem)

            fldName = "ACRMNYCNTY"
            ' ACRMNYCNTY is sent to the cleaner and also kept raw. marrLicense.CeremonyCounty is
            ' set from this trimmed source value, not from a cleaned one.
            ceremonyCounty = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    ceremonyCounty = Trim(CStr(odrSource(fldName)))
                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "CeremonyCounty"
            dfdItem.SingleValue = ceremonyCounty
            dfdList.Add(dfdItem)

            fldName = "ACRMNYCTY"
            ' The ceremony city reaches the licence only through cleanedLicense.CeremonyCity. No
            ' state is read for it, and CeremonyState is fixed at 0 below.
            Dim marrCity As String = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then

                hasMod = odrSource(fldName) IsNot DBNull.Value
                If hasMod Then
                    marrCity = Trim(CStr(odrSource(fldName)))
                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "CeremonyCity"
            dfdItem.SingleValue = marrCity
            dfdList.Add(dfdItem)

            typ = ""
            ' The four residence fields (address, city, state, zip) have no source column named.
            ' Each block is skipped and sends an empty string, so the licence residence values
            ' depend only on what the cleaner returns for empty input.
            Dim strResidenceAddress As String = String.Empty
            If Not String.IsNullOrEmpty(typ) Then
                hasMod = odrSource(typ) IsNot DBNull.Value
                If hasMod Then
                    strResidenceAddress = Trim(CStr(odrSource(typ)))
                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "ResidenceAddress"
            dfdItem.SingleValue = strResidenceAddress
            dfdList.Add(dfdItem)

            typ = ""
            Dim strResidenceCity As String = String.Empty
            If Not String.IsNullOrEmpty(typ) Then
                hasMod = odrSource(typ) IsNot DBNull.Value
                If hasMod Then
                    strResidenceCity = Trim(CStr(odrSource(typ)))
                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "ResidenceCity"
            dfdItem.SingleValue = strResidenceCity
            dfdList.Add(dfdItem)

            typ = ""
            Dim strResidenceState As String = String.Empty
            If Not String.IsNullOrEmpty(typ) Then
                hasMod = odrSource(typ) IsNot DBNull.Value
                If hasMod Then
                    strResidenceState = Trim(CStr(odrSource(typ)))
                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "ResidenceState"
            dfdItem.SingleValue = strResidenceState
            dfdList.Add(dfdItem)

            typ = ""
            Dim strResidenceZip As String = String.Empty
            If Not String.IsNullOrEmpty(typ) Then
                hasMod = odrSource(typ) IsNot DBNull.Value
                If hasMod Then
                    strResidenceZip = Trim(CStr(odrSource(typ)))
                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "ResidenceZip"
            dfdItem.SingleValue = strResidenceZip
            dfdList.Add(dfdItem)

            'StoreMarrCenusData
            typ = ""
            Dim strMarrCensusData As String = String.Empty
            If Not String.IsNullOrEmpty(typ) Then
                hasMod = odrSource(typ) IsNot DBNull.Value
                If hasMod Then
                    strMarrCensusData = Trim(CStr(odrSource(typ)))
                End If
            End If

            typ = ""
            ' IssuedByTitle has no source column named either. It is sent empty, and the licence
            ' takes cleanedLicense.IssuedByTitle.
            Dim strIssuedByTitle As String = String.Empty
            If Not String.IsNullOrEmpty(typ) Then
                hasMod = odrSource(typ) IsNot DBNull.Value
                If hasMod Then
                    strIssuedByTitle = Trim(CStr(odrSource(typ)))

                End If
            End If
            dfdItem = New DirtyFieldData
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "IssuedByTitle"
            dfdItem.SingleValue = strIssuedByTitle
            dfdList.Add(dfdItem)

            ' Progress is reported once per row, keyed by the padded document number, before the
            ' licence fields are cleaned.
            GlobalMethods.UpdateStatus("Converting marriage license " & strValue, False)
            'cleaning the the license information
            cleanedLicense = MarriageLicenseTextCleaner.Clean(dfdList)

            ' The list always holds exactly one licence, because a new list is built for each
            ' source row.
            Dim licenseList As New List(Of Domain.MarriageLicense)

            Dim marrLicense As New Domain.MarriageLicense
            ' The licence belongs to the application document (ApdocId). The licence document is
            ' reached only through RecordedDocID.
            marrLicense.DocID = ApdocId
            ' ReceiptID, IssuedBy and CeremonyState are fixed at 0, and IssueDate at 1 January
            ' 1900. IssuedByCounty is the same fixed literal for every converted row.
            marrLicense.ReceiptID = 0
            marrLicense.LicenseNumber = cleanedLicense.LicenseNumber
            marrLicense.IssuedBy = 0
            marrLicense.IssueDate = DateValue("1/1/1900")
            ' ApplicationDate is the formatted ALICDTAPLD text. A source "0" therefore gives the
            ' 1900 short date string, and DBNull gives an empty string.
            marrLicense.ApplicationDate = sRcdDate
            marrLicense.IssuedByCounty = "DORVEVO"
            marrLicense.CeremonyCounty = ceremonyCounty
            marrLicense.CeremonyType = cleanedLicense.CeremonyType
            ' RecordedDocID is MLdocId only when AOFCDTRECD held a real date. For example,
            ' AOFCDTRECD = "0" leaves bRelatedDoc False and RecordedDocID 0, even though the ML
            ' document and its link were still created.
            marrLicense.RecordedDocID = If(bRelatedDoc = False, 0, MLdocId)
            marrLicense.AreApplicantsRelated = cleanedLicense.AreApplicantsRelated
            marrLicense.HowRelated = cleanedLicense.HowRelated
            marrLicense.IssuedByTitle = cleanedLicense.IssuedByTitle
            marrLicense.MarriageLocation = cleanedLicense.MarriageLocation
            marrLicense.CeremonyCity = cleanedLicense.CeremonyCity
            marrLicense.CeremonyState = 0
            marrLicense.RecordeByTitle = cleanedLicense.RecordedByTitle
            marrLicense.MarriageDate = cleanedLicense.MarriageDate
            marrLicense.ResidenceStreet = cleanedLicense.ResidenceStreet
            marrLicense.ResidenceCity = cleanedLicense.ResidenceCity
            ' The cleaned residence state text is turned into a state id by a destination lookup,
            ' unlike the other residence values, which are stored as returned.
            marrLicense.ResidenceState = GlobalMethods.GetStateID(conDest, cleanedLicense.ResidenceState)
            marrLicense.ResidenceZip = cleanedLicense.ResidenceZip
            marrLicense.RecordedDate = cleanedLicense.RecordedDate

            licenseList.Add(marrLicense)
            ' A failure storing the licence is logged and the rest of the record skipped, as its
            ' parties, parents and witnesses all hang on the identity read below.
            Try
                DataController.MarriageLicense.StoreLicenses(licenseList)
            Catch ex As Exception
                WriteConversionLog(ApdocId, strValue, "", "", ex.Message, "", "Exception occurred writing marriage license record", "Marriage Licenses", "Conversion")
                Continue Do
            End Try

            ' marrLicenseId is the licence identity that every party and witness row of this
            ' record points to through LicenseID. It has to be read after StoreLicenses and before
            ' the next record's licence is stored.
            strSql = "SELECT IDENT_CURRENT('MarriageLicenses')"
            cmdDestination.CommandText = strSql
            marrLicenseId = Val(cmdDestination.ExecuteScalar() & "")

            '//END: LICENSE RECORD CREATION

            'Compile the dirty fields
            rawFields = New List(Of DirtyFieldData)

            ' The first party's fields start here, beginning with ABRCNTY as ResidenceCounty. They
            ' all go to MarriagePartyTextCleaner together in rawFields.
            fldName = "ABRCNTY"
            marrCounty = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    marrCounty = Trim(CStr(odrSource(fldName)))
                End If
            End If

            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "ResidenceCounty"
            dfd.SingleValue = marrCounty
            rawFields.Add(dfd)

            fldName = "ABRADDRS"
            brideAddressNumber = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    ' Every address part except the street name gets a trailing space when
                    ' present. The parts can then be joined with no separators, and an absent part
                    ' adds nothing.
                    brideAddressNumber = Trim(CStr(odrSource(fldName))) & " "
                End If
            End If
            Dim brideUnitNumber As String
            strSql = "ABRUNTNUM"
            brideUnitNumber = String.Empty
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value

                If hasMod Then
                    ' A unit number gets a "#" prefix unless it already starts with one: "4B"
                    ' becomes "#4B " and "#4B" stays "#4B ". Here strSql holds a column name, not
                    ' SQL.
                    brideUnitNumber = Trim(CStr(odrSource(strSql))) & " "

                    If Not (brideUnitNumber.StartsWith("#")) Then
                        brideUnitNumber = "#" + brideUnitNumber
                    End If
                End If
            End If
            Dim strStreetDir As String
            fldName = "ABRSTDIR"
            strStreetDir = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strStreetDir = Trim(CStr(odrSource(fldName))) & " "

                End If
            End If
            Dim roadNumber As String
            strSql = "ABRRDNUM"
            roadNumber = String.Empty
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value

                If hasMod Then
                    roadNumber = Trim(CStr(odrSource(strSql))) & " "
                End If
            End If
            Dim strStreetName As String
            fldName = "ABRSTRNAME"
            strStreetName = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strStreetName = Trim(CStr(odrSource(fldName)))
                End If
            End If

            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "Street"
            ' The street is joined in a fixed order: number, unit, direction, road number, street
            ' name. For example, "12", "4B", "N", empty and "MAIN" give "12 #4B N MAIN".
            dfd.SingleValue = brideAddressNumber & brideUnitNumber & strStreetDir & roadNumber & strStreetName
            rawFields.Add(dfd)

            Dim strCity As String
            fldName = "ABRCTY"
            strCity = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strCity = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "City"
            dfd.SingleValue = strCity
            rawFields.Add(dfd)

            Dim strState As String
            fldName = "ABRST"
            strState = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strState = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "State"
            dfd.SingleValue = strState
            rawFields.Add(dfd)

            Dim strZip As String
            ' No zip column is named, so Zip is always sent empty for this party.
            fldName = ""
            strZip = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strZip = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "Zip"
            dfd.SingleValue = strZip
            rawFields.Add(dfd)

            Dim strPlaceofBirth As String
            fldName = ""
            strPlaceofBirth = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strPlaceofBirth = Trim(CStr(odrSource(fldName)))

                End If
            End If
            ' ABRBRTHPLC goes to the cleaner as POB. The party's POB is then a state id looked up
            ' from the cleaned value, or 0 when the cleaner returns Nothing.
            fldName = "ABRBRTHPLC"
            strPOB = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strPOB = Trim(CStr(odrSource(fldName)))
                End If
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "POB"
            dfd.SingleValue = strPOB
            rawFields.Add(dfd)

            fldName = "ABRDTBRTH"
            marrDOB = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    marrDOB = Trim(CStr(odrSource(fldName)))
                End If
            End If

            dfd = New DirtyFieldData()
            ' The date of birth is passed as a trimmed Date-typed field. Its conversion is left to
            ' the cleaner, and the party's DOB comes from the cleaner's result.
            dfd.DataType = ConvertedDataType.Date
            dfd.FieldName = "DOB"
            dfd.SingleValue = marrDOB
            rawFields.Add(dfd)

            Dim strRace As String
            fldName = "ABRRACE"
            strRace = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strRace = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "Race"
            dfd.SingleValue = strRace
            rawFields.Add(dfd)

            Dim strSSN As String
            fldName = "ABRSSN"
            strSSN = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    ' The SSN is passed trimmed and unformatted. The party stores
                    ' cleanedMarriage.SSN.
                    strSSN = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "SSN"
            dfd.SingleValue = strSSN
            rawFields.Add(dfd)

            ' Proof description and proof type id are reset here and never read from the source.
            ' Both parties are therefore stored with an empty description and ProofTypeID 0.
            marrProofDescription = String.Empty
            marrProofId = 0

            'get marriage count for party as integer
            strSql = "ABRMRNUM"
            pMarrCnt = 0
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value
                If hasMod Then
                    ' Val reads the leading number of the text: "2" gives 2, "2nd" gives 2, and a
                    ' non-numeric value gives 0. The count is sent as Numeric.
                    pMarrCnt = (Val(odrSource(strSql) & ""))
                End If
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.Numeric
            dfd.FieldName = "MarriageCount"
            dfd.SingleValue = pMarrCnt
            rawFields.Add(dfd)

            strSql = "ABRMRDTEND"
            pMarrRelatedDate = String.Empty
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value
                If hasMod Then
                    pMarrRelatedDate = Trim(CStr(odrSource(strSql)))

                End If
            End If
            dfd = New DirtyFieldData()
            ' DateEnded for a previous marriage is sent as String-typed text, not as a Date field.
            ' The party takes cleanedMarriage.DateEnded.
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "DateEnded"
            dfd.SingleValue = pMarrRelatedDate
            rawFields.Add(dfd)

            strSql = "ABRMREND"
            pRelatedEnded = String.Empty
            pRelatedEndedId = 0
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value
                If hasMod Then
                    pRelatedEnded = Trim(CStr(odrSource(strSql)))
                End If
            End If
            If Not String.IsNullOrEmpty(pRelatedEnded) Then
                ' The reason text is matched with LIKE and wildcards on both sides, so any stored
                ' reason containing it matches. ExecuteScalar returns the first matching row's
                ' ReasonID, and no match becomes 0 through Val. The parameters are cleared before
                ' and after, so later commands on cmdDestination, such as the IDENT_CURRENT reads,
                ' carry no leftover @Reason.
                strSql = "SELECT ReasonID FROM MarriageEndReasons WHERE Reason LIKE '%' + @Reason + '%'"
                cmdDestination.CommandText = strSql
                cmdDestination.Parameters.Clear()
                cmdDestination.Parameters.AddWithValue("@Reason", pRelatedEnded)
                pRelatedEndedId = Val(cmdDestination.ExecuteScalar() & "")
                cmdDestination.Parameters.Clear()
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "EndReason"
            ' The cleaner also receives the raw reason text, but the party stores the looked-up
            ' pRelatedEndedId as EndReasonID.
            dfd.SingleValue = pRelatedEnded
            rawFields.Add(dfd)

            intBrideEducation = 0
            fldName = "ABREDUCELM"
            If Not IsDBNull(odrSource(fldName)) Then
                ' The education columns have fixed names, so they are read with only a DBNull
                ' check. Val turns non-numeric text into 0.
                intBrideEducation = (Val(odrSource(fldName) & ""))
            End If

            '//A CLG, College completed level = A, Applicant's college received.
            fldName = "ABREDUCCLG"
            bCollegeReceived = 0
            If Not IsDBNull(odrSource(fldName)) Then
                bCollegeReceived = (Val(odrSource(fldName) & ""))
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.Numeric
            dfd.FieldName = "Education"
            dfd.SingleValue = intBrideEducation
            rawFields.Add(dfd)

            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.Numeric
            dfd.FieldName = "College"
            dfd.SingleValue = bCollegeReceived
            rawFields.Add(dfd)

            Dim strMarrName As String
            ' ABRNAME feeds the cleaner's name parts. It is also used raw as PartyName in the
            ' Party rows below.
            fldName = "ABRNAME"
            strMarrName = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strMarrName = Trim(CStr(odrSource(fldName)))

                End If
            End If

            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "FullName"
            dfd.SingleValue = strMarrName
            rawFields.Add(dfd)

            Dim strBrideBirthName As String
            ' ABRMDNAME goes in as BirthName. The first party stores the cleaned result as both
            ' MaidenName and BirthName.
            fldName = "ABRMDNAME"
            strBrideBirthName = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strBrideBirthName = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "BirthName"
            dfd.SingleValue = strBrideBirthName
            rawFields.Add(dfd)

            dfd = New DirtyFieldData()
            dfd.DataType = ConvertedDataType.Numeric
            dfd.FieldName = "Type"
            ' Type 2 is sent for the first party and 1 for the second. Each party's Type is then
            ' taken from cleanedMarriage.PartyType.
            dfd.SingleValue = 2
            rawFields.Add(dfd)

            Dim brideSet As New List(Of Domain.MarriageParty)

            'cleaning the the bride information
            cleanedMarriage = MarriagePartyTextCleaner.Clean(rawFields)

            '//Clean the Bride data and insert into Marriage Party table
            'try to get a rough match on the race
            raceId = GlobalMethods.GetRaceID(conDest, cleanedMarriage.Race)
            'Martial status not to leave it null we are inserting an empty string

            brideParty = New Domain.MarriageParty
            ' LicenseID ties the party to the licence identity read after StoreLicenses.
            brideParty.LicenseID = marrLicenseId
            brideParty.Type = cleanedMarriage.PartyType
            brideParty.LastName = cleanedMarriage.LastName
            brideParty.FirstName = cleanedMarriage.FirstName
            brideParty.MiddleName = cleanedMarriage.MiddleName
            brideParty.Suffix = cleanedMarriage.Suffix
            brideParty.MarrigeCount = cleanedMarriage.MarriageCount
            brideParty.CourtType = cleanedMarriage.CourtType
            brideParty.College = cleanedMarriage.College
            brideParty.ProofTypeID = marrProofId
            brideParty.Education = cleanedMarriage.Education
            brideParty.ApproximateEndDate = cleanedMarriage.ApproxEndDate
            brideParty.ResidenceCounty = cleanedMarriage.County
            brideParty.BirthPlace = cleanedMarriage.BirthPlace
            brideParty.DOB = cleanedMarriage.DOB
            ' A Nothing POB gives 0 without a lookup. Any other value is resolved to a state id
            ' through GetStateID, and the same rule applies to State below.
            brideParty.POB = If(cleanedMarriage.POB Is Nothing, 0, GlobalMethods.GetStateID(conDest, cleanedMarriage.POB))
            brideParty.RaceID = raceId
            brideParty.DateEnded = cleanedMarriage.DateEnded
            ' EndReasonID is 0 when ABRMREND was empty or matched no reason.
            brideParty.EndReasonID = pRelatedEndedId
            brideParty.MaidenName = cleanedMarriage.BirthName
            brideParty.MaritalStatus = String.Empty
            brideParty.ProofDescription = marrProofDescription
            brideParty.MaritalStatusID = 0
            brideParty.SSN = cleanedMarriage.SSN
            brideParty.PreviousMarriageLocation = cleanedMarriage.PreviousMarriageLocation
            ' The parent fields on the party itself are left blank. The parents are written as
            ' separate MarriagePartyParent rows after the party is stored.
            brideParty.FatherBirthLocation = ""
            brideParty.FatherName = ""
            brideParty.FatherPOB = 0
            brideParty.MotherBirthLocation = ""
            brideParty.MotherName = ""
            brideParty.MotherPOB = 0
            brideParty.Street = cleanedMarriage.Street
            brideParty.City = cleanedMarriage.City
            brideParty.State = If(cleanedMarriage.State Is Nothing, 0, GlobalMethods.GetStateID(conDest, cleanedMarriage.State))
            brideParty.Zip = cleanedMarriage.Zip
            brideParty.AltCity = ""
            brideParty.AltCounty = ""
            brideParty.BirthName = cleanedMarriage.BirthName
            brideParty.AltFirstName = cleanedMarriage.AltFirstName
            brideParty.AltMiddleName = cleanedMarriage.AltMiddleName
            brideParty.AltLastName = cleanedMarriage.AltLastName
            brideParty.FelonyLocation = cleanedMarriage.FelonlyLocation
            brideParty.HasFelonyConviction = cleanedMarriage.HasFelonyConviction

            brideSet.Add(brideParty)

            ' A failure storing this party is logged and the rest of the record skipped, as the
            ' parents would be written against the identity read next.
            Try
                DataController.MarriageParty.StoreMarriageParties(brideSet)
            Catch ex As Exception
                WriteConversionLog(ApdocId, strValue, "", "", "", "", "Exception occurred writing bride record", "Marriage Licenses", "Conversion")
                Continue Do
            End Try

            ' insertID is the new party's identity, read right after StoreMarriageParties. Both
            ' parent rows below use it as PartyID, so no other MarriageParties insert may come
            ' between the store and this read.
            strSql = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdDestination.CommandText = strSql
            insertID = Val(cmdDestination.ExecuteScalar() & "")

            'BEGIN: WRITE TO PARTY TABLE
            'create destination object
            Dim party As New Domain.Party
            ' Party rows use the raw ABRNAME text rather than the cleaned name parts. PartyType 2
            ' matches the Type sent to the cleaner.
            party.DocumentID = ApdocId
            party.PartyName = strMarrName
            party.PartyType = 2
            party.SortOrder = 1
            'persist to database
            DataController.Parties.StoreParty(party)
            ' The same party is repeated on the licence document when that document's identity was
            ' found.
            If MLdocId > 0 Then
                party = New Domain.Party
                party.DocumentID = MLdocId
                party.PartyName = strMarrName
                party.PartyType = 2
                party.SortOrder = 1
                DataController.Parties.StoreParty(party)
            End If
            '//END: WRITE TO PARTY TABLE


            fatherFullName = ""
            ' The father fields are reset on every row, so a missing column cannot carry the
            ' previous row's names forward.
            gFName = String.Empty
            gMName = String.Empty
            gLName = String.Empty
            marrFatherPOB = ""
            fatherPOBId = 0
            fldName = "ABRFNAME"
            marrFather = String.Empty
            If Not IsDBNull(odrSource(fldName)) Then
                marrFather = Trim(CStr(odrSource(fldName)))
            End If
            gTitle = String.Empty
            fldName = "ABRFTITLE"
            If Not IsDBNull(odrSource(fldName)) Then
                ' A title gets a leading space so it can be appended directly to the full name.
                ' "SMITH, JOHN" with title "JR" gives "SMITH, JOHN JR".
                gTitle = " " & Trim(CStr(odrSource(fldName)))

            End If

            fldName = "ABRFBTHPLC"
            If Not IsDBNull(odrSource(fldName)) Then
                marrFatherPOB = Trim(CStr(odrSource(fldName)))
                ' The father's birthplace is stored only as a state id. DBNull leaves the id at 0.
                fatherPOBId = GlobalMethods.GetStateID(conDest, marrFatherPOB)
            End If

            If Not String.IsNullOrEmpty(marrFather) Then
                fatherFullName = marrFather

                ' List of father name formats ==>  "dad" OR "dad Jr" OR "dad jr." OR "dad sr" OR "dad sr." OR "dad, jr" OR "dad, jr." OR "dad, sr" OR "dad, sr." OR "dad, dad Jr" OR "dad, dad jr." OR "dad, dad sr" OR "dad, dad sr." OR "first dad" OR "first dad, jr" OR "first dad, jr." OR "first dad, sr" OR "first dad, sr." 
                If marrFather.Contains(",") Then
                    groomSrc = String.Empty
                    gFirstName = String.Empty
                    gMiddleName = String.Empty

                    ' Text before the first comma becomes the last name, and the rest is trimmed
                    ' and split at its first space. "SMITH, JOHN ROBERT" gives last name "SMITH".
                    ' The rest, "JOHN ROBERT" (length 11, space at 4), gives first name "JOHN",
                    ' and Right(..., 7) = " ROBERT" trims to the middle name "ROBERT".
                    groomSrc = marrFather.Substring(0, marrFather.IndexOf(","))

                    marrFather = Trim(Right(marrFather, marrFather.Length - (marrFather.IndexOf(",") + 1)))

                    If marrFather.Contains(" ") Then
                        gFirstName = marrFather.Substring(0, marrFather.IndexOf(" "))

                        gMiddleName = Trim(Right(marrFather, marrFather.Length - (marrFather.IndexOf(" "))))
                    Else
                        gFirstName = marrFather
                        gMiddleName = String.Empty
                    End If

                    gFName = gFirstName
                    gMName = gMiddleName
                    gLName = groomSrc
                End If

                ' Without a comma only FullName is filled, and first, middle and last stay empty.
                ' The title is appended to the original full text in both cases and never to the
                ' split parts.
                fatherFullName = fatherFullName & gTitle
            End If

            Parents = New List(Of Domain.MarriagePartyParent)

            '//Write groom df_mrg_other record
            mpp = New Domain.MarriagePartyParent

            ' Both parent rows point at insertID, the party stored just above.
            mpp.PartyID = insertID
            mpp.FullName = fatherFullName
            mpp.FirstName = gFName
            mpp.MiddleName = gMName
            mpp.LastName = gLName
            mpp.City = ""
            mpp.Location = ""
            mpp.State = 0
            mpp.POB = fatherPOBId
            mpp.Type = ParentType.Father

            Parents.Add(mpp)

            motherFullName = ""
            bFName = ""
            bMName = ""
            bLName = ""
            marrMotherPOB = ""
            motherPOBId = 0

            ' ABRMMDNAME supplies the mother's name. No title column is read for mothers, so
            ' nothing is appended to her full name.
            fldName = "ABRMMDNAME"
            marrMother = String.Empty
            If Not IsDBNull(odrSource(fldName)) Then
                marrMother = Trim(CStr(odrSource(fldName)))
            End If

            fldName = "ABRMBTHPLC"
            If Not IsDBNull(odrSource(fldName)) Then
                marrMotherPOB = Trim(CStr(odrSource(fldName)))
                motherPOBId = GlobalMethods.GetStateID(conDest, marrMotherPOB)

            End If

            If Not String.IsNullOrEmpty(marrMother) Then
                motherFullName = marrMother

                'Name tests:  "mom maiden" OR "mom maiden, mom Jr" OR "mom maiden, mom jr." OR "mom maiden, mom sr" OR "mom maiden, mom sr." OR "mom" OR "mom, jr" OR "mom, jr." OR "mom, sr" OR "mom, sr."
                If marrMother.Contains(",") Then
                    brideSrc = String.Empty
                    bFirstName = String.Empty
                    bMiddleName = String.Empty

                    ' For the mother, the part before the comma becomes the maiden name, not the
                    ' last name. "JONES, MARY ANN" gives maiden "JONES", first "MARY" and middle
                    ' "ANN". Without a comma only FullName is set.
                    brideSrc = marrMother.Substring(0, marrMother.IndexOf(","))

                    marrMother = Trim(Right(marrMother, marrMother.Length - (marrMother.IndexOf(",") + 1)))

                    If marrMother.Contains(" ") Then
                        bFirstName = marrMother.Substring(0, marrMother.IndexOf(" "))

                        bMiddleName = Trim(Right(marrMother, marrMother.Length - marrMother.IndexOf(" ")))
                    Else
                        bFirstName = marrMother
                        bMiddleName = String.Empty
                    End If

                    bFName = bFirstName
                    bMName = bMiddleName
                    bLName = brideSrc
                End If
            End If

            mpp = New Domain.MarriagePartyParent

            mpp.PartyID = insertID
            mpp.FullName = motherFullName
            mpp.FirstName = bFName
            mpp.MiddleName = bMName
            ' LastName is always blank for mothers, and the surname from the comma split is stored
            ' in MaidenName.
            mpp.LastName = ""
            mpp.MaidenName = bLName
            mpp.City = ""
            mpp.State = 0
            mpp.POB = motherPOBId
            ' The father and the mother are stored together in one call, father first, as the list
            ' was filled in that order.
            mpp.Type = ParentType.Mother

            Parents.Add(mpp)

            '//Write bride df_mrg_other record
            DataController.MarriagePartyParent.StoreMarriagePartyParents(Parents)

            ' A new dfdList collects the second party's fields. The licence fields it held before
            ' were already cleaned and stored.
            dfdList = New List(Of DirtyFieldData)

            '//Get the residence county 
            fldName = "AGRCNTY"
            ' The second party's fields follow the same layout as the first, from the AGR-prefixed
            ' columns, starting with AGRCNTY as ResidenceCounty.
            marrCounty = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    marrCounty = Trim(CStr(odrSource(fldName)))
                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "ResidenceCounty"
            dfdItem.SingleValue = marrCounty
            dfdList.Add(dfdItem)

            fldName = "AGRADDRS"
            groomAddressNumber = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    groomAddressNumber = Trim(CStr(odrSource(fldName))) & " "
                End If
            End If
            fldName = "AGRUNTNUM"
            groomUnitNumber = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    ' The unit number gets the same "#" prefix rule as the first party's.
                    groomUnitNumber = Trim(CStr(odrSource(fldName))) & " "

                    If Not (groomUnitNumber.StartsWith("#")) Then
                        groomUnitNumber = "#" + groomUnitNumber
                    End If
                End If
            End If
            fldName = "AGRSTDIR"
            strStreetDir = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strStreetDir = Trim(CStr(odrSource(fldName))) & " "

                End If
            End If

            fldName = "AGRRDNUM"
            roadNumber = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    roadNumber = Trim(CStr(odrSource(fldName))) & " "
                End If
            End If
            fldName = "AGRSTRNAME"
            strStreetName = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strStreetName = Trim(CStr(odrSource(fldName)))
                End If
            End If

            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "Street"
            ' The street is joined in the same order as for the first party, and absent parts add
            ' nothing.
            dfdItem.SingleValue = groomAddressNumber & groomUnitNumber & strStreetDir & roadNumber & strStreetName

            dfdList.Add(dfdItem)

            ' strSql again holds a column name here. The city value lands in bSource.
            strSql = "AGRCTY"
            bSource = String.Empty
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value

                If hasMod Then
                    bSource = Trim(CStr(odrSource(strSql)))
                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "City"
            dfdItem.SingleValue = bSource
            dfdList.Add(dfdItem)

            Dim strGroomState As String
            fldName = "AGRST"
            strGroomState = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strGroomState = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "State"
            dfdItem.SingleValue = strGroomState
            dfdList.Add(dfdItem)

            ' No zip column is named, so this party's Zip is always sent empty.
            strSql = ""
            strZip = String.Empty
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value

                If hasMod Then
                    strZip = Trim(CStr(odrSource(strSql)))

                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "Zip"
            dfdItem.SingleValue = strZip
            dfdList.Add(dfdItem)

            fldName = ""
            strPlaceofBirth = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strPlaceofBirth = Trim(CStr(odrSource(fldName)))

                End If
            End If
            ' AGRBRTHPLC becomes POB, which is resolved later to a state id from the cleaned
            ' value.
            fldName = "AGRBRTHPLC"
            bPOB = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    bPOB = Trim(CStr(odrSource(fldName)))

                End If

            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "POB"
            dfdItem.SingleValue = bPOB
            dfdList.Add(dfdItem)

            fldName = "AGRDTBRTH"
            marrDOB = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    marrDOB = Trim(CStr(odrSource(fldName)))

                End If
            End If

            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.Date
            dfdItem.FieldName = "DOB"
            dfdItem.SingleValue = marrDOB
            dfdList.Add(dfdItem)

            fldName = "AGRRACE"
            bRace = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    bRace = Trim(CStr(odrSource(fldName)))
                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "Race"
            dfdItem.SingleValue = bRace
            dfdList.Add(dfdItem)

            fldName = "AGRSSN"
            strGroomSSN = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strGroomSSN = Trim(CStr(odrSource(fldName)))
                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "SSN"
            dfdItem.SingleValue = strGroomSSN
            dfdList.Add(dfdItem)

            marrProofDescription = String.Empty
            marrProofId = 0
            'get marriage count for party as integer
            strSql = "AGRMRNUM"
            ' The marriage count is read through Val, so non-numeric text gives 0.
            bMarrCnt = 0
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value
                If hasMod Then
                    bMarrCnt = (Val(odrSource(strSql) & ""))
                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.Numeric
            dfdItem.FieldName = "MarriageCount"
            dfdItem.SingleValue = bMarrCnt
            dfdList.Add(dfdItem)

            strSql = "AGRMRDTEND"
            ' The previous marriage's end date is sent as String-typed text, as for the first
            ' party.
            bMarrRelatedDate = String.Empty
            If Not String.IsNullOrEmpty(strSql) Then
                hasMod = odrSource(strSql) IsNot DBNull.Value
                If hasMod Then
                    bMarrRelatedDate = Trim(CStr(odrSource(strSql)))

                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "DateEnded"
            dfdItem.SingleValue = bMarrRelatedDate
            dfdList.Add(dfdItem)

            Dim strGroomEndReason As String
            fldName = "AGRMREND"
            strGroomEndReason = String.Empty
            Dim bEndReasonId As Integer = 0
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value
                If hasMod Then
                    strGroomEndReason = Trim(CStr(odrSource(fldName)))
                End If
            End If

            ' This is the same LIKE lookup as for the first party, with parameters cleared on both
            ' sides. bEndReasonId is declared inside the loop with an initial 0, so an empty
            ' reason gives 0 on every row.
            If Not String.IsNullOrEmpty(strGroomEndReason) Then
                strSql = "SELECT ReasonID FROM MarriageEndReasons WHERE Reason LIKE '%' + @Reason + '%'"
                cmdDestination.CommandText = strSql
                cmdDestination.Parameters.Clear()
                cmdDestination.Parameters.AddWithValue("@Reason", strGroomEndReason)
                bEndReasonId = Val(cmdDestination.ExecuteScalar() & "")
                cmdDestination.Parameters.Clear()
            End If

            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "EndReason"
            dfdItem.SingleValue = strGroomEndReason
            dfdList.Add(dfdItem)

            Dim intGroomEducation As Integer
            Dim intGroomCollege As Integer
            intGroomEducation = 0
            fldName = "AGREDUCELM"
            If Not IsDBNull(odrSource(fldName)) Then
                ' The education and college values use Val after a DBNull check, the same as for
                ' the first party.
                intGroomEducation = (Val(odrSource(fldName) & ""))
            End If
            intGroomCollege = 0
            fldName = "AGREDUCCLG"
            If Not IsDBNull(odrSource(fldName)) Then
                intGroomCollege = (Val(odrSource(fldName) & ""))
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.Numeric
            dfdItem.FieldName = "Education"
            dfdItem.SingleValue = intGroomEducation
            dfdList.Add(dfdItem)

            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.Numeric
            dfdItem.FieldName = "College"
            dfdItem.SingleValue = intGroomCollege
            dfdList.Add(dfdItem)

            Dim strGroomName As String
            ' AGRNAME feeds the cleaner and is also the raw PartyName in this party's Party rows.
            fldName = "AGRNAME"
            strGroomName = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strGroomName = Trim(CStr(odrSource(fldName)))
                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "FullName"
            dfdItem.SingleValue = strGroomName
            dfdList.Add(dfdItem)

            Dim strGroomTitle As String
            ' Only the second party sends a Suffix field, taken from AGRTITLE. The first party's
            ' list has none.
            fldName = "AGRTITLE"
            strGroomTitle = String.Empty
            If Not String.IsNullOrEmpty(fldName) Then
                hasMod = odrSource(fldName) IsNot DBNull.Value

                If hasMod Then
                    strGroomTitle = Trim(CStr(odrSource(fldName)))

                End If
            End If
            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.String
            dfdItem.FieldName = "Suffix"
            dfdItem.SingleValue = strGroomTitle
            dfdList.Add(dfdItem)

            dfdItem = New DirtyFieldData()
            dfdItem.DataType = ConvertedDataType.Numeric
            dfdItem.FieldName = "Type"
            ' Type 1 identifies this as the second party when the cleaner returns PartyType.
            dfdItem.SingleValue = 1
            dfdList.Add(dfdItem)

            groomSet = New List(Of Domain.MarriageParty)

            'cleaning the groom information
            cleanedMarriage = MarriagePartyTextCleaner.Clean(dfdList)

            'try to get a rough match on the race
            raceIdGroom = GlobalMethods.GetRaceID(conDest, cleanedMarriage.Race)
            'Martial status not to leave it null we are inserting an empty string

            groomParty = New Domain.MarriageParty

            ' The same licence identity links both parties to the one licence of this row.
            groomParty.LicenseID = marrLicenseId
            groomParty.Type = cleanedMarriage.PartyType
            groomParty.LastName = cleanedMarriage.LastName
            groomParty.FirstName = cleanedMarriage.FirstName
            groomParty.MiddleName = cleanedMarriage.MiddleName
            groomParty.Suffix = cleanedMarriage.Suffix
            groomParty.MarrigeCount = cleanedMarriage.MarriageCount
            groomParty.CourtType = cleanedMarriage.CourtType
            groomParty.College = cleanedMarriage.College
            groomParty.ProofTypeID = marrProofId
            groomParty.Education = cleanedMarriage.Education
            groomParty.ApproximateEndDate = cleanedMarriage.ApproxEndDate
            groomParty.ResidenceCounty = cleanedMarriage.County
            groomParty.BirthPlace = cleanedMarriage.BirthPlace
            groomParty.DOB = cleanedMarriage.DOB
            groomParty.POB = If(cleanedMarriage.POB Is Nothing, 0, GlobalMethods.GetStateID(conDest, cleanedMarriage.POB))
            groomParty.RaceID = raceIdGroom
            groomParty.DateEnded = cleanedMarriage.DateEnded
            groomParty.EndReasonID = bEndReasonId
            ' This party has no maiden or birth name, so MaidenName and BirthName are fixed empty
            ' strings.
            groomParty.MaidenName = ""
            groomParty.MaritalStatus = String.Empty
            groomParty.ProofDescription = marrProofDescription
            groomParty.MaritalStatusID = 0
            groomParty.SSN = cleanedMarriage.SSN
            groomParty.PreviousMarriageLocation = cleanedMarriage.PreviousMarriageLocation
            groomParty.FatherBirthLocation = ""
            groomParty.FatherName = ""
            groomParty.FatherPOB = 0
            groomParty.MotherBirthLocation = ""
            groomParty.MotherName = ""
            groomParty.MotherPOB = 0
            groomParty.Street = cleanedMarriage.Street
            groomParty.City = cleanedMarriage.City
            groomParty.State = If(cleanedMarriage.State Is Nothing, 0, GlobalMethods.GetStateID(conDest, cleanedMarriage.State))
            groomParty.Zip = cleanedMarriage.Zip
            groomParty.AltCity = ""
            groomParty.AltCounty = ""
            groomParty.BirthName = ""
            groomParty.AltFirstName = cleanedMarriage.AltFirstName
            groomParty.AltMiddleName = cleanedMarriage.AltMiddleName
            groomParty.AltLastName = cleanedMarriage.AltLastName
            groomParty.FelonyLocation = cleanedMarriage.FelonlyLocation
            groomParty.HasFelonyConviction = cleanedMarriage.HasFelonyConviction
            groomSet.Add(groomParty)

            ' This second party has the same rule: a store failure is logged and the rest of the
            ' record skipped.
            Try
                DataController.MarriageParty.StoreMarriageParties(groomSet)
            Catch ex As Exception
                WriteConversionLog(ApdocId, strValue, "", "", "", "", "Exception occurred writing groom record", "Marriage Licenses", "Conversion")
                Continue Do
            End Try

            ' insertID is overwritten with this party's identity. The first party's parents were
            ' already stored, so only this party's parents use the new value.
            strSql = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdDestination.CommandText = strSql
            insertID = Val(cmdDestination.ExecuteScalar() & "")

            'BEGIN: WRITE TO PARTY TABLE
            'create destination object
            party = New Domain.Party
            party.DocumentID = ApdocId
            party.PartyName = strGroomName
            ' PartyType 1 matches the Type sent to the cleaner. The row is repeated on the licence
            ' document when MLdocId is known.
            party.PartyType = 1
            party.SortOrder = 1
            'persist to database
            DataController.Parties.StoreParty(party)
            If MLdocId > 0 Then
                party = New Domain.Party
                party.DocumentID = MLdocId
                party.PartyName = strGroomName
                party.PartyType = 1
                party.SortOrder = 1
                DataController.Parties.StoreParty(party)
            End If '//END: WRITE TO PARTY TABLE


            ' The father fields are reset again, so nothing from the first party's father carries
            ' over.
            fatherFullName = ""
            gFName = String.Empty
            gMName = String.Empty
            gLName = String.Empty
            marrFatherPOB = ""
            fatherPOBId = 0
            fldName = "AGRFNAME"
            marrFather = String.Empty
            If Not IsDBNull(odrSource(fldName)) Then
                marrFather = Trim(CStr(odrSource(fldName)))
            End If
            gTitle = String.Empty
            fldName = "AGRFTITLE"
            If Not IsDBNull(odrSource(fldName)) Then
                gTitle = " " & Trim(CStr(odrSource(fldName)))

            End If

            fldName = "AGRFBTHPLC"
            If Not IsDBNull(odrSource(fldName)) Then
                marrFatherPOB = Trim(CStr(odrSource(fldName)))
                fatherPOBId = GlobalMethods.GetStateID(conDest, marrFatherPOB)
            End If

            If Not String.IsNullOrEmpty(marrFather) Then
                fatherFullName = marrFather

                'Groom's father Name tests:  "dad" OR "dad Jr" OR "dad jr." OR "dad sr" OR "dad sr." OR "dad, jr" OR "dad, jr." OR "dad, sr" OR "dad, sr." OR "dad, dad Jr" OR "dad, dad jr." OR "dad, dad sr" OR "dad, dad sr." OR "first dad" OR "first dad, jr" OR "first dad, jr." OR "first dad, sr" OR "first dad, sr." 
                If marrFather.Contains(",") Then
                    groomSrc = String.Empty
                    gFirstName = String.Empty
                    gMiddleName = String.Empty

                    ' The split follows the same rule as for the first party's father: the last
                    ' name comes before the comma, then first and middle at the first space.
                    groomSrc = marrFather.Substring(0, marrFather.IndexOf(","))

                    marrFather = Trim(Right(marrFather, marrFather.Length - (marrFather.IndexOf(",") + 1)))

                    If marrFather.Contains(" ") Then
                        gFirstName = marrFather.Substring(0, marrFather.IndexOf(" "))

                        gMiddleName = Trim(Right(marrFather, marrFather.Length - (marrFather.IndexOf(" "))))
                    Else
                        gFirstName = marrFather
                        gMiddleName = String.Empty
                    End If

                    gFName = gFirstName
                    gMName = gMiddleName
                    gLName = groomSrc
                End If

                fatherFullName = fatherFullName & gTitle
            End If

            Parents = New List(Of Domain.MarriagePartyParent)

            '//Write groom df_mrg_other record
            mpp = New Domain.MarriagePartyParent

            ' This father row belongs to the second party through the insertID just read.
            mpp.PartyID = insertID
            mpp.FullName = fatherFullName
            mpp.FirstName = gFName
            mpp.MiddleName = gMName
            mpp.LastName = gLName
            mpp.City = ""
            mpp.Location = ""
            mpp.State = 0
            mpp.POB = fatherPOBId
            mpp.Type = ParentType.Father

            Parents.Add(mpp)

            motherFullName = ""
            bFName = ""
            bMName = ""
            bLName = ""
            marrMotherPOB = ""
            motherPOBId = 0

            ' AGRMMDNAME supplies this party's mother, split like the first mother, with the
            ' surname going to MaidenName.
            fldName = "AGRMMDNAME"
            marrMother = String.Empty
            If Not IsDBNull(odrSource(fldName)) Then
                marrMother = Trim(CStr(odrSource(fldName)))
            End If

            fldName = "AGRMBTHPLC"
            If Not IsDBNull(odrSource(fldName)) Then
                marrMotherPOB = Trim(CStr(odrSource(fldName)))
                motherPOBId = GlobalMethods.GetStateID(conDest, marrMotherPOB)

            End If

            If Not String.IsNullOrEmpty(marrMother) Then
                motherFullName = marrMother

                'Names tests:"mom maiden" OR "mom maiden, mom Jr" OR "mom maiden, mom jr." OR "mom maiden, mom sr" OR "mom maiden, mom sr." OR "mom" OR "mom, jr" OR "mom, jr." OR "mom, sr" OR "mom, sr."
                If marrMother.Contains(",") Then
                    brideSrc = String.Empty
                    bFirstName = String.Empty
                    bMiddleName = String.Empty

                    brideSrc = marrMother.Substring(0, marrMother.IndexOf(","))

                    marrMother = Trim(Right(marrMother, marrMother.Length - (marrMother.IndexOf(",") + 1)))

                    If marrMother.Contains(" ") Then
                        bFirstName = marrMother.Substring(0, marrMother.IndexOf(" "))

                        bMiddleName = Trim(Right(marrMother, marrMother.Length - marrMother.IndexOf(" ")))
                    Else
                        bFirstName = marrMother
                        bMiddleName = String.Empty
                    End If

                    bFName = bFirstName
                    bMName = bMiddleName
                    bLName = brideSrc
                End If
            End If

            '//Write bride df_mrg_other record
            mpp = New Domain.MarriagePartyParent

            mpp.PartyID = insertID
            mpp.FullName = motherFullName
            mpp.FirstName = bFName
            mpp.MiddleName = bMName
            mpp.LastName = ""
            mpp.MaidenName = bLName
            mpp.City = ""
            mpp.State = 0
            mpp.POB = motherPOBId
            mpp.Type = ParentType.Mother

            Parents.Add(mpp)

            ' The second pair of parents is stored, father first, after which the row's witnesses
            ' are written.
            DataController.MarriagePartyParent.StoreMarriagePartyParents(Parents)

            'Get the names
            'WITNESS: "nameparts (last, first middle) " City " " State
            'Write one record each for witness names, city and state into marrwitnesses table

            'Name
            witName1 = String.Empty
            ' The witness fields are reset on every row, so an absent column gives empty text and
            ' state id 0.
            witFullName1 = String.Empty
            witFName1 = String.Empty
            witLName1 = String.Empty
            witCity1 = String.Empty
            witState1 = String.Empty
            witState1Id = 0

            ' Name keeps the whole witness name, which is split only on a comma. "DOE, JANE M"
            ' gives LastName "DOE", FirstName "JANE" and Name "DOE, JANE M", and the middle part
            ' is dropped. "JANE DOE" gives Name "JANE DOE" and no first or last name.
            If Not IsDBNull(odrSource("AWIT1NAME")) Then
                witName1 = Trim(CStr(odrSource("AWIT1NAME")))
                witFullName1 = witName1
                If (witName1.Contains(",")) Then
                    witLName1 = witName1.Substring(0, witName1.IndexOf(","))

                    witName1 = Trim(Right(witName1, witName1.Length - (witName1.IndexOf(",") + 1)))

                    If witName1.Contains(" ") Then
                        witFName1 = witName1.Substring(0, witName1.IndexOf(" "))
                    Else
                        witFName1 = witName1
                    End If
                End If
            End If

            'City
            If Not IsDBNull(odrSource("AWIT1CTY")) Then
                witCity1 = Trim(CStr(odrSource("AWIT1CTY")))
            End If

            'State
            If Not IsDBNull(odrSource("AWIT1ST")) Then
                witState1 = Trim(CStr(odrSource("AWIT1ST")))
                ' The witness state is stored only as an id from GetStateID. The state text itself
                ' is not inserted.
                witState1Id = GlobalMethods.GetStateID(conDest, witState1)
            End If


            ' Both ordinary witnesses are written with Type 1 against the licence identity in
            ' marrLicenseId. The state is stored as an id, and 0 means none was given.
            If Not String.IsNullOrEmpty(witName1) Then
                ' The check uses witName1 after the comma split. A value such as "DOE," leaves it
                ' empty, so no row is written even though witFullName1 holds text.
                strSqlWIT = "INSERT INTO MarriageWitnesses ([Name], [City], [State], [FirstName], [LastName], [Type], [LicenseID]) VALUES (@Name, @City, @State, @FirstName, @LastName, @Type, @LicenseID)"
                cmdDestination.CommandText = strSqlWIT
                cmdDestination.Parameters.Clear()
                cmdDestination.Parameters.AddWithValue("@Name", witFullName1)
                cmdDestination.Parameters.AddWithValue("@City", witCity1)
                cmdDestination.Parameters.AddWithValue("@State", witState1Id)
                cmdDestination.Parameters.AddWithValue("@FirstName", witFName1)
                cmdDestination.Parameters.AddWithValue("@LastName", witLName1)
                cmdDestination.Parameters.AddWithValue("@Type", 1)
                ' marrLicenseId ties the witness to this row's licence. The parameters are cleared
                ' afterwards so the next command starts clean.
                cmdDestination.Parameters.AddWithValue("@LicenseID", marrLicenseId)
                cmdDestination.ExecuteNonQuery()
                cmdDestination.Parameters.Clear()
            End If


            ' The second witness comes from the AWIT2 columns and is parsed and checked exactly
            ' like the first.
            witName2 = String.Empty
            witFullName2 = String.Empty
            witFName2 = String.Empty
            witLName2 = String.Empty
            witCity2 = String.Empty
            witState2 = String.Empty
            witState2Id = 0

            If Not IsDBNull(odrSource("AWIT2NAME")) Then
                witName2 = Trim(CStr(odrSource("AWIT2NAME")))
                witFullName2 = witName2
                If (witName2.Contains(",")) Then
                    witLName2 = witName2.Substring(0, witName2.IndexOf(","))

                    witName2 = Trim(Right(witName2, witName2.Length - (witName2.IndexOf(",") + 1)))

                    If witName2.Contains(" ") Then
                        witFName2 = witName2.Substring(0, witName2.IndexOf(" "))
                    Else
                        witFName2 = witName2
                    End If
                End If
            End If

            'City
            If Not IsDBNull(odrSource("AWIT2CTY")) Then
                witCity2 = Trim(CStr(odrSource("AWIT2CTY")))
            End If

            'State
            If Not IsDBNull(odrSource("AWIT2ST")) Then
                witState2 = Trim(CStr(odrSource("AWIT2ST")))
                witState2Id = GlobalMethods.GetStateID(conDest, witState2)
            End If


            ' The post-split check also applies here: a name ending in a bare comma writes no row.
            If Not String.IsNullOrEmpty(witName2) Then
                strSqlWIT = "INSERT INTO MarriageWitnesses ([Name], [City], [State], [FirstName], [LastName], [Type], [LicenseID]) VALUES (@Name, @City, @State, @FirstName, @LastName, @Type, @LicenseID)"
                cmdDestination.CommandText = strSqlWIT
                cmdDestination.Parameters.Clear()
                cmdDestination.Parameters.AddWithValue("@Name", witFullName2)
                cmdDestination.Parameters.AddWithValue("@City", witCity2)
                cmdDestination.Parameters.AddWithValue("@State", witState2Id)
                cmdDestination.Parameters.AddWithValue("@FirstName", witFName2)
                cmdDestination.Parameters.AddWithValue("@LastName", witLName2)
                cmdDestination.Parameters.AddWithValue("@Type", 1)
                cmdDestination.Parameters.AddWithValue("@LicenseID", marrLicenseId)
                cmdDestination.ExecuteNonQuery()
                cmdDestination.Parameters.Clear()
            End If

            ' The third record comes from the APSNPR columns. It adds title, street and zip, and
            ' is written with Type 4.
            witBName = String.Empty
            witBFullName = String.Empty
            witBFirstName = String.Empty
            witBLastName = String.Empty
            witBStreet = String.Empty
            witBCity = String.Empty
            witBState = String.Empty
            witBTitle = String.Empty
            witBStateId = 0
            witBZip = String.Empty

            If Not IsDBNull(odrSource("APSNPRFNME")) Then
                witBName = Trim(CStr(odrSource("APSNPRFNME")))
                witBFullName = witBName
                If (witBName.Contains(",")) Then
                    ' This name is split the same way as the witnesses'. For example, "DOE, JANE"
                    ' gives last name "DOE" and first name "JANE".
                    witBLastName = witBName.Substring(0, witBName.IndexOf(","))

                    witBName = Trim(Right(witBName, witBName.Length - (witBName.IndexOf(",") + 1)))

                    If witBName.Contains(" ") Then
                        witBFirstName = witBName.Substring(0, witBName.IndexOf(" "))
                    Else
                        witBFirstName = witBName
                    End If
                End If
            End If

            If Not IsDBNull(odrSource("APSNPRFTLE")) Then
                witBTitle = Trim(CStr(odrSource("APSNPRFTLE")))
            End If

            If Not IsDBNull(odrSource("APSNPRFSTR")) Then
                witBStreet = Trim(CStr(odrSource("APSNPRFSTR")))
            End If

            If Not IsDBNull(odrSource("APSNPRFCTY")) Then
                witBCity = Trim(CStr(odrSource("APSNPRFCTY")))
            End If

            If Not IsDBNull(odrSource("APSNPRFST")) Then
                witBState = Trim(CStr(odrSource("APSNPRFST")))
                witBStateId = GlobalMethods.GetStateID(conDest, witBState)
            End If

            'Zip
            If Not IsDBNull(odrSource("APSNPRZIP")) Then
                witBZip = Trim(CStr(odrSource("APSNPRZIP")))
            End If

            ' This record is written only when there is a name.
            If Not String.IsNullOrEmpty(witBFullName) Then
                ' Unlike the two witnesses, this check uses witBFullName, the unsplit text. So
                ' "DOE," still writes a row, with last name "DOE" and an empty first name.
                strSqlWIT = "INSERT INTO MarriageWitnesses ([Name], [City], [State], [FirstName], [LastName], [Title], [Zip], [Street], [Type], [LicenseID]) VALUES (@Name, @City, @State, @FirstName, @LastName, @Title, @Zip, @Street, @Type, @LicenseID)"
                cmdDestination.CommandText = strSqlWIT
                cmdDestination.Parameters.Clear()
                cmdDestination.Parameters.AddWithValue("@Name", witBFullName)
                cmdDestination.Parameters.AddWithValue("@City", witBCity)
                cmdDestination.Parameters.AddWithValue("@State", witBStateId)
                cmdDestination.Parameters.AddWithValue("@FirstName", witBFirstName)
                cmdDestination.Parameters.AddWithValue("@LastName", witBLastName)
                cmdDestination.Parameters.AddWithValue("@Title", witBTitle)
                cmdDestination.Parameters.AddWithValue("@Zip", witBZip)
                cmdDestination.Parameters.AddWithValue("@Street", witBStreet)
                cmdDestination.Parameters.AddWithValue("@Type", 4)
                cmdDestination.Parameters.AddWithValue("@LicenseID", marrLicenseId)
                cmdDestination.ExecuteNonQuery()
                cmdDestination.Parameters.Clear()
            End If

        Loop

        ' The reader is closed only after the last row. A closing log entry with document id 0
        ' marks the end of the section.
        odrSource.Close()
        GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished amended marriage licenses", "Conversion", "End section")

        ' Only the two commands are disposed. The source and destination connections stay open for
        ' the caller.
        cmdSource.Dispose()
        cmdDestination.Dispose()
    End Sub

End Module
