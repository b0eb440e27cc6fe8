''' <summary>
''' Checks the main window as a user meets it: that its routine list and input controls are all
''' there, and that a routine whose text source cannot open reports the failure in the window's log
''' instead of throwing. Both tests use the same default form instance that RunRoutine drives.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub MainWindowOpensWithEveryRoutineListed()
        Dim f = RalreTro.My.MyProject.Forms.frmMain
        f.Show()
        Dim routines = f.cboRoutines.Items.Cast(Of String)().ToList()
        ' With 36 items, and each of the 36 distinct names below found, the list holds exactly
        ' these names with no extra or repeated entry.
        Assert.Equal(36, routines.Count)
        For Each name In {"ConvertDocNotes", "ConvertUCCReceipts", "ConvertReceipts", "ConvertSubUnits", "UpdateBookPage", "ConvertDocs",
                          "ConvertUCCParties", "ConvertGrantees", "ConvertLegals", "ConvertUCCRelatedDocs", "ConvertCollateral", "ConvertRelatedDocs",
                          "ConvertRelatedDocsRB", "ConvertERDocs", "ConvertERMapData", "ConvertERLegals", "ConvertERRelatedDocs", "ConvertERParties",
                          "ConvertFromFile", "ConvertLWMarriageLicenses", "ConvertLWMarriageAmendments", "ConvertMarriageLicenses", "ConvertERRedactions",
                          "ConvertERImages", "ClearImageFiles", "ConvertImagesDorvevoOriginal", "SplitDorvevoTiffs", "ConvertImagesDorvevo",
                          "ConvertImagesLW", "CorrectBrandCodes", "EncryptMarriageSSN", "LinkLienDocs", "CancelGapTitles", "UpdateGapLiens",
                          "CorrectLienDocs", "ConvertLiens"}
            Assert.Contains(name, routines)
        Next
        For Each c As Control In {f.txtSrcServer, f.txtSrcData, f.txtDataFile, f.txtSrcImages, f.txtStartDoc, f.txtDate, f.txtDestServer,
                                  f.txtDestDatabase, f.txtSourceText, f.txtLogFolder, f.cboDepartments, f.radCopy, f.radCopySkip, f.radMove, f.btnStart}
            ' Visible reads True only while the form itself is shown, which is why Show comes
            ' first.
            Assert.True(c.Visible)
        Next
    End Sub

    <Fact>
    Public Sub RoutineThatFailsEndsInTheLogNotInACrash()
        ' No such source folder: the routine's source cannot open, and the window logs why.
        Dim log = RunRoutine("ConvertDocNotes", NewDestination(), textFolder:="/no/such/folder")
        ' Any logged line with this prefix passes, so the reason text after it is left open.
        Assert.Contains(log, Function(l) l.StartsWith("ConvertDocNotes failed: "))
    End Sub

End Class
