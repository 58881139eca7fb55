' Drives the viewer form: it picks a file, reads its first 512 bytes to classify it, loads its
' entries page by page into the thumbnail list, and then hands the file to a background thread for
' hashing and lookup. Three shared flags, _fromStream, _loadMode and _useAlternateDecoder, are set
' once by SelectAndLoadFile, and ShowPage and UpdatePagingButtons read them later. All three test
' them in the same order, so each mode pairs with one page count: _pageCount, _indexPageCount or
' _filePageCount. Helpers.CurrentPage and Helpers.SelectedItemIndex carry the page and selection
' across these calls. The worker thread reaches the UI only through Invoke, and it clears _isBusy
' when it finishes.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading

Namespace App.Viewer
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Returns the metadata and property panels to an empty, non-editable state: it disables the
    ''' edit, delete, add and apply buttons and the date picker, and it empties the property list,
    ''' the details grid and every text box.
    ''' </summary>
    Private Sub ResetControls()
        '* Initialize EXIF information controls
        _editPropertyButton.Enabled = False
        _deletePropertyButton.Enabled = False
        _addPropertyButton.Enabled = False
        _propertiesListView.Items.Clear()
        _datePicker.Enabled = False
        _detailsGrid.Rows.Clear()

        '* Initialize Properties Controls
        _titleTextBox.Text = ("")
        _authorTextBox.Text = ("")
        _keywordsTextBox.Text = ("")
        _categoryTextBox.Text = ("")
        _commentsTextBox.Text = ("")
        ' The disabled picker is given the current time rather than keeping the date of the
        ' previously loaded file.
        _datePicker.Value = Now
        _captionTextBox.Text = ("")
        _locationTextBox.Text = ("")
        _descriptionTextBox.Text = ("")
        _notesTextBox.Text = ("")
        _sourceTextBox.Text = ("")
        _applyButton.Enabled = False
        _statusTextBox.Text = ("")
        _infoTextBox.Text = ("")
    End Sub


    ''' <summary>
    ''' Returns a fixed string that is stored in reverse. ProcessFileWorker passes it through
    ''' ReverseString before handing it to ItemInspector.Open, so any change here must keep the
    ''' reversed form.
    ''' </summary>
    Friend Function GetKeyText() As String
        Return ("o@C d)BB")
    End Function

    ''' <summary>
    ''' Sets up the viewer before first use. It adds four columns to the property list (widths 90,
    ''' 160, 80 and 60, the last one centred), tints five text boxes by edition, makes the first ten
    ''' details-grid columns read-only, and then builds the grid and the profile.
    ''' </summary>
    Private Sub InitializeListColumns()
        '* This function will run pre-initialization assignments for the viewer
        Dim Index As Integer
        With _propertiesListView.Columns
            .Add(("Hfzl"), 090, HorizontalAlignment.Left)                           ' Value - 0
            .Add(("Z""ktpo&"), 160, HorizontalAlignment.Left)               ' Value - 1
            .Add(("Wznz+N+"), 080, HorizontalAlignment.Left)                          ' Value - 2
            .Add(("Zo""vl#"), 060, HorizontalAlignment.Center)       ' Value - 3 
        End With
        ' Non-pro editions get a light blue background, RGB 229,240,255, on the five extra text
        ' boxes. The pro edition gets a light green one, RGB 229,255,240.
        If Helpers.IsProEdition = False Then
            _captionTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(240, Byte), CType(255, Byte))
            _descriptionTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(240, Byte), CType(255, Byte))
            _sourceTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(240, Byte), CType(255, Byte))
            _locationTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(240, Byte), CType(255, Byte))
            _notesTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(240, Byte), CType(255, Byte))
        Else
            _captionTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(255, Byte), CType(240, Byte))
            _descriptionTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(255, Byte), CType(240, Byte))
            _sourceTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(255, Byte), CType(240, Byte))
            _locationTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(255, Byte), CType(240, Byte))
            _notesTextBox.BackColor = Color.FromArgb(CType(229, Byte), CType(255, Byte), CType(240, Byte))
        End If
        ' The grid must already have at least ten columns, or Columns.Item throws for the missing
        ' index.
        For Index = 0 To 9
            _detailsGrid.Columns.Item(Index).ReadOnly = True
        Next
        ' InitializeGrid runs before RefreshProfile so that the profile is drawn into a grid that
        ' has already been built.
        InitializeGrid()
        RefreshProfile()
    End Sub

    ''' <summary>
    ''' Loads page iPage using the loader that matches the current mode. On success it records the
    ''' page, updates the paging buttons and the "page X of N" label, and then restores or drops the
    ''' item selection. On failure it shows an error, clears state and leaves Helpers.CurrentPage
    ''' unchanged.
    ''' </summary>
    Private Sub ShowPage(ByVal iPage As Integer)

        Dim bReturn As Boolean
        '* Load the current page of data...
        If _fromStream And _loadMode = ArchiveKind.Standard Then
            ' Header byte 4, read in SelectAndLoadFile, chooses between the two Standard-mode page
            ' readers.
            If _useAlternateDecoder = False Then
                bReturn = PopulatePage(iPage)
            Else
                bReturn = LoadThumbnailPage(iPage)
            End If
            ' On failure the method returns before CurrentPage or the selection is touched, so the
            ' previous page number remains recorded even though ClearState has run.
            If bReturn = False Then
                Helpers.ShowError(("'<:H<SP;NW>LZESTRV`RVIMSYShbWUlbT[Zqf^tncqj`r."), ("MW+`u(!r)"), Me.Handle, ("Nl%n.T'(&*"))
                ClearState()
                Exit Sub
            End If
            '* Set the New Page Number
            Helpers.CurrentPage = iPage
            '* Manage the NEXT/PREVIOUS buttons
            UpdatePagingButtons()
            ' Standard stream files report the total from _pageCount.
            _pageLabel.Text = ("Wipo+F-") & CType(iPage, String) & ("$tl'") & CType(_pageCount, String)
            '* Manage any current selection
        ElseIf _fromStream = True Then
            ' Stream files in any mode other than Standard are paged through PopulateIndexPage
            ' against _indexPageCount.
            bReturn = PopulateIndexPage(iPage)
            If bReturn = False Then
                Helpers.ShowError(("'<:H<SP;NW>LZESTRV`RVIMSYShbWUlbT[Zqf^tncqj`r."), ("MW+`u(!r)"), Me.Handle, ("Nl%n.T'(&*"))
                ClearState()
                Exit Sub
            End If
            '* Set the New Page Number
            Helpers.CurrentPage = iPage
            '* Manage the NEXT/PREVIOUS Buttons
            UpdatePagingButtons()
            _pageLabel.Text = ("Wipo+F-") & CType(iPage, String) & ("$tl'") & CType(_indexPageCount, String)
        Else
            ' Files that are not read as streams (Protected, or a header that fell back to Packed)
            ' are paged through PopulateFileList's companion PopulateFilePage against
            ' _filePageCount.
            bReturn = PopulateFilePage(iPage)
            If bReturn = False Then
                Helpers.ShowError(("'<:H<SP;NW>LZESTRV`RVIMSYShbWUlbT[Zqf^tncqj`r."), ("MW+`u(!r)"), Me.Handle, ("Nl%n.T'(&*"))
                ClearState()
                Exit Sub
            End If
            '* Set the New Page Number
            Helpers.CurrentPage = iPage
            '* Manage the NEXT/PREVIOUS Buttons
            UpdatePagingButtons()
            _pageLabel.Text = ("Wipo+F-") & CType(iPage, String) & ("$tl'") & CType(_filePageCount, String)
        End If

        '* Manage any current selection
        If Helpers.SelectedItemIndex = -1 Then
            '* Clear current item
            ResetViewer()
            ' With no global selection, both the viewer and the list highlight are cleared.
            ClearListSelections()
        Else
            '* If the page still contains this item, then select it
            Dim ListIndex As Integer
            '* Compute the first valid index
            Dim first As Integer = ((iPage - 1) * Helpers.PageSize)
            '* Compute the last valid index
            Dim last As Integer = (first + _thumbnailListView.Items.Count - 1)
            '* Is the currently selected item within range?
            If (Helpers.SelectedItemIndex <= last) And (Helpers.SelectedItemIndex >= first) Then
                '* Convert currently selected index to list index
                ListIndex = (Helpers.SelectedItemIndex - first)
                '* Select the item...
                _thumbnailListView.Items.Item(ListIndex).Selected() = True
                ' SelectedItemIndex is global across pages. For example, with PageSize 50 on page
                ' 3, first is 100. If the page holds 20 items, last is 119, and a selected index
                ' of 105 maps to list row 5, which is then selected and the list focused.
                _thumbnailListView.Select()
            Else
                ' The selected item is not on this page, so the global index is reset to -1. A
                ' later page change will then not reselect it.
                Helpers.SelectedItemIndex = -1
                ResetViewer()
                ClearListSelections()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Enables Previous and Next for the current page, using the same three-way mode test as
    ''' ShowPage so that each mode compares against its own page count.
    ''' </summary>
    Private Sub UpdatePagingButtons()
        '* This function will distill the criteria for managing the Previous and 
        '* Next buttons on the viewer screen
        If _fromStream And _loadMode = ArchiveKind.Standard Then
            '* Manage the NEXT/PREVIOUS Page buttons
            If _thumbnailListView.Items.Count > 0 Then
                ' On page 1 Previous is always off, and Next is on only when there is more than
                ' one page.
                If Helpers.CurrentPage = 1 Then    'FIRST PAGE
                    _previousPageButton.Enabled = False
                    If _pageCount > 1 Then
                        _nextPageButton.Enabled = True
                    Else
                        _nextPageButton.Enabled = False
                    End If
                ElseIf Helpers.CurrentPage > 1 Then
                    _previousPageButton.Enabled = True
                    ' Past page 1, Next stays on while pages remain. With _pageCount 3, page 2
                    ' enables both buttons and page 3 disables Next.
                    If _pageCount > Helpers.CurrentPage Then
                        _nextPageButton.Enabled = True
                    Else
                        _nextPageButton.Enabled = False
                    End If
                Else
                    ' A CurrentPage below 1, such as 0 before any page is shown, disables both
                    ' buttons.
                    _previousPageButton.Enabled = False
                    _nextPageButton.Enabled = False
                End If
            Else
                ' An empty thumbnail list disables both buttons whatever the page number is.
                _previousPageButton.Enabled = False
                _nextPageButton.Enabled = False
            End If
        ElseIf _fromStream = True Then
            '* Manage the NEXT/PREVIOUS Page buttons
            If _thumbnailListView.Items.Count > 0 Then
                ' The same rules apply here, counted against _indexPageCount.
                If Helpers.CurrentPage = 1 Then    'FIRST PAGE
                    _previousPageButton.Enabled = False
                    If _indexPageCount > 1 Then
                        _nextPageButton.Enabled = True
                    Else
                        _nextPageButton.Enabled = False
                    End If
                ElseIf Helpers.CurrentPage > 1 Then
                    _previousPageButton.Enabled = True
                    ' With _indexPageCount 2, page 2 leaves only Previous enabled.
                    If _indexPageCount > Helpers.CurrentPage Then
                        _nextPageButton.Enabled = True
                    Else
                        _nextPageButton.Enabled = False
                    End If
                Else
                    _previousPageButton.Enabled = False
                    _nextPageButton.Enabled = False
                End If
            Else
                ' An empty list disables both buttons in index mode.
                _previousPageButton.Enabled = False
                _nextPageButton.Enabled = False
            End If
        Else
            '* Manage the NEXT/PREVIOUS Page buttons
            If _thumbnailListView.Items.Count > 0 Then
                ' The same rules apply for non-stream files, counted against _filePageCount.
                If Helpers.CurrentPage = 1 Then    'FIRST PAGE
                    _previousPageButton.Enabled = False
                    If _filePageCount > 1 Then
                        _nextPageButton.Enabled = True
                    Else
                        _nextPageButton.Enabled = False
                    End If
                ElseIf Helpers.CurrentPage > 1 Then
                    _previousPageButton.Enabled = True
                    ' With _filePageCount 4, pages 2 and 3 enable both buttons and page 4 enables
                    ' only Previous.
                    If _filePageCount > Helpers.CurrentPage Then
                        _nextPageButton.Enabled = True
                    Else
                        _nextPageButton.Enabled = False
                    End If
                Else
                    _previousPageButton.Enabled = False
                    _nextPageButton.Enabled = False
                End If
            Else
                ' An empty list disables both buttons in file mode.
                _previousPageButton.Enabled = False
                _nextPageButton.Enabled = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs only in the pro edition when OfferExamples is set. It copies up to six files into a
    ''' folder the user picks, one after another, using a single ProgressForm. A missing source is
    ''' skipped. A False result from CopyFileWithProgress deletes the target if it exists, closes
    ''' and disposes the form, and abandons the remaining copies.
    ''' </summary>
    Private Sub CopyFilesToFolder()
        '* This routine will copy a set of example configuration files
        '* to a folder chosen by the user.
        If Helpers.IsProEdition = True Then
            If Helpers.OfferExamples = True Then
                '* Get the storage
                Dim sPath As String = ("")
                ' Cancelling the folder dialog exits before the ProgressForm is created, so
                ' nothing needs cleaning up.
                With _folderBrowserDialog
                    '* Open the form to get the new storage file location
                    .RootFolder = Environment.SpecialFolder.Personal
                    .Description = ("!4<65GOI7I?>NVBLJCES]ISWa[P^WMONQWUlX\\`Zi")
                    If .ShowDialog() = DialogResult.OK Then
                        '* Get the path information from the user
                        sPath = .SelectedPath
                    Else
                        '* Abort
                        Exit Sub
                    End If
                End With
                '* Attempt to make the configuration files...
                Dim bError As Boolean = False
                '* Create a Form with a progress bar...
                Dim dMsg As New ProgressForm
                ' Each target is the chosen folder path with the same suffix string as its source
                ' under Helpers.DataFolder, so the file keeps its name.
                Dim sFile As String = ("")
                Dim tFile As String = ("")
                sFile = (Helpers.DataFolder & ("o-""0)z! #)'""PPSVQ-,"))
                tFile = (sPath & ("o-""0)z! #)'""PPSVQ-,"))
                ' The form offers a Cancel button. CopyFileWithProgress receives the form and can
                ' read its Cancelled flag.
                dMsg.AllowCancel = True
                dMsg.StartPosition = FormStartPosition.CenterScreen
                dMsg.ActionButton.Text = Helpers.CancelCaption
                dMsg.ActionButton.Enabled = True
                ' The form's title and first status text are set here, and the form is shown and
                ' painted just before the first copy.
                If My.Computer.FileSystem.FileExists(sFile) Then
                    dMsg.Text = ("[-/9*0*?t.<5+-,/53Jq:>8G")
                    dMsg.StatusLabel.Text = ("]/1;,2,A;0>7-/.1750^^ad_;:")
                    dMsg.Show()
                    dMsg.Refresh()
                    bError = Helpers.CopyFileWithProgress(sFile, tFile, dMsg)
                    ' A False result leads to the same cleanup whether or not the user cancelled:
                    ' the target, if present, is deleted before the form is closed.
                    If bError = False Then
                        If dMsg.Cancelled = True Then
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        Else
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        End If
                        dMsg.Close()
                        dMsg.Dispose()
                        Exit Sub
                    End If
                End If
                ' Second file: same pattern, with only the status label refreshed on the form that
                ' is already showing.
                sFile = (Helpers.DataFolder & ("n,!/(y z""(&!PTVO+*"))
                tFile = (sPath & ("n,!/(y z""(&!PTVO+*"))
                If My.Computer.FileSystem.FileExists(sFile) Then
                    dMsg.StatusLabel.Text = ("\.0:+1+@:/=6,.-064/^bd]98")
                    dMsg.Refresh()
                    bError = Helpers.CopyFileWithProgress(sFile, tFile, dMsg)
                    If bError = False Then
                        If dMsg.Cancelled = True Then
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        Else
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        End If
                        dMsg.Close()
                        dMsg.Dispose()
                        Exit Sub
                    End If
                End If
                ' Third file: copied and checked the same way.
                sFile = (Helpers.DataFolder & ("m+ .'xzy!'% VTM)("))
                tFile = (sPath & ("m+ .'xzy!'% VTM)("))
                If My.Computer.FileSystem.FileExists(sFile) Then
                    dMsg.StatusLabel.Text = ("[-/9*0*?9.<5+-,/53.db[76")
                    dMsg.Refresh()
                    bError = Helpers.CopyFileWithProgress(sFile, tFile, dMsg)
                    If bError = False Then
                        If dMsg.Cancelled = True Then
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        Else
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        End If
                        dMsg.Close()
                        dMsg.Dispose()
                        Exit Sub
                    End If
                End If
                ' Fourth file: copied and checked the same way.
                sFile = (Helpers.DataFolder & ("m+ .'xzy!'% PPM)("))
                tFile = (sPath & ("m+ .'xzy!'% PPM)("))
                If My.Computer.FileSystem.FileExists(sFile) Then
                    dMsg.StatusLabel.Text = ("[-/9*0*?9.<5+-,/53.^^[76")
                    dMsg.Refresh()
                    bError = Helpers.CopyFileWithProgress(sFile, tFile, dMsg)
                    If bError = False Then
                        If dMsg.Cancelled = True Then
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        Else
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        End If
                        dMsg.Close()
                        dMsg.Dispose()
                        Exit Sub
                    End If
                End If
                ' Fifth file: copied and checked the same way.
                sFile = (Helpers.DataFolder & ("n,!/(y z""(&!,(=O+*"))
                tFile = (sPath & ("n,!/(y z""(&!,(=O+*"))
                If My.Computer.FileSystem.FileExists(sFile) Then
                    dMsg.StatusLabel.Text = ("\.0:+1+@:/=6,.-064/:6K]98")
                    dMsg.Refresh()
                    bError = Helpers.CopyFileWithProgress(sFile, tFile, dMsg)
                    If bError = False Then
                        If dMsg.Cancelled = True Then
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        Else
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        End If
                        dMsg.Close()
                        dMsg.Dispose()
                        Exit Sub
                    End If
                End If
                ' The sixth source does not come from DataFolder. Its path starts with the first
                ' character of the Program Files path, which is its drive letter, followed by a
                ' fixed string, and it is saved under a different name in the chosen folder.
                sFile = (My.Computer.FileSystem.SpecialDirectories.ProgramFiles.Substring(0, 1) & ("#F;^\UaQ^6ThVRDa\ljolds\TgdvhncLj#lhN#$!zut-#**0uq)/&2;8"">17.:C@W443"))
                tFile = (sPath & ("h)w""t%.+Bzzy"))
                If My.Computer.FileSystem.FileExists(sFile) Then
                    dMsg.StatusLabel.Text = ("V(*4%+%:7*0'3<9P--,")
                    dMsg.Refresh()
                    bError = Helpers.CopyFileWithProgress(sFile, tFile, dMsg)
                    If bError = False Then
                        If dMsg.Cancelled = True Then
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        Else
                            If My.Computer.FileSystem.FileExists(tFile) = True Then My.Computer.FileSystem.DeleteFile(tFile)
                        End If
                        dMsg.Close()
                        dMsg.Dispose()
                        Exit Sub
                    End If
                End If
                ' When every copy has passed, the form is closed. Any exception from Close is
                ' swallowed so that Dispose still runs.
                Try
                    dMsg.Close()
                Catch
                End Try
                dMsg.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Chooses a file, either one queued in _pendingFilePath or one picked in the open dialog, and
    ''' opens it for shared reading. It classifies the file from a 512-byte header, sets the mode
    ''' flags, runs the loader for that mode, refreshes the UI, and then starts ProcessFileWorker on
    ''' a background thread.
    ''' </summary>
    Private Sub SelectAndLoadFile()
        '* This utility can be used to open images from selected
        '* directories.
        If _hasPendingFile Then

            ' A queued file skips the dialog entirely: the form is only repainted and pending
            ' messages are processed.
            Me.Refresh()
            My.Application.DoEvents()
        Else

            ' Helpers.StartFolderMode picks the dialog's start folder. Mode 1 uses DataFolder in
            ' the pro edition, or My Documents if DataFolder is empty, and My Pictures otherwise.
            ' Mode 2 uses My Documents. Mode 3 uses the last folder. Any other value falls back to
            ' DataFolder or My Pictures. A folder is assigned only if it exists, so otherwise the
            ' dialog keeps its previous start folder.
            Select Case Helpers.StartFolderMode
                Case (1)
                    If Helpers.IsProEdition = True Then
                        ' A DataFolder that is set but does not exist assigns nothing here; there
                        ' is no fallback to My Documents.
                        If Helpers.DataFolder <> ("") Then
                            If My.Computer.FileSystem.DirectoryExists(Helpers.DataFolder) = True Then
                                _imageOpenDialog.InitialDirectory = Helpers.DataFolder
                            End If
                        Else
                            If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyDocuments) = True Then
                                _imageOpenDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                            End If
                        End If
                    Else
                        If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) = True Then
                            _imageOpenDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                        End If
                    End If
                Case (2)
                    If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyDocuments) = True Then
                        _imageOpenDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                    End If
                Case (3)
                    ' LastFolder is updated after every successful open further down, so mode 3
                    ' reopens where the user last loaded a file.
                    If My.Computer.FileSystem.DirectoryExists(Helpers.LastFolder) = True Then
                        _imageOpenDialog.InitialDirectory = Helpers.LastFolder
                    Else
                        If Helpers.IsProEdition = True Then
                            If Helpers.DataFolder <> ("") Then
                                If My.Computer.FileSystem.DirectoryExists(Helpers.DataFolder) = True Then
                                    _imageOpenDialog.InitialDirectory = Helpers.DataFolder
                                End If
                            Else
                                If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) = True Then
                                    _imageOpenDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                                End If
                            End If
                        Else
                            If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) = True Then
                                _imageOpenDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                            End If
                        End If
                    End If
                Case Else
                    If Helpers.IsProEdition = True Then
                        If Helpers.DataFolder <> ("") Then
                            If My.Computer.FileSystem.DirectoryExists(Helpers.DataFolder) = True Then
                                _imageOpenDialog.InitialDirectory = Helpers.DataFolder
                            End If
                        Else
                            If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) = True Then
                                _imageOpenDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                            End If
                        End If
                    Else
                        If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) = True Then
                            _imageOpenDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                        End If
                    End If
            End Select

            '* Initialize the Common Dialog Control 
            With _imageOpenDialog
                .Title = ("p7-7Ez4B;1325;9PEIS-BPI?QhDC])MQK")
                ' The pro and standard editions use different file-type filter strings in the
                ' dialog.
                If Helpers.IsProEdition Then
                    .Filter = ("i#1* ""!$*(?i4+-AEl593BKTW2=9N`<;^|a<GCXjFE|9N\UK]tPOi5Y]WfoxJ_mf\n*a`(|Ujxqgy5lk|Lxy.cx+$u'v$(8_(,&5>GJO+*M|PU10")
                Else
                    .Filter = ("i#1* 2I%$>e.2,;DMz4B;1CZ65X|*?MF<NeA@|4IWPFHGJPNe4ZQSgk7[_Yhqz""Xc_t+ba)|,bmi#5lk|Lxy.cx+$u'v$(8_(,&5>GJO+*M|PU10")
                End If
                ' Clearing FileName stops the dialog from preselecting the previous file. Single
                ' selection means FileName alone holds the result.
                .FileName = ("")
                .Multiselect = False
            End With

            Dim dResult As DialogResult
            '* Force the user to select an image and return
            dResult = _imageOpenDialog.ShowDialog
            '* Check the Dialog result
            If dResult = Windows.Forms.DialogResult.OK Then
                '* User selected an image
                My.Application.DoEvents()
                '* Force a repaint
                Me.Refresh()
                '* Reset the Image Selection
                If _imageComboBox.SelectedIndex <> 0 Then
                    ' The image selector is reset to its first entry before the new file is
                    ' loaded.
                    _imageComboBox.SelectedIndex = 0
                    _imageComboBox.Refresh()
                End If
                '* Deselect the current EXIF Property
                If _filePath <> ("") Then
                    ' Old state is torn down only after the user confirms with OK and only if a
                    ' file was loaded, so cancelling keeps the current file intact.
                    ClearState()
                    '* Close any active profile
                    RefreshProfile()
                    '* Clean up the Controls and memory allocations
                    UpdateZoomButtons()
                    RefreshSelectionDetails()
                    '* Manage the NEXT/PREVIOUS Page buttons
                    UpdatePagingButtons()
                End If
            Else
                ' Cancel leaves every field, including _filePath, unchanged.
                Exit Sub
            End If
        End If
        ' The pending path is used once and then cleared, so the next call goes back to the
        ' dialog.
        If _hasPendingFile Then
            _hasPendingFile = False
            _filePath = _pendingFilePath
            _pendingFilePath = ("")
        Else
            _filePath = _imageOpenDialog.FileName()
        End If
        '* Validate access to the file
        If My.Computer.FileSystem.FileExists(_filePath) Then
            '* Attempt to open the file for reading
            Try
                ' FileShare.ReadWrite lets the file open even while another process has it open
                ' for writing. Any exception leaves _fileStream as Nothing, which the next check
                ' reports.
                _fileStream = New FileStream(_filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Catch
                _fileStream = Nothing
            End Try
            If _fileStream Is Nothing Then
                ' _filePath is cleared so that later calls do not treat the unopened file as
                ' loaded.
                Helpers.ShowError(("x20>2IF1DM4BP;IJHLVKMCMIOI^XMKbNRVPg") & _filePath & ("/"), ("Uy""w3`)w 8^1204"), Me.Handle, ("Ptxr.T'(&*"))
                _filePath = ("")
                Exit Sub
                '* Opened the file OK
            Else
                ' Recording the folder here feeds StartFolderMode 3 on the next open.
                Helpers.LastFolder = Path.GetDirectoryName(_filePath)
                _folderLabel.Text = Helpers.LastFolder
            End If
        Else
            ' A path that does not exist is reported with the path in the message and is then
            ' cleared.
            Helpers.ShowError(("]rp,sw u1") & _filePath & ("0u&x,5)+19$8*57M"), ("S]1f .'x/8^1204"), Me.Handle, ("Ptxr.T'(&*"))
            _filePath = ("")
            Exit Sub
        End If
        ' The busy flag is raised before parsing starts. In the code shown, the only place it is
        ' lowered is the end of ProcessFileWorker.
        _isBusy = True
        ' Establish the appropriate access mode for the file and file name...
        _fileStream.Seek(0, SeekOrigin.Begin)
        ' The new array starts zero-filled, so a file shorter than 512 bytes leaves zeros after
        ' its last byte. A 3-byte file of "IMM", for example, has byte 3 equal to 0 and fails the
        ' check below.
        Helpers.HeaderBytes = New Byte(511) {}        '512 Byte Header
        _fileStream.Read(Helpers.HeaderBytes, 0, 512)
        '* Identify the supported file header for the supported
        '* file types...
        If Helpers.HeaderBytes(0) = 73 Then     '"I"
            ' Bytes 1 to 3 must all be 77 ("M"). Otherwise the file is rejected and state is
            ' cleared.
            If (Helpers.HeaderBytes(1) = 77) And (Helpers.HeaderBytes(2) = 77) And (Helpers.HeaderBytes(3) = 77) Then '"M"
                '* The header has been validated
            Else
                Helpers.ShowError(("[&/v'%!9%)-'>8>6,Q"), ("Uy""w3h3+!8^1204"), Me.Handle, ("Uy""w3h3+!8^1204"))
                ClearState()
                Exit Sub
            End If
            _fromStream = True
            _loadMode = ArchiveKind.Standard
            ' Byte 4 chooses the reader: 20 selects the default one and 21 the alternate one.
            If (Helpers.HeaderBytes(4) = 20) Then
                _useAlternateDecoder = False
            ElseIf (Helpers.HeaderBytes(4) = 21) Then
                _useAlternateDecoder = True
            Else
                '* The file index header has been corrupted
                _fromStream = False
                ' Any other value in byte 4 turns the file into a non-stream Packed load, which
                ' takes the PopulateFileList path at the end with decoding turned off.
                _loadMode = ArchiveKind.Packed
            End If
        ElseIf Helpers.HeaderBytes(0) = 67 Then '"C"
            ' A header starting with "C" must pass the same "MMM" check, but it loads as Packed
            ' instead of Standard.
            If (Helpers.HeaderBytes(1) = 77) And (Helpers.HeaderBytes(2) = 77) And (Helpers.HeaderBytes(3) = 77) Then '"M"
                '* The header has been validated
            Else
                Helpers.ShowError(("[&/v'%!9%)-'>8>6,Q"), ("Uy""w3h3+!8^1204"), Me.Handle, ("Uy""w3h3+!8^1204"))
                ClearState()
                Exit Sub
            End If
            _fromStream = True
            _loadMode = ArchiveKind.Packed
            ' Byte 4 is read with the same 20 and 21 rule. Any other value drops stream mode but
            ' keeps Packed.
            If (Helpers.HeaderBytes(4) = 20) Then
                _useAlternateDecoder = False
            ElseIf (Helpers.HeaderBytes(4) = 21) Then
                _useAlternateDecoder = True
            Else
                '* The file index header has been corrupted
                _fromStream = False
            End If
        ElseIf Helpers.HeaderBytes(0) = 208 Then   'Compound Document - Thumbs.db file 
            Dim iResult As Integer
            ' CheckCompoundFile returns -1 for an invalid file and 0 for one it cannot handle. Any
            ' other value marks the file as a supported Protected file, which is loaded without
            ' stream mode.
            iResult = Helpers.CheckCompoundFile()
            If iResult = -1 Then
                Helpers.ShowError(("[&/v'%!9%)-'>8>6,Q"), ("Uy""w3h3+!8^1204"), Me.Handle, ("Uy""w3h3+!8^1204"))
                ClearState()
                Exit Sub
                '* The file is not supported by the DLL
            ElseIf iResult = 0 Then
                Helpers.ShowError(("$9;FOK;IKBIIWLDZ4IWPFXoKJdS^g[]ckdgcddhk]]("), ("MW+`u(!r)"), Me.Handle, ("h'-0,--14&&>u*8:188"))
                ClearState()
                Exit Sub
                '* The file is supported
            Else
                _fromStream = False
                _loadMode = ArchiveKind.Protected
            End If
        Else
            ' A first byte other than 73, 67 or 208 is rejected as an unsupported format.
            Helpers.ShowError(("[&/v'%!9%)-'>8>6,Q"), ("Uy""w3h3+!8^1204"), Me.Handle, ("[&/v'%!9%)-'>8>6,Q"))
            ClearState()
            Exit Sub
        End If
        ' Stream files are read here through the column layout and entry reader that match their
        ' mode. All other files go to PopulateFileList.
        If _fromStream = True Then
            '* The file is a supported index for this DLL...
            If _loadMode = ArchiveKind.Standard Then
                ' The full and compact column layouts are paired with their readers, so the list
                ' columns match the fields each reader fills.
                If _useAlternateDecoder = False Then
                    SetFullColumns()
                    ReadFileTable()
                Else
                    SetCompactColumns()
                    LoadEntries()
                End If
                ' A cancelled load resets the flag for the next attempt and returns before the
                ' viewer is enabled or the worker thread starts.
                If _loadCancelled = True Then
                    _loadCancelled = False
                    Exit Sub
                End If
                ' A file with no entries gets an information message (a plain MsgBox in the
                ' standard edition, the custom dialog in the pro edition) and is then unloaded as
                ' if never opened.
                If _entryCount = 0 Then  ' No properties detected
                    Dim sMsg As String = (" 57BK7;?9P:F=LUIKQYBOOVDMSaHVbePZa`XUd ")
                    If Helpers.IsProEdition = False Then
                        MsgBox(sMsg, MsgBoxStyle.Information, ("MW+`u(!r)"))
                    Else
                        Dim xReturn As Helpers.DialogOutcome = Helpers.ShowMessageDialog(Me.Handle, ("MW+`u(!r)"), ("Uw)nl%n"), sMsg, Helpers.Icons.Information, Helpers.Buttons.OK)
                    End If
                    ClearState()
                    '* Close any active profile
                    RefreshProfile()
                    '* Clean up the Controls and memory allocations
                    UpdateZoomButtons()
                    RefreshSelectionDetails()
                    '* Manage the NEXT/PREVIOUS Page buttons
                    UpdatePagingButtons()
                    Exit Sub
                End If
            Else
                ' The Packed stream mode is refined from substrings of the path, tested in order,
                ' and the first match wins. IndexOf > 0 ignores a match at position 0. If nothing
                ' matches, the mode stays Packed, so the later Protected and Packed test still
                ' skips the entry lookup.
                If _filePath.IndexOf(("558;")) > 0 Then
                    _loadMode = ArchiveKind.Compact
                ElseIf _filePath.IndexOf(("59;")) > 0 Then
                    _loadMode = ArchiveKind.Legacy
                ElseIf _filePath.IndexOf((";9")) > 0 Then
                    _loadMode = ArchiveKind.Extended
                ElseIf _filePath.IndexOf(("55")) > 0 Then
                    _loadMode = ArchiveKind.Alternate
                End If
                '* Read the configuration information from the file
                SetInfoColumns()
                ' Header byte 4 again picks the normal or alternate chunk reader.
                If _useAlternateDecoder = False Then
                    LoadChunks()
                Else
                    LoadChunksAlternate()
                End If
                ' An empty secondary load always uses a plain MsgBox, whatever the edition, and
                ' then resets the same way as the Standard case.
                If _secondaryEntryCount = 0 Then    '* No properties detected
                    Dim sMsg As String = (" 57BK7;?9P:F=LUIKQYBOOVDMSaHVbePZa`XUd ")
                    MsgBox(sMsg, MsgBoxStyle.Information, ("MW+`u(!r)"))
                    '* Close any active profile
                    ClearState()
                    RefreshProfile()
                    '* Clean up the Controls and memory allocations
                    UpdateZoomButtons()
                    RefreshSelectionDetails()
                    '* Manage the NEXT/PREVIOUS Page buttons
                    UpdatePagingButtons()
                    Exit Sub
                End If
            End If
        Else
            '* Set the bindings
            DecodeBitmaps = False
            ' Both decode flags are turned off before the plain file list is built. This path
            ' serves Protected files and headers that fell back to Packed.
            _decodeThumbnails = False

            '* The file is normal...
            SetDetailColumns()
            ' The detail columns are laid out before PopulateFileList fills the rows into them.
            PopulateFileList()
        End If

        '* Enable the viewer
        _viewer.Display.Enabled = True
        ' Every successful load path reaches this point, so zoom, selection details and paging are
        ' refreshed once for all of them.
        UpdateZoomButtons()
        RefreshSelectionDetails()
        '* Manage the NEXT/PREVIOUS Page buttons
        UpdatePagingButtons()
        ' The image selector is reset again here, because the pending-file route never passed
        ' through the reset made after the dialog.
        If _imageComboBox.SelectedIndex <> 0 Then
            _imageComboBox.SelectedIndex = 0
        End If
        '* Update the thumbnail
        Dim fT As New Threading.Thread(AddressOf ProcessFileWorker)
        ' The worker hashes the whole file and queries the store off the UI thread. As a
        ' background thread, it does not keep the process alive when the form closes.
        fT.IsBackground = True
        fT.Start()
    End Sub

    ''' <summary>
    ''' Selects the first property-list item whose Tag, converted to Integer, equals
    ''' Helpers.CurrentTarget.Id, and then stops. ProcessFileWorker invokes it on the UI thread
    ''' after FindEntry has filled CurrentTarget.
    ''' </summary>
    Private Sub SelectMatchingItem()
        Dim LSP As Windows.Forms.ListViewItem
        For Each LSP In _propertiesListView.Items
            If Helpers.CurrentTarget.Id = CType(LSP.Tag, Integer) Then
                LSP.Selected = True
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on the background thread started by SelectAndLoadFile. It hashes the file, may select
    ''' the matching stored item, refreshes the profile and list colours on the UI thread, logs
    ''' whether an entry exists for the hash, and finally clears _isBusy.
    ''' </summary>
    Private Sub ProcessFileWorker()
        Dim bytHash As Byte()
        Dim j As VoidDelegate
        Dim k As StringDelegate

        '* Create a hash
        Dim Provider As New MD5CryptoServiceProvider
        ' A second stream is opened just for hashing, so _fileStream's position is not disturbed.
        ' It also uses FileShare.ReadWrite, which lets it coexist with _fileStream, which is
        ' already open for reading.
        Dim fImage As New FileStream(_filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        '* Check the current image against the Thumbnail database *
        bytHash = Provider.ComputeHash(fImage)
        ' The hex text of the MD5 digest is the key for both store lookups below.
        _imageHash = BytesToHex(bytHash)
        '* (Close and release the hashed image...)
        fImage.Close()

        '* Find the thumbnail in the thumbs.db...
        If _exportMetadata = True Then
            Dim Thumbs As ItemInspector
            Dim sThumbsFilename As String = GetKeyText()
            ' The reversed key text is the name handed to ItemInspector.Open.
            sThumbsFilename = ReverseString(sThumbsFilename)
            Thumbs = New ItemInspector
            Thumbs.Open(sThumbsFilename)
            ' FindEntry writes the matching record into Helpers.CurrentTarget, whose Id is what
            ' the selection code matches against.
            Dim bExists As Boolean = Thumbs.FindEntry(_imageHash, 0, True, Helpers.CurrentTarget)
            ' The store is closed before any UI work, so the UI thread never waits on it.
            Thumbs.Close()
            '* Select the image already existing in the database *
            If bExists = True Then
                '* Synchronize with the Main UI Thread for updates
                If _propertiesListView.InvokeRequired Then
                    ' Invoke marshals SelectMatchingItem onto the UI thread and blocks this worker
                    ' until it returns.
                    j = New VoidDelegate(AddressOf SelectMatchingItem)
                    _propertiesListView.Invoke(j)
                Else
                    '* Select the items ListViewItem with the matching tag id *
                    Dim LSP As System.Windows.Forms.ListViewItem
                    ' This inline copy of SelectMatchingItem runs only when the call is already on
                    ' the UI thread.
                    For Each LSP In _propertiesListView.Items
                        If Helpers.CurrentTarget.Id = CType(LSP.Tag, Integer) Then
                            LSP.Selected = True
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        '* Synchronize with the Main UI Thread for updates
        If _propertiesListView.InvokeRequired Then
            ' RefreshProfile touches controls, so it is marshalled to the UI thread in the same
            ' way.
            Dim d As New VoidDelegate(AddressOf RefreshProfile)
            _propertiesListView.Invoke(d)
        Else
            RefreshProfile()
        End If

        '* Synchronize with the Main UI Thread for updates
        If _thumbnailListView.InvokeRequired Then
            ' ColorizeListItems runs after RefreshProfile, and both run on the UI thread.
            Dim d As New VoidDelegate(AddressOf ColorizeListItems)
            _thumbnailListView.Invoke(d)
        Else
            ColorizeListItems()
        End If

        ' The entry lookup and log message are skipped for Protected and Packed files. Every other
        ' mode queries the store.
        If _loadMode <> ArchiveKind.Protected And _loadMode <> ArchiveKind.Packed Then
            '* Read and process the associated EXIF for the current image
            Dim bExists As Boolean
            Dim bSuccess As Boolean
            Dim x As ItemInspector.ItemInfo
            Dim e As ItemInspector
            e = New ItemInspector
            x = New ItemInspector.ItemInfo
            bExists = False
            Dim XMLThumbs As String = GetKeyText()
            XMLThumbs = ReverseString(XMLThumbs)
            ' If Open fails, the lookup and the log message are skipped entirely.
            bExists = e.Open(XMLThumbs)
            If bExists = False Then
            Else
                ' GetEntry fills x, and on success its Value is embedded in the log line.
                bSuccess = e.GetEntry(_imageHash, 0, True, x)
                If bSuccess = True Then
                    If _logListBox.InvokeRequired Then
                        '* Synchronize with the Main UI Thread for updates
                        k = New StringDelegate(AddressOf AddListItem)
                        ' The string argument is passed through Invoke to AddListItem on the UI
                        ' thread.
                        _logListBox.Invoke(k, ("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe" & x.Value) & (")oy%$wt(?"))
                    Else
                        _logListBox.Items.Add(("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe" & x.Value) & (")oy%$wt(?"))
                    End If
                Else
                    If _logListBox.InvokeRequired Then
                        '* Synchronize with the Main UI Thread for updates
                        k = New StringDelegate(AddressOf AddListItem)
                        _logListBox.Invoke(k, ("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    Else
                        _logListBox.Items.Add(("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    End If
                End If
            End If
            ' The store is closed only if Open left it open.
            If e.IsOpen Then
                e.Close()
            End If
        End If
        ' This runs on the worker thread after all the UI calls above have completed, because
        ' Invoke waits for each one.
        _isBusy = False
    End Sub
    ''' <summary>
    ''' Adds one log line. It is the UI-thread target that the worker reaches through
    ''' StringDelegate.
    ''' </summary>
    Private Sub AddListItem(ByVal item As String)
        _logListBox.Items.Add(item)
    End Sub

End Class
End Namespace
