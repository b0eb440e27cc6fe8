' Relinks title liens in the destination SQL Server database to their lien documents. Title
' numbers are read over ODBC, and lien and UCC rows are read over a second OleDb connection built
' from the form's server and database boxes. CorrectLienDocs walks each source title, maps its
' number to the destination form and TitleID, then makes two passes. TTLLIEN rows match Documents
' by file and title number, and UCCMST rows match Documents by instrument number; each pass sets
' TitleLiens.DocID for the lien with that Number, or NULL when nothing matches. The caller
' supplies the ODBC and SQL connections open and they stay open, while the OleDb connection is
' opened and closed here.
Option Explicit On
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Module modMain
	''' <summary>
	''' Each section has a fixed integer value, 0 through 9, so a section stored as a number maps
	''' back to the same member.
	''' </summary>
	Public Enum ConversionSections As Integer
		Customers = 0
		Documents = 1
		Images = 2
		Instruments = 3
		Lookups = 4
		Legals = 5
		Marriage = 6
		Parties = 7
		Related = 8
		Titles = 9
	End Enum

	''' <summary>
	''' Returns the named column trimmed, or an empty string when no field name is given or the
	''' column is DBNull; e.g. a stored "  AB12 " comes back as "AB12".
	''' </summary>
	Public Function GetDataField(ByVal dr As OdbcDataReader, ByVal sField As String) As String
		Dim sReturn As String = String.Empty
		If Not String.IsNullOrEmpty(sField) Then
			If Not IsDBNull(dr.Item(sField)) Then sReturn = Trim(dr(sField))
		End If
		Return sReturn
	End Function

	''' <summary>
	''' Packs the type tag, destination field name and one text value into a new DirtyFieldData;
	''' nothing is checked or converted, so an empty value is stored as given.
	''' </summary>
	Public Function GetDirtyField(ByVal eDataType As ConvertedDataType, ByVal sDestField As String, ByVal sValue As String) As DirtyFieldData
		Dim dfReturn As New DirtyFieldData
		dfReturn.DataType = eDataType
		dfReturn.FieldName = sDestField
		dfReturn.SingleValue = sValue
		Return dfReturn
	End Function

    ''' <summary>
    ''' For every title in TTLRTITLE.csv, or only those after the start title, rewrites
    ''' TitleLiens.DocID from TTLLIEN and UCCMST rows; conSrc and conDest must already be open.
    ''' </summary>
    Public Sub CorrectLienDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim cmdSrcNC As OleDbCommand
        Dim daSrc As New OdbcDataAdapter
        Dim daLienDoc As New OleDbDataAdapter
        Dim dtSrc As New DataTable
        Dim dtLienNC As DataTable
        Dim drSrc As OdbcDataReader
        Dim dateFiled As System.Nullable(Of DateTime)
        Dim dateReleased As System.Nullable(Of DateTime)
        Dim iCount As Integer
        Dim iUCCDeptID As Integer
        Dim numAmount As System.Nullable(Of Decimal)
        Dim sFilteredAmt As String
		Dim sFilteredNCEffDate As String
		Dim sFilteredNCFilingDate As String
		Dim sAssigneeName As String
        Dim sFilteredVIN As String
        Dim sNCInstrCode As String
		Dim sFilteredNCTDescr As String
        Dim sQuery As String
        Dim iDocumentID As Integer
		Dim sSrcServer = frmMain.txtSrcServer.Text		 										   	'Enter name of Source Data SQL Server
		Dim sSrcDB = frmMain.txtSrcData.Text		 										   	'Enter name of UCC Data Database / Access file name
		' The [database] and [server] placeholders are replaced with the form's text, and the
		' connection uses Windows integrated security; it is opened once and shared by every
		' title's OleDb queries.
		Dim sConnectionStringSrc = Replace(Replace("Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];", "[database]", sSrcDB), "[server]", sSrcServer)
		Dim connSrc As New OleDb.OleDbConnection()
		connSrc.ConnectionString = sConnectionStringSrc
		connSrc.Open()
		cmdSrcNC = New System.Data.OleDb.OleDbCommand
		cmdSrcNC.Connection = connSrc
		UpdateStatus("Clearing Title and Lien Data...", True)
		cmdSrc.Connection = conSrc
		cmdDest.Connection = conDest

		sQuery = "SELECT DeptID FROM Departments WHERE DeptName = 'UCC'"

		cmdDest.CommandText = sQuery

		' ExecuteScalar gives Nothing when no department matches, and Nothing & "" is "", so Val
		' returns 0 rather than failing.
		iUCCDeptID = Val(cmdDest.ExecuteScalar() & "")

		Dim sFilter As String = String.Empty

		Dim sStartDoc = frmMain.txtStartDoc.Text

		' Titles after the start title only; the comparison is on text.
		If Not String.IsNullOrEmpty(sStartDoc) Then
			sFilter = " WHERE TTL_TITLE_NBR > ?"
			cmdSrc.Parameters.Add("TTL_TITLE_NBR", OdbcType.VarChar).Value = sStartDoc
		End If

		UpdateStatus("Loading Titles for Lien Doc fix...", True)
		' DISTINCT keeps a title listed on several rows from being processed more than once.
		sQuery = "SELECT DISTINCT TTL_TITLE_NBR FROM TTLRTITLE.csv" & sFilter
		cmdSrc.CommandText = sQuery
		daSrc.SelectCommand = cmdSrc
		daSrc.Fill(dtSrc)

		' The Fill and the reader below run the same command with the same start-title parameter,
		' so iCount equals the number of titles the loop reads.
		iCount = dtSrc.Rows.Count
		drSrc = cmdSrc.ExecuteReader

		While drSrc.Read
			Dim csNC As Integer = 0
			Dim csTitle As Integer = 0
            Dim sTitleNumber2 As String
            Dim sTitleNbr As String
            Dim cmdLienNC As OdbcCommand
            Dim sLienFileNbr As String
            Dim sNCDocNbr As String
            Dim dtLienDoc As DataTable
            Dim sUCCVIN As String
			Dim iTitleID As Integer
			sTitleNbr = Trim(drSrc("TTL_TITLE_NBR"))
			' Maps the source title number to the destination form by dropping the zero after
			' "02-"; e.g. "02-01234" becomes "02-1234", and titles without "02-0" pass unchanged.
			sTitleNumber2 = sTitleNbr.Replace("02-0", "02-")
			iTitleID = GetTitleID(conDest, sTitleNumber2)
            dtLienNC = New DataTable

            cmdLienNC = New OdbcCommand
            cmdLienNC.Connection = conSrc
			cmdSrcNC = New OleDbCommand
			cmdSrcNC.Connection = connSrc
			sQuery = "SELECT * FROM TTLLIEN WHERE TLN_TITLE_NBR = ?"
			cmdSrcNC.CommandText = sQuery
			' OleDb binds "?" markers by position, so the parameter name does not matter; the
			' command is new for each title, so it holds only this one parameter.
			cmdSrcNC.Parameters.AddWithValue("@TitleNbr", sTitleNbr)
			daLienDoc.SelectCommand = cmdSrcNC
			daLienDoc.Fill(dtLienNC)
            For Each drLienNC As DataRow In dtLienNC.Rows
                Dim sFileNbr As String
                Dim sDesc As String
                Dim sChgCode As String
                sFileNbr = String.Empty
                If Not IsDBNull(drLienNC.Item("TLN_LIEN_U_NBR")) Then sFileNbr = Trim(drLienNC("TLN_LIEN_U_NBR"))
                sFilteredVIN = String.Empty
                If Not IsDBNull(drLienNC.Item("TLN_VIN")) Then sFilteredVIN = Trim(drLienNC("TLN_VIN"))
                sNCDocNbr = String.Empty
                iDocumentID = 0

                ' The document must carry instrument 93, 100 or 102 and match both the lien file
                ' number and the destination title number; with no row Val gives 0.
                sQuery = "SELECT Documents.DocID FROM Documents INNER JOIN DocInstruments ON Documents.DocID = DocInstruments.DocID WHERE DocInstruments.InstrumentID IN(93,100,102) AND FileNumber = '" & SqlSafe(sFileNbr) & "' AND TitleNumber = '" & SqlSafe(sTitleNumber2) & "'"
                cmdDest.CommandText = sQuery
                iDocumentID = Val(cmdDest.ExecuteScalar & "")

                sFilteredNCEffDate = String.Empty
                If Not IsDBNull(drLienNC.Item("TLN_REL_DATE")) Then
                    sFilteredNCEffDate = Trim(drLienNC("TLN_REL_DATE"))

                    ' "0" and "99999999" are treated as no release date and leave the effective
                    ' date empty.
                    If sFilteredNCEffDate = "0" OrElse sFilteredNCEffDate = "99999999" Then
                        dateReleased = Nothing
                        sFilteredNCEffDate = String.Empty
                    Else
                        ' Text that is no date (00000000) gives dateReleased no value; a Nullable
                        ' without a value prints as an empty string, which IsDate rejects.
                        If IsDate(FormatDateString(sFilteredNCEffDate)) Then dateReleased = FormatDateString(sFilteredNCEffDate) Else dateReleased = Nothing
                        If Not IsDate(dateReleased.ToString) Then
                            dateReleased = Nothing
                            sFilteredNCEffDate = String.Empty
                        End If
                    End If
                Else
                    dateReleased = Nothing
                End If
                ' True only when a usable release date text remains after the checks above.
                Dim bEffDate As Boolean = If(String.IsNullOrEmpty(sFilteredNCEffDate), False, True)
                sFilteredNCFilingDate = String.Empty
                If Not IsDBNull(drLienNC.Item("TLN_FILED_DATE")) Then
                    sFilteredNCFilingDate = FormatDateString(Trim(drLienNC("TLN_FILED_DATE")))
                    ' A filed date of 0, or other text that is no date, leaves both empty.
                    If IsDate(sFilteredNCFilingDate) Then
                        dateFiled = sFilteredNCFilingDate
                        ' Rewrites the accepted filed date as the short date string of the current
                        ' culture.
                        sFilteredNCFilingDate = DateValue(dateFiled).ToShortDateString
                    Else
                        dateFiled = Nothing
                        sFilteredNCFilingDate = String.Empty
                    End If

                Else
                    dateFiled = Nothing
                End If

				If Not IsDBNull(drLienNC.Item("TLN_LIEN_AMT")) Then
					numAmount = Val(drLienNC.Item("TLN_LIEN_AMT") & "")
					' A zero or non-numeric amount, which Val turns into 0, is stored as no
					' amount, so no currency text is built for it.
					If numAmount = 0 Then numAmount = Nothing
				Else
					numAmount = Nothing
				End If
				
				sFilteredAmt = String.Empty
				If Not numAmount Is Nothing Then
					' A digit count of -1 uses the regional default for decimal places.
					sFilteredAmt = FormatCurrency(numAmount, -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
				End If
				sDesc = String.Empty
				If Not String.IsNullOrEmpty(sFileNbr) Then sDesc = "U-" & sFileNbr

				sNCInstrCode = String.Empty
				sChgCode = String.Empty
				sAssigneeName = String.Empty
				sFilteredNCTDescr = String.Empty

				If Not IsDBNull(drLienNC.Item("TLN_REL_ID")) Then
					sFilteredNCTDescr = Trim(drLienNC("TLN_REL_ID"))
					If Not String.IsNullOrEmpty(sFilteredNCTDescr) Then sFilteredNCTDescr = "Released by " & sFilteredNCTDescr
					' "Released by " takes 12 characters, so at most 34 characters of the release
					' ID survive the 46-character cut.
					If sFilteredNCTDescr.Length > 46 Then sFilteredNCTDescr = sFilteredNCTDescr.Substring(0, 46)
				End If

                UpdateStatus("Updating lien document for title " & sTitleNumber2, False)
                ' Only the lien whose Number is this file number is updated, with NULL rather than
                ' DocID 0 for a missing match. This runs before the UCC pass, so liens whose Number
                ' matches a UCC instrument end with the DocID set there.
                sQuery = "UPDATE TitleLiens SET DocID = " & If(iDocumentID <= 0, "NULL", iDocumentID) & " WHERE TitleID = " & iTitleID & " AND Number = @Number"
                cmdDest.CommandText = sQuery
                cmdDest.Parameters.AddWithValue("@Number", sFileNbr)
                cmdDest.ExecuteNonQuery()
                ' The shared SqlCommand is reused for every lookup and update, so @Number is
                ' cleared before the next update adds it again.
                cmdDest.Parameters.Clear()
			Next

			'get the ucc filed liens and update title lien  docid
			dtLienDoc = New DataTable
			' Only UCC types '1', '5' and '6' are read, and because the WHERE clause tests
			' UCCSCP.UCSPSQ = '1', only rows with a joined UCCSCP row of sequence '1' remain.
			sQuery = "SELECT [UCCMST].*,UCSPNM, UCSPA1, UCSPA2, UCSPCT, UCSPZP FROM UCCMST LEFT JOIN UCCSCP ON UCCMST.UCMINS = UCCSCP.UCSPIN  " &
				"WHERE UCMTTL = ? AND UCMTYP IN('1', '5', '6') AND UCCSCP.UCSPSQ = '1'"

			cmdSrcNC.CommandText = sQuery
			' The command still holds the TTLLIEN title parameter, so it is cleared before the one
			' "?" of this query is bound again to the same title number.
			cmdSrcNC.Parameters.Clear()
			cmdSrcNC.Parameters.AddWithValue("@TitleNbr", sTitleNbr)
			daLienDoc.SelectCommand = cmdSrcNC
			daLienDoc.Fill(dtLienDoc)
			For Each drLienDoc In dtLienDoc.Rows
                Dim sCode As String = String.Empty
                Dim sChrgCode As String = String.Empty
                Dim sInstrumentNumber As String
                Dim iLienDocID As Integer
                Dim sCurrentMort As String
                Dim sCurrentTitle2 As String
                Dim sChrgCode2 As String
                If Not IsDBNull(drLienDoc("UCMTYP")) Then
                    sCode = Trim(drLienDoc("UCMTYP"))
                    ' No matching instrument code gives Nothing from ExecuteScalar, which & ""
                    ' turns into an empty name.
                    sQuery = "SELECT [NAME] FROM Instruments WHERE Code = '" & SqlSafe(sCode) & "'"
                    cmdDest.CommandText = sQuery
                    sChrgCode = cmdDest.ExecuteScalar & ""
                End If
                sInstrumentNumber = String.Empty
                If Not IsDBNull(drLienDoc("UCMINS")) Then sInstrumentNumber = Trim(drLienDoc("UCMINS"))
				sUCCVIN = String.Empty
				If Not IsDBNull(drLienDoc("UCMVIN")) Then sUCCVIN = Trim(drLienDoc("UCMVIN"))
				' sLienFileNbr is not reset per row, so when UCMNBR is DBNull it keeps the value
				' from an earlier row or title.
				If Not IsDBNull(drLienDoc("UCMNBR")) Then sLienFileNbr = Trim(drLienDoc("UCMNBR"))
                iLienDocID = 0

                ' Unlike the TTLLIEN pass, the document is found by DocNumber equal to the UCC
                ' instrument number, with no title check.
                sQuery = "SELECT Documents.DocID FROM Documents INNER JOIN DocInstruments ON Documents.DocID = DocInstruments.DocID WHERE DocInstruments.InstrumentID IN(93,100,102) AND DocNumber = '" & SqlSafe(sInstrumentNumber) & "'"
                cmdDest.CommandText = sQuery
                iLienDocID = Val(cmdDest.ExecuteScalar() & "")
                UpdateStatus("Updating lien document for title " & sTitleNumber2, False)
                ' Targets the lien whose Number is the instrument number; when no document was
                ' found the DocID written is NULL, even if the earlier pass had set one.
                sQuery = "UPDATE TitleLiens SET DocID = " & If(iLienDocID <= 0, "NULL", iLienDocID) & " WHERE TitleID = " & iTitleID & " AND Number = @Number"
                cmdDest.CommandText = sQuery
                cmdDest.Parameters.AddWithValue("@Number", sInstrumentNumber)
                cmdDest.ExecuteNonQuery()
                cmdDest.Parameters.Clear()


                sCurrentMort = String.Empty
                sCurrentTitle2 = String.Empty
                sChrgCode2 = String.Empty
                sChrgCode2 = sChrgCode
			Next

			cmdLienNC.Dispose()
		End While

		' The reader is closed before its command is disposed; conSrc and conDest belong to the
		' caller and are left open, while only connSrc, opened here, is closed.
		drSrc.Close()
		cmdSrc.Dispose()
		cmdDest.Dispose()
		cmdSrcNC.Dispose()
		connSrc.Close()
	End Sub

	''' <summary>
	''' Opens an OleDb connection from the same form fields as CorrectLienDocs, points the two
	''' commands at the given connections, then disposes the commands and closes the OleDb
	''' connection.
	''' </summary>
	Public Sub ConvertLiens(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
		Dim cmdSrc As New OdbcCommand
		Dim cmdDest As New SqlClient.SqlCommand
		Dim daSrc As New OdbcDataAdapter
		Dim daLienDoc As New OleDbDataAdapter
		Dim dtSrc As New DataTable
		Dim sQuery As String
		Dim sSrcServer = frmMain.txtSrcServer.Text		 										   	'Enter name of Source Data SQL Server
		Dim sSrcDB = frmMain.txtSrcData.Text		 										   	'Enter name of UCC Data Database / Access file name
		Dim sConnectionStringSrc = Replace(Replace("Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];", "[database]", sSrcDB), "[server]", sSrcServer)
		Dim connSrc As New OleDb.OleDbConnection()
		connSrc.ConnectionString = sConnectionStringSrc
		connSrc.Open()
		UpdateStatus("Clearing Title and Lien Data...", True)
		cmdSrc.Connection = conSrc
		cmdDest.Connection = conDest

		sQuery = ""

		cmdSrc.Dispose()
		cmdDest.Dispose()
		connSrc.Close()
	End Sub

End Module

''' <summary>
''' The type tag that GetDirtyField stores in DirtyFieldData.DataType, numbered 0 to 3.
''' </summary>
Public Enum ConvertedDataType As Integer
	[String] = 0
	[Date] = 1
	[Numeric] = 2
	[Null] = 3
End Enum
