' Moves document page images from a source folder into the destination image store and registers
' each page in the Images table. It also runs two one-off data passes: one sets title brand fields
' from damage letters, and one encrypts marriage-party SSNs. Each routine reads a source result
' set twice, first with a data adapter to get a row count and then with a reader to walk the rows.
' A single SqlCommand on the destination connection is reused for every lookup and update. Options
' come from frmMain controls, and both connections must already be open because commands run on
' them directly.
Imports System.IO
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports RalreTro.CSAImaging
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports System.IO.IsolatedStorage
Imports System.Deployment
Imports System.Deployment.Application
Partial Module modMain


    ''' <summary>
    ''' Walks the index rows in DocNumber order and copies or moves every file in the document's
    ''' source folder. The files go into
    ''' Images\&lt;department&gt;\&lt;year&gt;\&lt;month&gt;\&lt;day&gt; under the resource path.
    ''' Each page that is not already recorded gets an Images row, and page-count mismatches, failed
    ''' moves and orphan index rows are written to the conversion log.
    ''' </summary>
    Public Sub ConvertImagesDorvevo(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim SplitCmd As New OdbcCommand
        Dim BCmd As New SqlCommand
        Dim SplitAdapter As OdbcDataAdapter
        Dim SplitReader As OdbcDataReader
        Dim SplitTable As DataTable
        Dim daDate As DateTime?
        Dim datRecord As DateTime
        Dim intCount As Integer
        Dim intDeptID As Integer
        Dim intDocID As Integer
        Dim intImageKey As Integer
        Dim intImageType As Integer
        Dim intTotalDocs As Integer

        Dim strDepFolder As String
        Dim strDest As String
        Dim strDocNumber As String
        Dim strFileName As String
        Dim strImageFolder As String
        Dim strImageType As String
        Dim strSelect As String
        Dim strSrc As String
        Dim strStartDoc As String
        Dim strStartDocSel As String
        Dim strDate As String

        Dim strImageBase As String = frmMain.txtSrcImages.Text & "\"
        Dim baseDir = frmMain.txtSrcImages.Text & "\"
        Dim imgUtil As New TIFFUtility
        Dim strPath As String
        Dim strTitleNum As String

        SplitAdapter = New OdbcDataAdapter
        SplitTable = New DataTable

        'set up commmands
        SplitCmd.Connection = conSrc
        BCmd.Connection = conDest
        mWarning = False

        'get resource path
        strSelect = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        BCmd.CommandText = strSelect
        ' The destination root is the Options value for resource_path with \Images\ appended. With
        ' no such row the result is only "\Images\", which is rooted at the current drive.
        strImageFolder = BCmd.ExecuteScalar & "\Images\"
        strDepFolder = frmMain.cboDepartments.Text & String.Empty
        ' The selected department text does two jobs: it looks up the DeptID used to find
        ' documents, and it becomes the first folder level under the image root.
        intDeptID = GetDepartmentID(conDest, strDepFolder)
        strStartDocSel = String.Empty

        strStartDoc = frmMain.txtStartDoc.Text

        If Not String.IsNullOrEmpty(strStartDoc) Then
            ' The start value resumes a run: only rows whose DocNumber sorts after it are read. It
            ' is quoted through SqlSafe because it is spliced into the query text.
            strStartDocSel = " WHERE DocNumber > '" & SqlSafe(strStartDoc) & "'"
        End If

        strDate = frmMain.txtDate.Text
        ' DateValue raises an error when the date box cannot be read as a date, which ends the
        ' method before any file is touched.
        daDate = DateValue(strDate)

        ' DISTINCT drops index rows that repeat every column. ORDER BY keeps processing in the
        ' same order the start-document filter relies on.
        strSelect = "SELECT DISTINCT * FROM [INDEX.TXT]" & strStartDocSel & " ORDER BY DocNumber"

        SplitCmd.CommandText = strSelect
        SplitAdapter.SelectCommand = SplitCmd
        ' Fill runs the query once so intTotalDocs holds the row count; ExecuteReader below runs
        ' it again to stream the rows.
        SplitAdapter.Fill(SplitTable)

        intTotalDocs = SplitTable.Rows.Count
        SplitReader = SplitCmd.ExecuteReader

        Do While SplitReader.Read
            strTitleNum = String.Empty
            strDocNumber = String.Empty
            intDocID = 0
            strImageType = String.Empty

            If Not IsDBNull(SplitReader("ImageType")) Then
                strImageType = Trim(SplitReader("ImageType"))
            End If

            If Not IsDBNull(SplitReader("DocNumber")) Then
                strDocNumber = Trim(SplitReader("DocNumber"))
                ' Numeric DocNumbers lose leading zeros, so "000123" becomes "123". MARLIC and
                ' MARAPP numbers go through Val and are padded to eight digits, so "123" becomes
                ' "00000123". A non-numeric MARLIC value becomes "00000000".
                If strImageType <> "MARLIC" And strImageType <> "MARAPP" Then
                    If IsNumeric(strDocNumber) = True Then
                        strDocNumber = Val(strDocNumber & "").ToString
                    End If
                Else
                    strDocNumber = Val(strDocNumber & "").ToString.PadLeft(8, "0"c)
                End If
            End If

            ' Each document's pages are expected in a folder under the source base that is named
            ' by the normalized DocNumber.
            strSrc = strImageBase & strDocNumber

            If strImageType <> "MARLIC" Then
                ' MARLIC rows look up the document under the number with "ML" appended, for
                ' example "00000123ML". All other types use the number as it is.
                intDocID = GetDocID(conDest, strDocNumber, intDeptID)
            Else
                intDocID = GetDocID(conDest, strDocNumber & "ML", intDeptID)
            End If

            UpdateStatus("Converting images for doc " & strDocNumber, False)

            If intDocID > 0 Then
                datRecord = GetRecordDate(conDest, intDocID)
                ' Format turns each \\ into a literal backslash. The record date therefore yields
                ' nested folders for the year, the abbreviated month name and the two-digit day.
                strPath = strDepFolder & "\" & Format(datRecord, "yyyy\\MMM\\dd")
                strDest = strImageFolder & strPath
                If Not Directory.Exists(strDest) Then
                    Directory.CreateDirectory(strDest)
                End If

                ' The page count stored for the document is compared after the loop with the
                ' number of files found in the folder.
                intCount = GetDocPageCount(conDest, intDocID)
                intImageType = 1

                Dim curDir = New DirectoryInfo(strSrc)
                Dim intFileCount As Integer = 0
                Dim intPgNum As Integer = 0
                Dim strPageTemp As String
                If Directory.Exists(strSrc) Then
                    For Each strFile As FileInfo In curDir.GetFiles("*.*", SearchOption.TopDirectoryOnly)
                        strPageTemp = String.Empty
                        strFileName = strFile.Name
                        ' The page number is the four characters after the first hyphen, so
                        ' "123-0002.tif" gives 2. With no hyphen the first four characters are
                        ' used. A name too short for four characters makes Substring throw, and
                        ' nothing here catches it.
                        strPageTemp = strFileName.Substring(strFileName.IndexOf("-") + 1, 4)
                        intPgNum = Val(strPageTemp & "")
                        ' The file is counted before any copy or move, so a file whose move fails
                        ' still counts toward the mismatch check below.
                        intFileCount = intFileCount + 1
                        If strImageType = "MARAPP" Then
                            ' Once a MARAPP file is seen, image type 2 is used for its pages;
                            ' every other type keeps 1.
                            intImageType = 2
                        End If
                        If IO.File.Exists(strFile.FullName) Then
                            If strImageType = "MARLIC" Then
                                ' Every file in a MARLIC folder is given the same destination
                                ' name, ending in ML-0001.tif.
                                strFileName = strDocNumber & "ML-0001.tif"
                            End If
                            ' Copy overwrites. Copy-skip leaves an existing destination file
                            ' alone, because File.Copy without overwrite throws and the error is
                            ' swallowed. A failed move leaves the source in place, is logged, and the
                            ' page gets no image record.
                            If frmMain.radCopy.Checked = True Then
                                If IO.File.Exists(strDest & "\" & strFileName) Then
                                    Try
                                        File.Copy(strFile.FullName, strDest & "\" & strFileName, True)
                                    Catch ex As Exception
                                    End Try
                                Else
                                    File.Copy(strFile.FullName, strDest & "\" & strFileName, True)
                                End If
                            ElseIf frmMain.radCopySkip.Checked = True Then
                                Try
                                    File.Copy(strFile.FullName, strDest & "\" & strFileName)
                                Catch ex As Exception
                                End Try
                            Else
                                Try
                                    File.Move(strFile.FullName, strDest & "\" & strFileName)
                                Catch ex As Exception
                                    WriteConversionLog(intDocID, strDocNumber, strFile.FullName, strDest & "\" & strFileName, ex.Message, String.Empty, "Exception occurred moving image file", ConversionSections.Images.ToString, "Exception")
                                    Continue For
                                End Try
                            End If
                        End If

                        'check for duplicates
                        strSelect = "SELECT ImageID FROM Images WHERE DocID = " & intDocID & " AND PageNumber = " & intPgNum
                        BCmd.CommandText = strSelect
                        ' Concatenating with "" turns a missing row (Nothing) into an empty
                        ' string, and Val makes that 0. So zero means no image is yet recorded for
                        ' this DocID and page.
                        intImageKey = Val(BCmd.ExecuteScalar & "")

                        ' The record is registered even if a copy above failed.
                        If intImageKey = 0 Then
                            'only save the record for the first time
                            Dim NewImg = New Image
                            With NewImg
                                .DocID = intDocID
                                .RelativePath = strPath
                                .FileName = strFileName
                                .PageNumber = intPgNum
                                .ImageTypeID = intImageType
                            End With

                            Try
                                DataController.Images.StoreImage(NewImg)
                            Catch ex As Exception
                                WriteConversionLog(intDocID, strDocNumber, String.Empty, String.Empty,
                                                   ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString),
                                                   "Exception occurred writing image record", ConversionSections.Images.ToString, "Exception")

                            End Try
                            If strImageType = "MARLIC" Then
                                ' After a MARLIC page is registered, the license row whose DocID
                                ' matches gets RecordedDocID set to that same DocID.
                                strSelect = "UPDATE MarriageLicenses SET RecordedDocID = " & intDocID & " WHERE DocID = " & intDocID
                                BCmd.CommandText = strSelect
                                BCmd.ExecuteNonQuery()
                            End If

                        End If
                    Next
                    ' A mismatch in either direction only adds an "Image Count" log entry; the
                    ' pages already processed stay in place.
                    If intCount > intFileCount Then
                        WriteConversionLog(intDocID, strDocNumber, String.Empty, String.Empty, String.Empty,
                                           "Document Pages " & intCount & " is more than image files found " & intFileCount,
                                           "Images count not correct", ConversionSections.Images.ToString, "Image Count")
                    ElseIf intFileCount > intCount Then
                        WriteConversionLog(intDocID, strDocNumber, String.Empty, String.Empty, String.Empty,
                                           "Document Pages " & intCount & " is less than image files found " & intFileCount,
                                           "Images count not correct", ConversionSections.Images.ToString, "Image Count")
                    End If
                    ' In move mode a folder is emptied as its files move, so it is removed.
                    ' GetFiles counts only files, and Delete without recursion raises an error if
                    ' subfolders remain.
                    If curDir.GetFiles().Count = 0 Then
                        curDir.Delete()
                    End If
                End If
            Else
                ' Index rows with no matching document are logged as orphans with DocID 0 and are
                ' not touched on disk.
                WriteConversionLog(0, strDocNumber, strTitleNum, String.Empty, String.Empty,
                           String.Empty, "No document for image file", ConversionSections.Images.ToString, "Orphan")
            End If
        Loop
        SplitReader.Close()
        ' The closing log entry marks the end of the images section.
        WriteConversionLog(0, "", "", "", "", "", "Finished images", "Conversion", "End section")
        SplitCmd.Dispose()
        BCmd.Dispose()

    End Sub
    ''' <summary>
    ''' Processes an index in which each row names one page file by its full Location and ties it to
    ''' a document through TransactionItemId. Each file goes to the department and date folder of
    ''' that document under a DocNumber-page name, and an Images row is stored for it. Problems go
    ''' to the form's log instead of the conversion log.
    ''' </summary>
    Public Sub ConvertImagesLW(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim SplitCmd As New OdbcCommand
        Dim BCmd As New SqlCommand
        Dim SplitAdapter As OdbcDataAdapter
        Dim SplitReader As OdbcDataReader
        Dim SplitTable As DataTable
        Dim intDeptID As Integer
        Dim intDocID As Integer
        Dim intTotalDocs As Integer
        Dim strDeptName As String
        Dim strDepFolder As String
        Dim strDest As String
        Dim strDocNumber As String
        Dim strImageFolder As String
        Dim strPath As String
        Dim strSelect As String
        Dim strImageBase As String = frmMain.txtSrcImages.Text & "\"

        SplitAdapter = New OdbcDataAdapter
        SplitTable = New DataTable

        'set up commmands
        SplitCmd.Connection = conSrc
        BCmd.Connection = conDest
        mWarning = False

        'get resource path
        strSelect = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        BCmd.CommandText = strSelect
        strImageFolder = BCmd.ExecuteScalar & "\Images\"
        strDepFolder = frmMain.cboDepartments.Text & String.Empty

        ' A SplitImages folder is created under the source base. strDest starts there but is
        ' replaced for every document processed below.
        Dim folder As String = strImageBase & "SplitImages\"
        strDest = folder

        If Not Directory.Exists(folder) Then
            Directory.CreateDirectory(folder)
        End If

        ' The index file is named with the source folder path directly in the FROM clause, rather
        ' than relying on the ODBC data source's default directory.
        strSelect = "SELECT * FROM " & strImageBase & "[INDEX.TXT]"

        SplitCmd.CommandText = strSelect
        SplitAdapter.SelectCommand = SplitCmd
        SplitAdapter.Fill(SplitTable)

        intTotalDocs = SplitTable.Rows.Count
        SplitReader = SplitCmd.ExecuteReader

        Dim strLocation As String
        Dim transId As String
        Do While SplitReader.Read
            Dim strImagePath As String = frmMain.txtSrcImages.Text & String.Empty
            ' A trailing backslash is added so the replacement below joins the folder and the
            ' remaining relative path correctly.
            If Not String.IsNullOrEmpty(strImagePath) AndAlso Not strImagePath.EndsWith("\") Then
                strImagePath = strImagePath & "\"
            End If
            strLocation = SplitReader("Location") & String.Empty
            ' The fixed server prefix stored in Location is swapped for the local source folder.
            ' Replace is case-sensitive, so a prefix written any other way is left unchanged.
            If Not String.IsNullOrEmpty(strImagePath) Then strLocation = strLocation.Replace("\\10.1.1.190\", strImagePath)
            transId = SplitReader("TransactionItemId").ToString
            ' GetKeyId maps the transaction item to a DocID; zero means no document, and the row
            ' is then skipped.
            intDocID = GetKeyId(conDest, transId)

            Dim pageStr = String.Empty
            Dim pagenumber = 0

            If Not IsDBNull(SplitReader("PageSequenceNumber")) Then
                pagenumber = Val(SplitReader("PageSequenceNumber") & "")
            End If

            pageStr = pagenumber.ToString
            ' A missing page sequence becomes 0. Padding to four digits gives names like "0007"
            ' for page 7 and "0000" for a null page.
            pageStr = pageStr.PadLeft(4, "0"c)
            strSelect = "SELECT DepartmentID FROM Documents WHERE DocID = " & intDocID
            BCmd.CommandText = strSelect
            ' The department is read from the document itself, not from the form selection. These
            ' lookups also run for a DocID of 0.
            intDeptID = Val(BCmd.ExecuteScalar & "")
            strDeptName = GetDeptName(conDest, intDeptID)
            strDocNumber = GetDocNumber(conDest, intDocID, intDeptID)
            Dim strFileDestName As String

            Dim daDate As DateTime
            If intDocID > 0 Then
                daDate = GetRecordDate(conDest, intDocID)
                strPath = strDeptName & "\" & Format(daDate, "yyyy\\MMM\\dd")
                strDest = strImageFolder & strPath
                UpdateStatus("Converting images for doc " & strDocNumber, False)
                ' The destination name is DocNumber, a hyphen and the padded page, for example
                ' "A100-0003.tif".
                strFileDestName = strDocNumber & "-" & pageStr & ".tif"
                If File.Exists(strLocation) Then

                    ' The dated folder is only created when the source file exists, so missing
                    ' sources leave no empty folders behind.
                    If Not Directory.Exists(strDest) Then
                        Directory.CreateDirectory(strDest)
                    End If
                    ' Copy overwrites; copy-skip treats any copy error as an existing file; move
                    ' logs any failure in the same way. The log text does not separate other
                    ' causes.
                    If frmMain.radCopy.Checked = True Then
                        If IO.File.Exists(strDest & "\" & strFileDestName) Then
                            Try
                                File.Copy(strLocation, strDest & "\" & strFileDestName, True)
                            Catch ex As Exception
                                frmMain.WriteLogEntry(strFileDestName & " could not be overwritten: " & ex.Message)
                            End Try
                        Else
                            File.Copy(strLocation, strDest & "\" & strFileDestName, True)
                        End If
                    ElseIf frmMain.radCopySkip.Checked = True Then
                        Try
                            File.Copy(strLocation, strDest & "\" & strFileDestName)
                        Catch ex As Exception
                            frmMain.WriteLogEntry(strFileDestName & " image file already exists")
                        End Try
                    Else
                        Try
                            File.Move(strLocation, strDest & "\" & strFileDestName)
                        Catch ex As Exception
                            frmMain.WriteLogEntry(strFileDestName & " image file already exists")
                        End Try
                    End If

                Else
                    frmMain.WriteLogEntry(strDocNumber & "> File not found: " & strLocation)
                End If
                ' The record is stored even when the source file was not found. Unlike
                ' ConvertImagesDorvevo, no lookup for an existing record happens here.
                Try
                    Dim NewImg = New Image
                    With NewImg
                        .DocID = intDocID
                        .RelativePath = strPath
                        .FileName = strFileDestName
                        .PageNumber = pagenumber
                    End With

                    ' ImageTypeID is left at whatever default the Image type gives it.
                    DataController.Images.StoreImage(NewImg)
                Catch ex As Exception
                    frmMain.WriteLogEntry(strFileDestName & " exception occurred working with image: " & ex.Message)
                End Try
            End If
        Loop
        SplitCmd.Dispose()
        BCmd.Dispose()

    End Sub


    ''' <summary>
    ''' Reads distinct title number and damage code pairs from the title CSV. It derives the key
    ''' under which Titles stores each title number, maps the damage letter to a numeric brand code,
    ''' and updates BrandAlpha and BrandCode on the matching Titles row.
    ''' </summary>
    Public Sub CorrectBrandCodes(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim SplitCmd As New OdbcCommand
        Dim BCmd As New SqlCommand
        Dim cmdImport As OleDbCommand
        Dim cnImport As OleDbConnection
        Dim SplitAdapter As New OdbcDataAdapter
        Dim ImportAdapter As New OleDbDataAdapter
        Dim SplitReader As OdbcDataReader
        Dim SplitTable As New DataTable
        Dim intDeptID, intRows As Integer
        Dim strTitleNum As String
        Dim strTitleKey As String
        Dim strSelect As String

        Dim intBrandCode As Integer
        Dim strWHERE As String
        Dim strData As String
        Dim strServer As String
        Dim strImportConnection As String


        strServer = frmMain.txtSrcServer.Text
        strData = frmMain.txtSrcData.Text


        ' The OLE DB connection uses Windows integrated security. Server and database come from
        ' the form, filled in by replacing the bracketed tokens.
        strImportConnection = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
        strImportConnection = Replace(strImportConnection, "[database]", strData)
        strImportConnection = Replace(strImportConnection, "[server]", strServer)

        cnImport = New OleDbConnection
        cnImport.ConnectionString = strImportConnection
        cnImport.Open()
        cmdImport = New OleDbCommand
        cmdImport.Connection = cnImport

        UpdateStatus("Clearing Title and Lien Data...", True)
        SplitCmd.Connection = conSrc
        BCmd.Connection = conDest


        'get ucc dept id
        strSelect = "SELECT DeptID FROM Departments WHERE DeptName = 'UCC'"
        BCmd.CommandText = strSelect
        ' A missing UCC department yields 0 through the Val of an empty string.
        intDeptID = Val(BCmd.ExecuteScalar & "")

        strWHERE = String.Empty
        Dim strStartTitle As String
        strStartTitle = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strStartTitle) Then
            ' The ODBC "?" marker is positional, so the single added parameter fills it. With an
            ' empty start box no parameter is added and every title is read.
            strWHERE = " WHERE TTL_TITLE_NBR > ?"
            SplitCmd.Parameters.Add("TTL_TITLE_NBR", OdbcType.VarChar).Value = strStartTitle
        End If

        UpdateStatus("Loading Titles for Lien Doc fix...", True)
        'get titles table
        strSelect = "SELECT DISTINCT TTL_TITLE_NBR, TTL_DMGE_CODE FROM TTLRTITLE.csv" & strWHERE
        SplitCmd.CommandText = strSelect
        SplitAdapter.SelectCommand = SplitCmd
        SplitAdapter.Fill(SplitTable)

        intRows = SplitTable.Rows.Count
        SplitReader = SplitCmd.ExecuteReader
        Dim strBrand As String
        Do While SplitReader.Read
            strTitleNum = SplitReader("TTL_TITLE_NBR")
            strTitleKey = String.Empty
            ' An 11-character title number drops its fourth character, so "ABC-1234567" becomes
            ' "ABC1234567". A title number of any other length gives no key, and its row is passed
            ' over.
            If strTitleNum.Length = 11 Then
                strTitleKey = strTitleNum.Substring(0, 3) & strTitleNum.Substring(4, 7)
            Else
                Continue Do
            End If
            strBrand = String.Empty


            If Not IsDBNull(SplitReader("TTL_DMGE_CODE")) Then
                strBrand = Trim(SplitReader("TTL_DMGE_CODE"))
            End If

            intBrandCode = 0

            ' Only D, F, H, J, R, S, V, C and X give non-zero codes. N, E, G, W, Y, an empty or
            ' null code, and any other value all give 0. For example, " S " is trimmed to "S" and
            ' gets 11.
            Select Case strBrand
                Case "D"
                    intBrandCode = 51
                Case "F"
                    intBrandCode = 1
                Case "H"
                    intBrandCode = 3
                Case "J"
                    intBrandCode = 8
                Case "N"
                    intBrandCode = 0
                Case "R"
                    intBrandCode = 9
                Case "S"
                    intBrandCode = 11
                Case "V"
                    intBrandCode = 5
                Case "C"
                    intBrandCode = 14
                Case "X"
                    intBrandCode = 99
                Case "E"
                    intBrandCode = 0
                Case "G"
                    intBrandCode = 0
                Case "W"
                    intBrandCode = 0
                Case "Y"
                    intBrandCode = 0
                Case Else
                    intBrandCode = 0
            End Select
            UpdateStatus("Updating Brand data for title " & strTitleKey, False)
            ' BrandAlpha receives the damage letter; strTitleKey is the title number used as the key.
            strSelect = "UPDATE Titles SET BrandAlpha = '" & SqlSafe(strBrand) & "', BrandCode = " & intBrandCode & " WHERE Number = '" & SqlSafe(strTitleKey) & "'"

            BCmd.CommandText = strSelect
            ' A key with no matching Titles row updates nothing and raises no error, so those
            ' titles pass silently.
            BCmd.ExecuteNonQuery()

        Loop
        ' The reader is closed before its command is disposed; cnImport is closed last.
        SplitReader.Close()

        SplitCmd.Dispose()
        BCmd.Dispose()
        cmdImport.Dispose()
        cnImport.Close()

    End Sub
    ''' <summary>
    ''' Reads marriage parties with a non-'0' SSN whose license was applied for before a fixed
    ''' cutoff. It reads them through a separate OLE DB connection built from the source server and
    ''' database boxes. Each SSN is encrypted and written back by PartyID through the destination
    ''' connection.
    ''' </summary>
    Public Sub EncryptMarriageSSN(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim SplitCmd As New OdbcCommand
        Dim BCmd As New SqlCommand
        Dim cmdImport As OleDbCommand
        Dim cnImport As OleDbConnection
        Dim SplitAdapter As New OdbcDataAdapter
        Dim ImportAdapter As New OleDbDataAdapter
        Dim ImportReader As OleDbDataReader
        Dim SplitTable As New DataTable
        Dim intRows As Integer
        Dim strSelect As String

        Dim strData As String
        Dim strServer As String
        Dim strImportConnection As String


        strServer = frmMain.txtSrcServer.Text
        strData = frmMain.txtSrcData.Text


        strImportConnection = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
        strImportConnection = Replace(strImportConnection, "[database]", strData)
        strImportConnection = Replace(strImportConnection, "[server]", strServer)

        cnImport = New OleDbConnection
        cnImport.ConnectionString = strImportConnection
        cnImport.Open()
        cmdImport = New OleDbCommand
        cmdImport.Connection = cnImport

        BCmd.Connection = conDest

        ' The cutoff is compared as a text date literal, so how it is read depends on the SQL
        ' Server session's date format.
        strSelect = "SELECT * FROM MarriageParties WHERE LicenseID IN (SELECT LicenseID From MarriageLicenses WHERE ApplicationDate < '10/13/2014') and SSN <> '0'"
        cmdImport.CommandText = strSelect
        ImportAdapter.SelectCommand = cmdImport
        ImportAdapter.Fill(SplitTable)

        intRows = SplitTable.Rows.Count
        ' As in the other routines, Fill only supplies the row count in intRows and the reader
        ' runs the query a second time.
        ImportReader = cmdImport.ExecuteReader
        Dim PartyId As Integer
        Dim ssn As String
        Dim encryptedSSN As String
        Do While ImportReader.Read
            PartyId = ImportReader("PartyID")
            ssn = ImportReader("SSN")
            encryptedSSN = String.Empty
            Dim lastname As String = String.Empty
            If Not IsDBNull(ImportReader("LastName")) Then
                lastname = Trim(ImportReader("LastName"))
            End If
            Dim sec As New DocuProSecUtil.Security
            ' A new Security object is made for each row, and Encrypt is called with the same
            ' fixed key string every time.
            encryptedSSN = sec.Encrypt(ssn, "ENCRYPTION_KEY_PLACEHOLDER")
            UpdateStatus("Encrypting SSN for marriage party " & lastname, False)
            ' The encrypted text is quoted through SqlSafe because it is spliced into the UPDATE.
            ' Rows are matched only by PartyID.
            strSelect = "UPDATE MarriageParties SET SSN = '" & SqlSafe(encryptedSSN) & "' WHERE Partyid = " & PartyId

            BCmd.CommandText = strSelect
            BCmd.ExecuteNonQuery()

        Loop
        ' The reader must be closed before cnImport is closed; the commands are disposed
        ' afterwards.
        ImportReader.Close()
        cnImport.Close()

        BCmd.Dispose()
        SplitCmd.Dispose()
        cmdImport.Dispose()

    End Sub

End Module
