''' <summary>
''' Loads a checklist of feed URLs from the INI file and writes each check change back to that
''' feed's Active key. The update button walks only the checked feeds, copying each feed's INI
''' settings into shared module-level variables, then fetches the feed text once and passes it into
''' every .htm and .html file in the feed's folder. List index i maps to INI section i+1 throughout.
''' When AutoStartUpdate is set, Shown runs the update and then closes the form.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim i As Integer
        If isShareware Then Me.Text = "autwebup - Shareware" Else Me.Text = "autwebup - Registered to " & RegisteredTo
        ' Sections are numbered 1 to Settings/Number, so item index 0 is section "1"; a missing or
        ' zero Number leaves the list empty.
        For i = 1 To CInt(ReadINI.sGetINI(iniPath, "Settings", "Number", "0"))
            lstFeeds.Items.Add(ReadINI.sGetINI(iniPath, CStr(i), "URL", ""), CBool(ReadINI.sGetINI(iniPath, CStr(i), "Active", False)))
        Next
    End Sub

    Private Sub lstFeeds_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles lstFeeds.ItemCheck
        ' NewValue is the state after the click, and Index+1 picks the same section Load read.
        ReadINI.writeINI(iniPath, CStr(e.Index + 1), "Active", CStr(e.NewValue = CheckState.Checked))
    End Sub

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        If AutoStartUpdate Then
            ' The update runs to completion synchronously before the form closes.
            btnUpdate_Click(sender, e)
            Me.Close()
        End If
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdate.Click
        Dim Section, Pattern As String
        UpdatingHTML = True
        btnUpdate.Enabled = False
        For Each i As Integer In lstFeeds.CheckedIndices
            URLNumberOption = i + 1
            Section = CStr(URLNumberOption)
            ' A feed with no URL key keeps the previous feed's BASEURL.
            BASEURL = ReadINI.sGetINI(iniPath, Section, "URL", BASEURL)
            SearchFolder = ReadINI.sGetINI(iniPath, Section, "Folder", "")
            SearchStr = ReadINI.sGetINI(iniPath, Section, "Tag", "")
            LinkCount = Val(ReadINI.sGetINI(iniPath, Section, "Links", "0"))
            IncludeDesc = ReadINI.sGetINI(iniPath, Section, "Description", False)
            IncludeDate = ReadINI.sGetINI(iniPath, Section, "Date", False)
            AddHeadders = ReadINI.sGetINI(iniPath, Section, "Headers", False)
            ' NewStr is fetched once per feed and reused for every page in that folder.
            NewStr = GetWebText()
            For Each Pattern In New String() {"*.htm", "*.html"}
                For Each HTMLFile In Directory.GetFiles(SearchFolder, Pattern)
                    AddHTMLCode(Len(NewStr))
                Next
            Next
        Next
        lblStatus.Text = "Update finished " & Now.ToString
        btnUpdate.Enabled = True
        UpdatingHTML = False
    End Sub

End Class
