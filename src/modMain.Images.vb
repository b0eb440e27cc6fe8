' Copies or moves page images into the destination's Images tree under the resource_path option
' and records each page through DataController.Images, plus routines that gather redaction boxes,
' split multi-page TIFFs and delete source files. Every routine reads its work list through the
' source ODBC connection and looks things up on the destination connection, so both must already
' be open. Folders, start document, department and copy mode all come from frmMain controls. Both
' Dorvevo routines take INDEX.TXT rows after the start document. SplitDorvevoTiffs splits into one
' folder per document, while ConvertImagesDorvevoOriginal splits into a shared SplitImages folder,
' sets iActualPageCount from it and moves the pages.
Imports System.IO
Imports System.Data.Odbc
Imports ConversionStorage

Partial Module modMain

    ''' <summary>
    ''' The pages split for the current document; ConvertImagesDorvevoOriginal takes this as its page
    ''' count, whatever GetDocPageCount returns.
    ''' </summary>
    Friend iActualPageCount As Integer

    ''' <summary>
    ''' Turns each redaction row into a box with X1 = Xpos, X2 = Xpos + Width, Y1 = YPos and Y2 =
    ''' YPos + Height, so Xpos 100 with Width 40 gives X1 100 and X2 140. The boxes from all
    ''' documents and pages are gathered in dtRedactions. For each row it also looks up the page's
    ''' RelativePath and FileName in Images, keyed by the value GetKeyId returns and the row's Page.
    ''' </summary>
    Public Sub ConvertERRedactions(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim adpt As New OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        ' With As New on a list of names, dtData and dtRedactions each get their own new
        ' DataTable.
        Dim dtData, dtRedactions As New DataTable
        Dim lngTotRecs As Integer
        Dim strSQL, strImagePath As String
        Dim strSrcFile As String = frmMain.txtDataFile.Text
        Dim strTiffPath As String
        Dim strLastImageName As String = String.Empty
        Dim intPgCount As Integer
        Dim strLastFilePath As String = String.Empty
        intPgCount = 0

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' Columns added without a type hold strings, so the integer corners are stored as their
        ' text.
        dtRedactions.Columns.Add("X1")
        dtRedactions.Columns.Add("X2")
        dtRedactions.Columns.Add("Y1")
        dtRedactions.Columns.Add("Y2")

        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' If resource_path has no row, ExecuteScalar returns Nothing and the concatenation leaves
        ' just \Images\, a path from the root of the current drive.
        strImagePath = cmdDest.ExecuteScalar & "\Images\"

        'get a data table of the data to import
        strSQL = "SELECT * FROM [JalleMexRedactionData.txt] ORDER BY [InternalId], [Page]"
        cmdSrc.CommandText = strSQL
        adpt.SelectCommand = cmdSrc
        ' dtData is filled only to count rows; the rows are then read again through a reader on
        ' the same command, so the query runs twice.
        adpt.Fill(dtData)

        lngTotRecs = dtData.Rows.Count
        strLastImageName = String.Empty
        Dim strInternalId As String = String.Empty
        Dim lngDocID As Integer
        Dim strImageName As String
        Dim lngPgNum, intXPos, intYPos, intWidth, intHeight, intX2, intY2 As Integer

        rdrSrc = cmdSrc.ExecuteReader

        Do While rdrSrc.Read
            strInternalId = Trim(rdrSrc("InternalId"))
            ' Appending an empty string turns a DBNull field into empty text, which Val reads as
            ' 0, so a missing coordinate becomes 0 instead of raising an error.
            intXPos = Val(rdrSrc("Xpos") & "")
            intYPos = Val(rdrSrc("YPos") & "")
            intWidth = Val(rdrSrc("Width") & "")
            intHeight = Val(rdrSrc("Height") & "")
            intX2 = intXPos + intWidth
            intY2 = intYPos + intHeight

            'no need to create image directories, they exist
            lngDocID = GetKeyId(conDest, strInternalId)
            lngPgNum = Val(rdrSrc("Page") & "")
            Dim strSubFolder As String = String.Empty
            strSQL = "SELECT RelativePath FROM Images WHERE DocID = " & lngDocID & " AND PageNumber = " & lngPgNum
            cmdDest.CommandText = strSQL
            ' When no Images row matches the DocID and page, ExecuteScalar gives Nothing and & ""
            ' makes it empty, so the path falls back to the Images root.
            strSubFolder = cmdDest.ExecuteScalar & ""
            strTiffPath = strImagePath & strSubFolder
            ' Ensures a single trailing backslash so a file name can be appended directly.
            If Not strTiffPath.EndsWith("\") Then strTiffPath &= "\"

            'no need to create image files, they exist
            strImageName = String.Empty
            strSQL = "SELECT FileName FROM Images WHERE DocID = " & lngDocID & " AND PageNumber = " & lngPgNum
            cmdDest.CommandText = strSQL
            strImageName = cmdDest.ExecuteScalar & ""

            ' The same fields and formulas as at the top of the loop, so the stored box matches
            ' those values.
            intXPos = Val(rdrSrc("Xpos") & "")
            intYPos = Val(rdrSrc("YPos") & "")
            intWidth = Val(rdrSrc("Width") & "")
            intHeight = Val(rdrSrc("Height") & "")
            intX2 = intXPos + intWidth
            intY2 = intYPos + intHeight

            Dim dr As DataRow = dtRedactions.NewRow
            dr("X1") = intXPos
            dr("X2") = intX2
            dr("Y1") = intYPos
            dr("Y2") = intY2
            dtRedactions.Rows.Add(dr)

            ' Rows come ordered by InternalId then Page, so after the loop these hold the file and
            ' folder of the last page of the last document.
            strLastImageName = strImageName
            strLastFilePath = strTiffPath

        Loop
        rdrSrc.Close()

        cmdDest.Dispose()
        cmdSrc.Dispose()

    End Sub

    ''' <summary>
    ''' Copies or moves each .tif named in a row's semicolon-separated ImageID field to &lt;doc
    ''' number&gt;-&lt;page&gt;.tif and stores one Image record per listed file. The target folder
    ''' is &lt;department&gt;\&lt;year&gt;\&lt;month abbreviation&gt;\&lt;day&gt; under the Images
    ''' root, taken from the document's department and record date. radCopy overwrites, radCopySkip
    ''' keeps existing files, and any other choice moves the source.
    ''' </summary>
    Public Sub ConvertERImages(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdSrc2 As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim adpt As New OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim dtData As New DataTable
        Dim lngTotRecs, lngKeyID As Integer
        Dim strSQL, strImagePath As String
        Dim strTiffPath, strTiffName As String
        Dim strSrcFile As String = frmMain.txtDataFile.Text

        cmdSrc.Connection = conSrc
        cmdSrc2.Connection = conSrc
        cmdDest.Connection = conDest

        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        strImagePath = cmdDest.ExecuteScalar & "\Images\"

        ' The IS NOT NULL filter keeps the Split below from meeting a null, and rows whose
        ' InternalId holds the literal text internalId are dropped.
        strSQL = "SELECT [InternalId], [DocNum], [ImageID] FROM [" & strSrcFile & "] WHERE ImageId IS NOT NULL AND InternalId <> 'internalId' ORDER BY [InternalId]"
        cmdSrc.CommandText = strSQL
        adpt.SelectCommand = cmdSrc
        adpt.Fill(dtData)

        lngTotRecs = dtData.Rows.Count
        Dim strInternalId As String
        Dim aryLine() As String
        Dim strImageList, strImage As String
        rdrSrc = cmdSrc.ExecuteReader

        Do While rdrSrc.Read
            Dim strRelPath, strFilePath, strFileName, strDeptName As String
            Dim intDeptID As Integer
            strImage = frmMain.txtSrcImages.Text
            ' The unsplit list is kept only for the not-found log message.
            strImageList = rdrSrc("ImageID") & String.Empty
            ' A trailing or doubled semicolon gives an empty entry, which fails the .tif test and
            ' is logged as an invalid file name.
            aryLine = rdrSrc("ImageID").Split(";")

            'create image files
            strInternalId = rdrSrc("InternalId")
            lngKeyID = GetKeyId(conDest, strInternalId)
            intDeptID = 0
            strSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & lngKeyID
            cmdDest.CommandText = strSQL
            ' Val of the scalar text gives 0 when the document has no row or a null DepartmentID.
            intDeptID = Val(cmdDest.ExecuteScalar & "")
            strDeptName = GetDeptName(conDest, intDeptID)

            ' This number is the base of every destination file name for the document.
            strFileName = GetDocNumber(conDest, lngKeyID, intDeptID)
            ' A row whose InternalId yields no key above 0 is skipped with no log entry.
            If lngKeyID > 0 Then
                For Each strFilePath In aryLine
                    ' EndsWith here is case-sensitive, so a name ending in .TIF goes to the
                    ' invalid-entry log.
                    If strFilePath.EndsWith(".tif") Then
                        Dim strPgNum As String = String.Empty
                        Dim intPgNum As Integer
                        Dim dtRecv As Date

                        ' The page is the text between the last hyphen and the last dot:
                        ' ABC-003.tif gives 003, Val makes it 3, and padding makes it 0003. With
                        ' no hyphen LastIndexOf returns -1, so the whole stem is taken and a
                        ' non-numeric stem becomes page 0000.
                        strPgNum = strFilePath.Substring(strFilePath.LastIndexOf("-") + 1, strFilePath.LastIndexOf(".") - (strFilePath.LastIndexOf("-") + 1))
                        intPgNum = Val(strPgNum & "")
                        strPgNum = intPgNum.ToString
                        strPgNum = strPgNum.PadLeft(4, "0"c)
                        ' The record date is fetched for every listed file and chooses the day
                        ' folder.
                        dtRecv = GetRecordDate(conDest, lngKeyID)

                        ' In the format string each \\ is an escaped backslash, so the date part
                        ' becomes nested year, abbreviated month and day folders.
                        strRelPath = strDeptName & "\" & Format(dtRecv, "yyyy\\MMM\\dd")
                        strTiffPath = strImagePath & strRelPath

                        UpdateStatus("Converting images for doc " & strFileName, False)
                        strTiffName = strFileName & "-" & strPgNum & ".tif"
                        ' The source path is the txtSrcImages text joined to the entry with no
                        ' separator added, so one of them must supply the backslash.
                        If File.Exists(strImage & strFilePath) Then
                            If Not Directory.Exists(strTiffPath) Then Directory.CreateDirectory(strTiffPath)

                            If frmMain.radCopy.Checked Then
                                ' Only an existing target is wrapped in Try, so a failed overwrite
                                ' is logged and the loop goes on, while a failure copying to a new
                                ' target propagates.
                                If File.Exists(strTiffPath & "\" & strTiffName) Then
                                    Try
                                        File.Copy(strImage & strFilePath, strTiffPath & "\" & strTiffName, True)
                                    Catch ex As Exception
                                        frmMain.WriteLogEntry(strTiffName & " could not be overwritten: " & ex.Message)
                                    End Try
                                Else
                                    File.Copy(strImage & strFilePath, strTiffPath & "\" & strTiffName, True)
                                End If
                            ElseIf frmMain.radCopySkip.Checked Then
                                Try
                                    ' Without the overwrite flag File.Copy throws when the target
                                    ' exists; every exception here, whatever its cause, is logged
                                    ' as already existing.
                                    File.Copy(strImage & strFilePath, strTiffPath & "\" & strTiffName)
                                Catch ex As Exception
                                    frmMain.WriteLogEntry(strTiffName & " image file already exists")
                                End Try
                            Else
                                Try
                                    ' File.Move throws when the target exists and leaves the
                                    ' source in place; any failure is logged the same way.
                                    File.Move(strImage & strFilePath, strTiffPath & "\" & strTiffName)
                                Catch ex As Exception
                                    frmMain.WriteLogEntry(strTiffName & " image file already exists")
                                End Try
                            End If
                        Else
                            ' The message carries the whole ImageID list, not just this entry.
                            frmMain.WriteLogEntry(strFileName & "> File not found: " & strImageList)
                        End If

                        ' The record is stored whether or not the file step above found, copied or
                        ' moved anything.
                        Try
                            Dim objImage As New Domain.Image
                            With objImage
                                .DocID = lngKeyID
                                .RelativePath = strRelPath
                                .FileName = strTiffName
                                .PageNumber = intPgNum
                            End With
                            DataController.Images.StoreImage(objImage)
                        Catch ex As Exception
                            frmMain.WriteLogEntry(strTiffName & " exception occurred working with image: " & ex.Message)
                        End Try

                    Else
                        ' The entry is logged under the Images section with DocID and document
                        ' number, as both source path and message text.
                        WriteConversionLog(lngKeyID, strFileName, strFilePath, String.Empty, String.Empty, strFilePath & " is not a valid image file name", "Invalid file name", "Images", "Invalid Entry")
                    End If
                Next
            End If

        Loop

    End Sub
    ''' <summary>
    ''' Deletes from the source image folder each file named in INDEX.TXT for documents that sort
    ''' before the start document, or for every listed document when no start document is set. Only
    ''' the part of FileName after the last backslash is used, so every file is looked up directly
    ''' in the source folder.
    ''' </summary>
    Public Sub ClearImageFiles(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim adpt As OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim dt As DataTable
        Dim lngTotRecs As Integer
        Dim strImagePath As String = frmMain.txtSrcImages.Text & "\"
        Dim strSQL As String
        Dim tiff As New ZENRATORImaging.TIFFUtility
        Dim strSuppFile As String

        adpt = New Odbc.OdbcDataAdapter
        dt = New DataTable

        Dim strDoc As String
        Dim strWhere As String = String.Empty
        Dim strDocNumber, strFilePath, strImageName As String

        strDoc = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strDoc) Then
            ' This uses < where the Dorvevo routines use >, so it clears documents before the
            ' start document while they handle those after it; the start document itself matches
            ' neither.
            strWhere = " WHERE DocNumber < ?"
            ' The ? placeholder is positional in ODBC, and because the same command serves both
            ' the Fill and the reader, both see the filter.
            cmdSrc.Parameters.Add("DocNumber", OdbcType.VarChar).Value = strDoc
        End If

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        mWarning = False

        strSuppFile = "INDEX.TXT"

        'create image files
        strSQL = "SELECT DISTINCT * FROM [" & strSuppFile & "]" & strWhere & " ORDER BY DocNumber"
        ' DISTINCT drops only fully identical rows; a file named on two distinct rows is handled
        ' once, as the second pass finds it gone.
        cmdSrc.CommandText = strSQL
        adpt.SelectCommand = cmdSrc
        adpt.Fill(dt)

        lngTotRecs = dt.Rows.Count
        rdrSrc = cmdSrc.ExecuteReader()

        Do While rdrSrc.Read
            strImageName = String.Empty
            strFilePath = String.Empty
            strDocNumber = String.Empty

            If Not IsDBNull(rdrSrc("DocNumber")) Then
                strDocNumber = Trim(rdrSrc("DocNumber"))
            End If

            If Not IsDBNull(rdrSrc("FileName")) Then
                strImageName = Trim(rdrSrc("FileName"))
                If strImageName.Contains("\") Then
                    ' Keeps the text after the last backslash, so IMG\0001\A.TIF becomes A.TIF.
                    strImageName = strImageName.Substring(strImageName.LastIndexOf("\") + 1, strImageName.Length - (strImageName.LastIndexOf("\") + 1))
                End If
                strFilePath = strImagePath & strImageName
            End If

            UpdateStatus("Clearing images for doc " & strDocNumber, False)
            ' A null FileName leaves the path empty, File.Exists returns False and nothing is
            ' deleted; a missing file is passed over silently.
            If File.Exists(strFilePath) Then
                File.Delete(strFilePath)
            End If

        Loop
        rdrSrc.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' For each INDEX.TXT row after the start document, finds the document in the chosen
    ''' department, splits its multi-page TIFF into the shared SplitImages folder, then moves each
    ''' page named &lt;doc&gt;-NNNN.tif into the dated department folder and stores an Image record.
    ''' A document that already has any Images row, or none found, is logged as an orphan instead.
    ''' </summary>
    Public Sub ConvertImagesDorvevoOriginal(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim adpt As OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim dt As DataTable
        Dim lngTotRecs, lngDepID As Integer
        Dim strTempTiffPath, strImagePath As String
        Dim strImage As String = frmMain.txtSrcImages.Text & "\"
        Dim strSQL, strRelPath, strTiffPath As String
        Dim tiff As New ZENRATORImaging.TIFFUtility
        Dim strFile As String
        Dim strSuppFile As String

        adpt = New Odbc.OdbcDataAdapter
        dt = New DataTable

        Dim strDoc As String
        Dim strWhere As String = String.Empty
        Dim strDocNumber, strFilePath, strImageName, strFileName, strDeptName As String
        Dim strImageType As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        mWarning = False

        'Get the image path from Options
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        strImagePath = cmdDest.ExecuteScalar & "\Images\"

        ' String.Concat with an empty string gives empty text rather than Nothing; the name feeds
        ' both the department lookup and the first folder of every relative path.
        strDeptName = String.Concat(frmMain.cboDepartments.Text, String.Empty)
        lngDepID = GetDepartmentID(conDest, strDeptName)

        strTempTiffPath = String.Empty
        strDoc = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strDoc) Then
            strWhere = " WHERE DocNumber > ?"
            cmdSrc.Parameters.Add("DocNumber", OdbcType.VarChar).Value = strDoc
        End If

        ' Every document splits into this one folder, so pages are told apart only by the
        ' document-number prefix, and unmoved files from earlier runs also count toward
        ' iActualPageCount.
        strTempTiffPath = strImage & "SplitImages\"
        ' strFilePath is the same split folder, and it is the folder scanned for pages in the loop
        ' below.
        strFilePath = strTempTiffPath
        If Not Directory.Exists(strTempTiffPath) Then
            Directory.CreateDirectory(strTempTiffPath)
        End If

        strSuppFile = "INDEX.TXT"

        'create image files
        strSQL = "SELECT DISTINCT * FROM [" & strSuppFile & "]" & strWhere & " ORDER BY DocNumber"
        cmdSrc.CommandText = strSQL
        adpt.SelectCommand = cmdSrc
        adpt.Fill(dt)

        lngTotRecs = dt.Rows.Count
        rdrSrc = cmdSrc.ExecuteReader()

        Do While rdrSrc.Read
            Dim lngDocID, lngExistingImagesInDb As Integer
            Dim strTempTiffName As String
            strImageName = String.Empty
            strTempTiffName = String.Empty
            strDocNumber = String.Empty
            strFileName = String.Empty
            lngDocID = 0
            strImageType = String.Empty
            If Not IsDBNull(rdrSrc("ImageType")) Then
                strImageType = Trim(rdrSrc("ImageType"))
            End If
            If Not IsDBNull(rdrSrc("DocNumber")) Then
                strFileName = Trim(rdrSrc("DocNumber"))
                ' Except for MARLIC and MARAPP rows, a numeric DocNumber passes through a Double,
                ' so 000123 becomes 123; this normalised text is what the document lookup and the
                ' page file names use.
                If Not (strImageType = "MARLIC" Or strImageType = "MARAPP") Then
                    If IsNumeric(strFileName) Then
                        Dim dblDocNumber As Double = Val(strFileName & "")
                        strFileName = dblDocNumber.ToString
                    End If
                End If
            End If

            lngDocID = GetDocID(conDest, strFileName, lngDepID)
            strSQL = "SELECT ImageID FROM Images WHERE DocID = " & lngDocID
            cmdDest.CommandText = strSQL
            ' Val of the first ImageID is 0 only when the document has no Images row or that ID is
            ' null, and pages are converted only for a found document where it is 0.
            lngExistingImagesInDb = Val(cmdDest.ExecuteScalar & "")

            If Not IsDBNull(rdrSrc("FileName")) Then
                strImageName = Trim(rdrSrc("FileName"))
                If strImageName.Contains("\") Then
                    strImageName = strImageName.Substring(strImageName.LastIndexOf("\") + 1, strImageName.Length - (strImageName.LastIndexOf("\") + 1))
                End If
            End If
            UpdateStatus("Converting images for doc " & strFileName, False)

            'add tiff to database and filename to table
            If lngDocID > 0 AndAlso lngExistingImagesInDb = 0 Then
                Dim dtRecv As Date
                dtRecv = GetRecordDate(conDest, lngDocID)

                strRelPath = strDeptName & "\" & Format(dtRecv, "yyyy\\MMM\\dd")

                strTiffPath = strImagePath & strRelPath
                If Not Directory.Exists(strTiffPath) Then Directory.CreateDirectory(strTiffPath)

                If File.Exists(strImage & strImageName) Then
                    ' With the source file missing nothing is split, yet the loop still runs over
                    ' any matching pages already in the split folder.
                    tiff.SplitMultiPageTiff(strImage & strImageName, strFileName, strTempTiffPath)
                End If

                Dim intPgCount As Integer = GetDocPageCount(conDest, lngDocID)
                ' Counts files matching <doc>-*.tif in the shared folder, so 123-0001.tif through
                ' 123-0003.tif give 3.
                iActualPageCount = Directory.GetFiles(strTempTiffPath, strFileName & "-*.tif").Length
                Dim intPgNum As Integer
                ' Starts at 1 and becomes 2 at the first matched page of a MARAPP row; it is never
                ' reset between pages.
                Dim intImageType As Integer = 1
                ' If GetDocPageCount returns 5 and 3 pages were split, the loop runs 1 to 3; if it
                ' returns 2, the loop still runs 1 to 3.
                If intPgCount < iActualPageCount Then
                    intPgCount = iActualPageCount
                ElseIf intPgCount > iActualPageCount Then
                    intPgCount = iActualPageCount
                End If
                Dim tifdir As New System.IO.DirectoryInfo(strFilePath)
                Dim lngFileCount As Integer = 0

                For x = 1 To intPgCount
                    ' Page 7 of document 123 is expected as 123-0007.tif; a split file named any
                    ' other way is never moved.
                    strFile = strFileName & "-" & x.ToString.PadLeft(4, "0"c) & ".tif"
                    intPgNum = x

                    Dim f As FileInfo
                    ' The folder is listed again for every page, and the name test below is an
                    ' exact, case-sensitive match.
                    Dim colFiles() As FileInfo = tifdir.GetFiles("*.*", SearchOption.TopDirectoryOnly)

                    For Each f In colFiles
                        If f.Name = strFile Then
                            lngFileCount += 1

                            If strImageType = "MARAPP" Then
                                intImageType = 2
                            End If

                            ' If the file is gone between listing and move, the move is skipped
                            ' but the record below is still stored.
                            If File.Exists(f.FullName) Then
                                ' Every matched page of a MARLIC row targets <doc>-0002.tif as
                                ' page 2, so after the first one the move meets an existing file,
                                ' is logged, and that page gets no record.
                                If strImageType = "MARLIC" Then
                                    strFile = strFileName & "-0002.tif"
                                    intPgNum = 2
                                End If
                                ' A failed move is logged, and the page gets no image record.
                                Try
                                    File.Move(f.FullName, strTiffPath & "\" & strFile)
                                Catch ex As Exception
                                    WriteConversionLog(lngDocID, strFileName, f.FullName, strTiffPath & "\" & strFile, ex.Message, String.Empty, "Exception occurred moving image file", ConversionSections.Images.ToString, "Exception")
                                    Exit For
                                End Try
                            End If

                            Dim objImage As New Domain.Image
                            With objImage
                                .DocID = lngDocID
                                .RelativePath = strRelPath
                                .FileName = strFile
                                .PageNumber = intPgNum
                                .ImageTypeID = intImageType
                            End With

                            Try
                                ' A failed store is logged with the inner exception text, and the
                                ' moved file stays in the destination with no record.
                                DataController.Images.StoreImage(objImage)
                            Catch ex As Exception
                                WriteConversionLog(lngDocID, strFileName, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing image record", ConversionSections.Images.ToString, "Exception")
                            End Try

                            ' Runs once for each stored MARLIC page and sets RecordedDocID to the
                            ' same DocID the row is keyed by.
                            If strImageType = "MARLIC" Then
                                'A marriage license has two docID's, set the RecordedDocID
                                strSQL = "UPDATE MarriageLicenses SET RecordedDocID = " & lngDocID & " WHERE DocID = " & lngDocID
                                cmdDest.CommandText = strSQL
                                cmdDest.ExecuteNonQuery()
                            End If

                            ' Ends the folder scan once the expected name is found, as only one
                            ' file can carry it.
                            Exit For
                        End If
                    Next
                Next
            Else
                ' DocID 0 is logged here even when a document was found but already had images.
                WriteConversionLog(0, strFileName, strImageName, String.Empty, String.Empty, String.Empty, "No document for image file", ConversionSections.Images.ToString, "Orphan")
            End If

        Loop
        rdrSrc.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Splits the multi-page TIFF of each INDEX.TXT row after the start document into a folder
    ''' named after the normalised document number, inside the source image folder. It also reads
    ''' resource_path and the department ID on the destination connection, but the split uses only
    ''' source paths, and nothing is written to the database.
    ''' </summary>
    Public Sub SplitDorvevoTiffs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim adpt As OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim dt As DataTable
        Dim lngTotRecs, lngDepID As Integer
        Dim strTempTiffPath, strImagePath As String
        Dim strImage As String = frmMain.txtSrcImages.Text & "\"
        Dim strSQL, strTiffPath As String
        Dim tiff As New ZENRATORImaging.TIFFUtility
        Dim strSuppFile As String

        adpt = New Odbc.OdbcDataAdapter
        dt = New DataTable

        Dim strDoc As String
        Dim strWhere As String = String.Empty
        Dim strDocNumber, strImageName, strDeptName As String
        Dim strImageType As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        mWarning = False

        'Get the image path from Options
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        strImagePath = cmdDest.ExecuteScalar & "\Images\"

        strDeptName = String.Concat(frmMain.cboDepartments.Text, String.Empty)
        lngDepID = GetDepartmentID(conDest, strDeptName)

        strTempTiffPath = String.Empty
        strDoc = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strDoc) Then
            strWhere = " WHERE DocNumber > ?"
            cmdSrc.Parameters.Add("DocNumber", OdbcType.VarChar).Value = strDoc
        End If

        strSuppFile = "INDEX.TXT"

        'create image files
        strSQL = "SELECT DISTINCT * FROM [" & strSuppFile & "]" & strWhere & " ORDER BY DocNumber"
        cmdSrc.CommandText = strSQL
        adpt.SelectCommand = cmdSrc
        adpt.Fill(dt)

        lngTotRecs = dt.Rows.Count
        rdrSrc = cmdSrc.ExecuteReader()

        Do While rdrSrc.Read
            Dim lngDocID As Integer
            strImageName = String.Empty
            strDocNumber = String.Empty
            lngDocID = 0
            strImageType = String.Empty
            If Not IsDBNull(rdrSrc("ImageType")) Then
                strImageType = Trim(rdrSrc("ImageType"))
            End If
            If Not IsDBNull(rdrSrc("DocNumber")) Then
                strDocNumber = Trim(rdrSrc("DocNumber"))
                ' This is the same normalisation as in ConvertImagesDorvevoOriginal, so the
                ' folder and page names made here follow the normalised number.
                If Not (strImageType = "MARLIC" Or strImageType = "MARAPP") Then
                    If IsNumeric(strDocNumber) Then
                        Dim dblDocNumber As Double = Val(strDocNumber & "")
                        strDocNumber = dblDocNumber.ToString
                    End If
                End If
            End If
            If Not IsDBNull(rdrSrc("FileName")) Then
                strImageName = Trim(rdrSrc("FileName"))
                If strImageName.Contains("\") Then
                    strImageName = strImageName.Substring(strImageName.LastIndexOf("\") + 1, strImageName.Length - (strImageName.LastIndexOf("\") + 1))
                End If
            End If

            ' A null DocNumber leaves the name empty, so the split targets the source image folder
            ' itself.
            strTiffPath = strImage & strDocNumber & "\"

            strTempTiffPath = strTiffPath
            If Not Directory.Exists(strTiffPath) Then
                Directory.CreateDirectory(strTiffPath)
            End If

            UpdateStatus("Splitting multi-page image files for doc " & strDocNumber, False)
            ' Rows with a null FileName or a missing file still get their document folder but
            ' split nothing.
            If File.Exists(strImage & strImageName) Then
                tiff.SplitMultiPageTiff(strImage & strImageName, strDocNumber, strTempTiffPath)
            End If

        Loop
        rdrSrc.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

End Module
