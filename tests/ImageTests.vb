Imports System.IO

''' <summary>The image routines of modMain.Images and modMain.ImagesBrandCodesAndSSN: TIFF pages copied, moved or split into the
''' dated image tree under Options resource_path, and their Images rows.</summary>
Public Class ImageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own root, and NewDest stores it as resource_path. The routines therefore
    ''' file images under this root.
    ''' </summary>
    Private ReadOnly root As String = NewFolder()
    ''' <summary>
    ''' Built from NewDest's fixed values: the RECORDER department and RecDateTime 2015-03-04. These
    ''' give RECORDER/2015/Mar/04, the same folder the Images rows hold as RelativePath
    ''' RECORDER\2015\Mar\04.
    ''' </summary>
    Private ReadOnly dated As String = Path.Combine(root, "Images", "RECORDER", "2015", "Mar", "04")

    ' The window is shared: every test starts with the copy choice.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after every test, including one that failed after choosing radCopySkip or radMove.
        RalreTro.My.MyProject.Forms.frmMain.radCopy.Checked = True
    End Sub

    ''' <summary>A destination with the RECORDER department, resource_path at root, and documents
    ''' given as "number,pages[,legacy key]", recorded 2015-03-04.</summary>
    Private Function NewDest(ByVal ParamArray docs() As String) As String
        Dim seed As New List(Of String) From {"INSERT INTO Departments (DeptName) VALUES ('RECORDER')", "INSERT INTO Options VALUES ('resource_path', '" & root & "')"}
        ' The DocID (i + 1) assumes Documents numbers rows 1, 2, … in insertion order. For
        ' example, NewDest("455,1", "456,2") gives 456 DocID 2, the value asserted in its Images
        ' rows.
        For i = 0 To docs.Length - 1
            Dim d = docs(i).Split(","c)
            seed.Add("INSERT INTO Documents (DocNumber, RecDateTime, DepartmentID, Pages) VALUES ('" & d(0) & "', '2015-03-04', 1, " & d(1) & ")")
            ' Only documents with a third part get a ConversionKey row, which is how the ER and LW
            ' routines find them by legacy key; "455,1" gets none.
            If d.Length > 2 Then seed.Add("INSERT INTO ConversionKey (DocID, DocumentID) VALUES (" & (i + 1) & ", '" & d(2) & "')")
        Next
        Return NewDestination(seed.ToArray())
    End Function

    Private Shared Function Text(ByVal db As String, ByVal sql As String) As String
        ' Rows are joined by ";" and columns by "|". A NULL column prints as empty, so the stored
        ' image row in the redaction test ends with "|".
        Return String.Join(";", Rows(db, sql).Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    ''' <summary>A TIFF of n uncompressed 8x8 grey pages, page p filled with grey p * 40 (built by hand:
    ''' libgdiplus writes no multi-page TIFF).</summary>
    Private Shared Function Tiff(ByVal n As Integer) As Byte()
        ' The file is little-endian ("II", magic 42) and its first page directory sits at offset
        ' 8.
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        w.Write(New Byte() {&H49, &H49, 42, 0, 8, 0, 0, 0})
        For p = 1 To n
            ' Each page is a directory followed by its pixels. The pixel offset is the directory
            ' start plus 2 (entry count), 9 × 12 (entries) and 4 (next-directory link). For
            ' example, page 1 starts at 8, so data = 122 and page 2 starts at 186.
            Dim data = CInt(ms.Position) + 2 + 9 * 12 + 4
            ' The tags are in pairs (tag, value): width 8, height 8, 8 bits per sample, no
            ' compression, photometric 1, strip offset data, 1 sample per pixel, 8 rows per strip
            ' and 64 strip bytes.
            Dim tags = {256, 8, 257, 8, 258, 8, 259, 1, 262, 1, 273, data, 277, 1, 278, 8, 279, 64}
            w.Write(CUShort(9))
            For k = 0 To 17 Step 2
                ' Strip offset and byte count are written as LONG (type 4), the rest as SHORT
                ' (type 3), each with count 1. The value is always written as four bytes;
                ' little-endian order leaves a SHORT in the entry's first two bytes.
                w.Write(CUShort(tags(k))) : w.Write(CUShort(If(tags(k) = 273 OrElse tags(k) = 279, 4, 3))) : w.Write(1) : w.Write(tags(k + 1))
            Next
            ' Each page links to the next page's directory, which starts right after its 64 pixel
            ' bytes; 0 ends the chain on the last page.
            w.Write(If(p < n, data + 64, 0))
            ' Grey p * 40 means page 2 reads back as 80. From page 7 on, 280 no longer fits CByte,
            ' so n stays at 6 or below.
            w.Write(Enumerable.Repeat(CByte(p * 40), 64).ToArray())
        Next
        Return ms.ToArray()
    End Function

    ''' <summary>A new folder of TIFF files, each given as "path[:pages]" (one page unless told).</summary>
    Private Shared Function TiffFolder(ByVal ParamArray files() As String) As String
        Dim dir = NewFolder()
        For Each f In files
            Dim p = f.Split(":"c), file = Path.Combine(dir, p(0))
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            ' IO.File is named in full because the local file hides the File class here.
            IO.File.WriteAllBytes(file, Tiff(If(p.Length > 1, CInt(p(1)), 1)))
        Next
        Return dir
    End Function

    Private Function Files(ByVal folder As String) As String
        ' Returns only names, sorted and ";"-joined, so an existing empty folder gives "". A
        ' folder that does not exist throws instead, which makes the SplitImages assertion also
        ' check that the folder is there.
        Return String.Join(";", Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Function

    <Fact>
    Public Sub ERRedactionsRunToTheirEndAndStoreNothing()
        Dim dest = NewDest("2015000123,1,ER1")
        Exec(dest, "INSERT INTO Images (DocID, RelativePath, FileName, PageNumber) VALUES (1, 'RECORDER\2015\Mar\04', '2015000123-0001.tif', 1)")
        ' The redaction file holds one row for the keyed document and one for an unknown key with
        ' blank coordinates and a page the document lacks. The routine must still finish, leave
        ' the existing image row unchanged and log nothing.
        Dim src = NewFolder("JalleMexRedactionData.txt", "InternalId,Page,Xpos,YPos,Width,Height" & vbLf & "ER1,1,100,200,50,20" & vbLf & "ER9,2,,,," & vbLf)
        Dim log = RunRoutine("ConvertERRedactions", dest, textFolder:=src)
        Assert.Equal("ConvertERRedactions finished", log.Last())
        Assert.Equal("1|1|RECORDER\2015\Mar\04|2015000123-0001.tif|1|", Text(dest, "SELECT * FROM Images"))
        Assert.Equal(0, Scalar(dest, "SELECT COUNT(*) FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub ERImagesCopyEachListedPageByTheNumberAfterItsLastHyphen()
        Dim dest = NewDest("2015000123,2,ER1")
        Dim images = TiffFolder("d1/a-b-07.tif", "d1/scan-1.tif")
        ' ImageID lists paths separated by ";". The page comes from the digits after the last
        ' hyphen: a-b-07.tif gives page 7 and scan-1.tif page 1. notes.pdf is logged as an Invalid
        ' Entry, gone-3.tif is missing, and ER2 has no paths.
        Dim src = NewFolder("ERImages.csv", "InternalId,DocNum,ImageID" & vbLf & "ER1,123,\d1\scan-1.tif;\d1\a-b-07.tif;\d1\notes.pdf;\d1\gone-3.tif" & vbLf & "ER2,124," & vbLf)
        Dim log = RunRoutine("ConvertERImages", dest, textFolder:=src, dataFile:="ERImages.csv", images:=images)
        Assert.Equal("ConvertERImages finished", log.Last())
        Assert.Contains("2015000123> File not found: \d1\scan-1.tif;\d1\a-b-07.tif;\d1\notes.pdf;\d1\gone-3.tif", log)
        Assert.Equal("2015000123-0001.tif;2015000123-0007.tif", Files(dated))
        Assert.Equal("a-b-07.tif;scan-1.tif", Files(Path.Combine(images, "d1")))
        ' The missing page is stored too, under its own name.
        Assert.Equal("1|RECORDER\2015\Mar\04|2015000123-0001.tif|1;1|RECORDER\2015\Mar\04|2015000123-0007.tif|7;1|RECORDER\2015\Mar\04|2015000123-0003.tif|3",
                     Text(dest, "SELECT DocID, RelativePath, FileName, PageNumber FROM Images ORDER BY ImageID"))
        Assert.Equal("1|2015000123|\d1\notes.pdf|Invalid Entry", Text(dest, "SELECT DocID, DocNumber, OriginalValue, Type FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub CopyOverwritesCopySkipKeepsAndMoveTakesTheSource()
        Dim dest = NewDest("2015000123,1,ER1")
        ' The "image" is plain text: copying and moving never read the content, which is what lets
        ' old/new show which file won.
        Dim images = NewFolder("p-1.tif", "new")
        Dim src = NewFolder("ER.csv", "InternalId,DocNum,ImageID" & vbLf & "ER1,123,\p-1.tif" & vbLf)
        Dim target = Path.Combine(dated, "2015000123-0001.tif")
        Directory.CreateDirectory(dated)
        IO.File.WriteAllText(target, "old")
        Dim f = RalreTro.My.MyProject.Forms.frmMain
        f.radCopySkip.Checked = True
        ' With copy-skip the existing target keeps "old", and the routine logs that it already
        ' exists.
        Assert.Contains("2015000123-0001.tif image file already exists", RunRoutine("ConvertERImages", dest, textFolder:=src, dataFile:="ER.csv", images:=images))
        Assert.Equal("old", IO.File.ReadAllText(target))
        f.radCopy.Checked = True
        RunRoutine("ConvertERImages", dest, textFolder:=src, dataFile:="ER.csv", images:=images)
        Assert.Equal("new", IO.File.ReadAllText(target))
        Assert.True(IO.File.Exists(Path.Combine(images, "p-1.tif")))
        f.radMove.Checked = True
        ' The target is deleted first, so the move meets no existing file. The move runs last
        ' because it removes the source the earlier runs needed.
        IO.File.Delete(target)
        RunRoutine("ConvertERImages", dest, textFolder:=src, dataFile:="ER.csv", images:=images)
        Assert.Equal("new", IO.File.ReadAllText(target))
        Assert.False(IO.File.Exists(Path.Combine(images, "p-1.tif")))
    End Sub

    <Fact>
    Public Sub ClearImageFilesDeletesTheSourcePagesOfDocumentsBeforeTheStart()
        Dim images = NewFolder("a.tif", "1", "b.tif", "2", "c.tif", "3", "other.tif", "4")
        Dim src = NewFolder("INDEX.TXT", "DocNumber,FileName" & vbLf & "100,C:\scans\a.tif" & vbLf & "200,b.tif" & vbLf & "300,c.tif" & vbLf)
        ' Start 300 means documents 100 and 200 come before it. Their files are deleted even when
        ' INDEX.TXT gives a full path, since only the file name is looked up in the images folder.
        ' c.tif, the start, and other.tif, which is not listed, stay.
        Dim log = RunRoutine("ClearImageFiles", NewDest(), textFolder:=src, images:=images, startDoc:="300")
        Assert.Equal("ClearImageFiles finished", log.Last())
        Assert.Equal("c.tif;other.tif", Files(images))
    End Sub

    <Fact>
    Public Sub DorvevoOriginalSplitsMovesAndStoresEveryPageAfterTheStart()
        Dim dest = NewDest("455,1", "456,2")
        Dim images = TiffFolder("old.tif", "m.tif:3")
        Dim src = NewFolder("INDEX.TXT", "ImageType,DocNumber,FileName" & vbLf & "DEED,000455,old.tif" & vbLf & "DEED,000456,X:\scans\m.tif" & vbLf & "DEED,000457,none.tif" & vbLf)
        ' Leading zeros are dropped (000456 → 456). The three-page m.tif is split through
        ' SplitImages, which ends up empty, and the pages are stored as 456-0001 to 0003 with
        ' ImageTypeID 1 for DEED. 457 has no document and is logged as an Orphan with its file
        ' name.
        Dim log = RunRoutine("ConvertImagesDorvevoOriginal", dest, textFolder:=src, images:=images, department:="RECORDER", startDoc:="000455")
        Assert.Equal("ConvertImagesDorvevoOriginal finished", log.Last())
        Assert.Equal("456-0001.tif;456-0002.tif;456-0003.tif", Files(dated))
        Assert.Equal("", Files(Path.Combine(images, "SplitImages")))
        Assert.Equal("2|RECORDER\2015\Mar\04|456-0001.tif|1|1;2|RECORDER\2015\Mar\04|456-0002.tif|2|1;2|RECORDER\2015\Mar\04|456-0003.tif|3|1",
                     Text(dest, "SELECT DocID, RelativePath, FileName, PageNumber, ImageTypeID FROM Images ORDER BY PageNumber"))
        Assert.Equal("457|none.tif|Orphan", Text(dest, "SELECT DocNumber, OriginalValue, Type FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub SplitDorvevoTiffsWritesEachPageIntoTheDocumentFolder()
        Dim images = TiffFolder("m.tif:2")
        Dim src = NewFolder("INDEX.TXT", "ImageType,DocNumber,FileName" & vbLf & "DEED,000789,C:\scans\m.tif" & vbLf)
        ' Split pages go into a folder named after the document number inside the images folder,
        ' one single-frame file per page.
        Dim log = RunRoutine("SplitDorvevoTiffs", NewDest(), textFolder:=src, images:=images, department:="RECORDER")
        Assert.Equal("SplitDorvevoTiffs finished", log.Last())
        Assert.Equal("789-0001.tif;789-0002.tif", Files(Path.Combine(images, "789")))
        Using page2 As New Drawing.Bitmap(Path.Combine(images, "789", "789-0002.tif"))
            Assert.Equal(New Drawing.Size(8, 8), page2.Size)
            Assert.Equal(1, page2.GetFrameCount(Drawing.Imaging.FrameDimension.Page))
            Assert.Equal(80, page2.GetPixel(3, 3).R)
        End Using
    End Sub

    <Fact>
    Public Sub DorvevoMovesTheDocumentFolderAndLogsCountsAndOrphans()
        Dim dest = NewDest("456,3")
        Dim images = TiffFolder("456/456-0001.tif", "456/456-0002.tif")
        Dim src = NewFolder("INDEX.TXT", "ImageType,DocNumber,FileName" & vbLf & "DEED,000456,m.tif" & vbLf & "DEED,999,x.tif" & vbLf)
        ' With move chosen, the whole 456 folder leaves the images folder.
        RalreTro.My.MyProject.Forms.frmMain.radMove.Checked = True
        ' Pages 3 against 2 files found is logged as an Image Count entry for DocID 1. 999 has no
        ' document, so it is logged as an Orphan with DocID 0, and the run ends with an End
        ' section row.
        Dim log = RunRoutine("ConvertImagesDorvevo", dest, textFolder:=src, images:=images, department:="RECORDER", cutoff:="1/1/2015")
        Assert.Equal("ConvertImagesDorvevo finished", log.Last())
        Assert.Equal("456-0001.tif;456-0002.tif", Files(dated))
        Assert.False(Directory.Exists(Path.Combine(images, "456")))
        Assert.Equal("1|RECORDER\2015\Mar\04|456-0001.tif|1|1;1|RECORDER\2015\Mar\04|456-0002.tif|2|1",
                     Text(dest, "SELECT DocID, RelativePath, FileName, PageNumber, ImageTypeID FROM Images ORDER BY PageNumber"))
        Assert.Equal("1|456|Document Pages 3 is more than image files found 2|Image Count;0|999||Orphan;0|||End section",
                     Text(dest, "SELECT DocID, DocNumber, InnerException, Type FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub DorvevoStoresMarriageApplicationsAsType2AndLicensesUnderML()
        Dim dest = NewDest("00000042,2", "00000043ML,1")
        Exec(dest, "INSERT INTO MarriageLicenses (DocID) VALUES (2)")
        Dim images = TiffFolder("00000042/00000042-0001.tif", "00000042/00000042-0002.tif", "00000043/00000043-0001.tif")
        Dim src = NewFolder("INDEX.TXT", "ImageType,DocNumber,FileName" & vbLf & "MARAPP,42,a.tif" & vbLf & "MARLIC,0043,b.tif" & vbLf)
        ' MARAPP pages get ImageTypeID 2. MARLIC 0043 is padded to folder 00000043, and its pages
        ' are stored as 00000043ML, the license's own document. That document's MarriageLicenses
        ' row then gets RecordedDocID 2.
        RunRoutine("ConvertImagesDorvevo", dest, textFolder:=src, images:=images, department:="RECORDER", cutoff:="1/1/2015")
        Assert.Equal("00000042-0001.tif;00000042-0002.tif;00000043ML-0001.tif", Files(dated))
        Assert.Equal("1|00000042-0001.tif|1|2;1|00000042-0002.tif|2|2;2|00000043ML-0001.tif|1|1",
                     Text(dest, "SELECT DocID, FileName, PageNumber, ImageTypeID FROM Images ORDER BY DocID, PageNumber"))
        Assert.Equal(2, Scalar(dest, "SELECT RecordedDocID FROM MarriageLicenses"))
    End Sub

    <Fact>
    Public Sub LWCopiesEachRowsLocationFromTheChosenFolderInPlaceOfTheShare()
        Dim dest = NewDest("2015000123,2,LW7")
        Dim images = TiffFolder("scans/p1.tif", "scans/p2.tif")
        ' The share named in Location is never reached: the routine puts the chosen folder in its place.
        IO.File.WriteAllText(Path.Combine(images, "INDEX.TXT"), "Location,TransactionItemId,PageSequenceNumber" & vbLf & "\\10.1.1.190\scans\p1.tif,LW7,1" & vbLf & "\\10.1.1.190\scans\p2.tif,LW7,2" & vbLf & "\\10.1.1.190\scans\p3.tif,LW7,3" & vbLf & "\\10.1.1.190\scans\p2.tif,LW8,1" & vbLf)
        ' INDEX.TXT sits in the images folder itself, so the same folder serves as text source.
        ' LW8 has no ConversionKey, so p2.tif is filed only for LW7. The missing p3 is logged
        ' under the rewritten path yet still gets its page 3 row, and sources stay in place under
        ' copy.
        Dim log = RunRoutine("ConvertImagesLW", dest, textFolder:=images, images:=images)
        Assert.Equal("ConvertImagesLW finished", log.Last())
        Assert.Contains("2015000123> File not found: " & images & "\scans\p3.tif", log)
        Assert.Equal("2015000123-0001.tif;2015000123-0002.tif", Files(dated))
        Assert.Equal("p1.tif;p2.tif", Files(Path.Combine(images, "scans")))
        Assert.Equal("1|RECORDER\2015\Mar\04|2015000123-0001.tif|1;1|RECORDER\2015\Mar\04|2015000123-0002.tif|2;1|RECORDER\2015\Mar\04|2015000123-0003.tif|3",
                     Text(dest, "SELECT DocID, RelativePath, FileName, PageNumber FROM Images ORDER BY ImageID"))
    End Sub

End Class
