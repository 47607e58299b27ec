''' <summary>
''' Supplies WinForms helpers: it fills a ListView with one row per six-field record, colours or
''' selects rows by their installed and status cells, and later takes the coloured rows back out of
''' the selection. It also reads rows back as comma-joined strings, edits ListBox items and
''' selection, drives the progress bar and two labels on frmMain, and shows a zip-file open dialog.
''' ListView_UnSelectDisabledLine reads cells through the COLUMN_ indexes, which follow the column
''' order ListView_Item_Add creates. ProgressBarSetup clears the CancelProcessing flag that
''' IsCancelled returns, and sets the range and step that ProgressUpdate then uses.
''' </summary>
Public Class clsFormDialogs : Implements IDisposable

    ''' <summary>
    ''' Cell indexes inside a row: 0 is the first column, then installed, initialized and status, in
    ''' the order ListView_Item_Add adds them.
    ''' </summary>
    Private Const COLUMN_VERSION As Integer = 0

    Private Const COLUMN_INSTALLED As Integer = 1

    Private Const COLUMN_INITIALIZED As Integer = 2

    Private Const COLUMN_STATUS As Integer = 3
    '
    Private COLOR_DISABLED As Color = Color.Gray

    ''' <summary>
    ''' Fore colour for rows that are not installed or whose status is exactly "Not Installed/Not
    ''' Available" or "Installed".
    ''' </summary>
    Private COLOR_NOTFOUND As Color = Color.Red

    ''' <summary>
    ''' Back colour given to a row when ListView_UnSelectDisabledLine takes it out of the selection.
    ''' </summary>
    Private COLOR_NOTSELECTED As Color = Color.White

    Private disposedValue As Boolean

    Private CancelProcessing As Boolean = False

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Appends one row from itemList, which needs at least six entries: 0 first column, 1 installed
    ''' as text CBool accepts such as "True" or "False", 2 initialized, 3 status, 4 and 5 for the
    ''' last two columns. A short list or non-Boolean text throws, the row may stay half built, and
    ''' the message goes to lblMessage.
    ''' </summary>
    Public Sub ListView_Item_Add(itemList As List(Of String), lv As System.Windows.Forms.ListView, lblMessage As Label)

        Try

            ' Taken before the add, so it is the index the new row gets at the end of Items; with
            ' an empty list it is 0.
            Dim li As Integer = lv.Items.Count
            ' Headers are created only while the list has no rows, so later calls reuse them.
            If li = 0 Then
                With lv
                    .Columns.Add(New ColHeader("Civil 3D Version", 90, HorizontalAlignment.Center, False))
                    .Columns.Add(New ColHeader("C3D is Installed", 90, HorizontalAlignment.Center, False))
                    .Columns.Add(New ColHeader("C3D is Initialized", 90, HorizontalAlignment.Center, False))
                    .Columns.Add(New ColHeader("Configuration Status", 200, HorizontalAlignment.Center, False))
                    .Columns.Add(New ColHeader("Installed Version", 90, HorizontalAlignment.Center, False))
                    .Columns.Add(New ColHeader("Version Date", 75, HorizontalAlignment.Center, False))
                End With
            End If

            With lv
                .Items.Add(itemList(0))
                .Items(li).SubItems.Add(itemList(1))
                .Items(li).SubItems.Add(itemList(2))
                .Items(li).SubItems.Add(itemList(3))
                ' Entry 5 goes before entry 4 so the two land under Installed Version and Version
                ' Date.
                .Items(li).SubItems.Add(itemList(5))
                .Items(li).SubItems.Add(itemList(4))

                ' The first true case wins. Example: installed "True" with status "Update Pending
                ' (x)" skips the first three cases and the case-insensitive InStr finds the
                ' phrase, so the row is selected; installed "False" turns the row red whatever the
                ' status. Any other status leaves the row as added.
                Select Case True
                    Case Not CBool(itemList(1))
                        .Items(li).ForeColor = COLOR_NOTFOUND
                    Case itemList(3) = "Not Installed/Not Available"
                        .Items(li).ForeColor = COLOR_NOTFOUND
                    Case itemList(3) = "Installed"
                        .Items(li).ForeColor = COLOR_NOTFOUND
                    Case InStr(itemList(3), "Update Pending", CompareMethod.Text) > 0
                        .Items(li).Selected = True
                End Select

            End With

        Catch ex As Exception
            lblMessage.Text = "Exception: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Takes out of the selection every selected row that ListView_Item_Add would colour red, and
    ''' resets its back colour; other rows stay selected. Any error, such as a cell CBool rejects,
    ''' ends the pass silently.
    ''' </summary>
    Public Sub ListView_UnSelectDisabledLine(lv As System.Windows.Forms.ListView)

        Try
            If lv.SelectedItems.Count > 0 Then
                ' Walked backwards, and each row coloured before it is deselected, because
                ' deselecting a row takes it out of SelectedItems.
                For i As Integer = lv.SelectedItems.Count - 1 To 0 Step -1
                    Select Case True
                        Case Not CBool(lv.SelectedItems.Item(i).SubItems(COLUMN_INSTALLED).Text)
                            lv.SelectedItems.Item(i).BackColor = COLOR_NOTSELECTED
                            lv.SelectedItems.Item(i).Selected = False
                        Case lv.SelectedItems.Item(i).SubItems(COLUMN_STATUS).Text = "Not Installed/Not Available"
                            lv.SelectedItems.Item(i).BackColor = COLOR_NOTSELECTED
                            lv.SelectedItems.Item(i).Selected = False
                        Case lv.SelectedItems.Item(i).SubItems(COLUMN_STATUS).Text = "Installed"
                            lv.SelectedItems.Item(i).BackColor = COLOR_NOTSELECTED
                            lv.SelectedItems.Item(i).Selected = False
                        Case Else
                            lv.SelectedItems.Item(i).Selected = True
                    End Select
                Next
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Each selected row, or each row when SelectedOnly is False, becomes one string of all its
    ''' cells joined by commas; cells "A", "B", "C" give "A,B,C". If an error occurs, the list is
    ''' returned empty rather than partly filled.
    ''' </summary>
    Public Function ListView_GetItems(lv As System.Windows.Forms.ListView, Optional SelectedOnly As Boolean = True) As List(Of String)

        Dim myList As New List(Of String)

        Try
            ' Both branches yield ListViewItem sequences; ToList takes a snapshot so the loop
            ' works on a fixed list.
            Dim rows As List(Of ListViewItem) = If(SelectedOnly, lv.SelectedItems.Cast(Of ListViewItem)(), lv.Items.Cast(Of ListViewItem)()).ToList()
            If rows.Count > 0 Then

                For r As Integer = 0 To rows.Count - 1
                    Dim strcolumns As String = ""
                    For col As Integer = 0 To rows(r).SubItems.Count - 1
                        If col = 0 Then
                            strcolumns = rows(r).SubItems(col).Text
                        Else
                            strcolumns = strcolumns & "," & rows(r).SubItems(col).Text
                        End If
                    Next
                    myList.Add(strcolumns)
                Next
            End If
        Catch
            myList.Clear()
        End Try

        Return myList

    End Function

    ''' <summary>
    ''' Selects strEntry, then removes the first item equal to it; an entry not in the list leaves
    ''' Items unchanged.
    ''' </summary>
    Public Sub ListBoxItems_RemoveItem(lBox As ListBox, strEntry As String)

        lBox.SelectedItem = strEntry
        lBox.Items.Remove(strEntry)

    End Sub

    Public Sub ListBoxItems_RemoveSelected(lBox As ListBox)

        ' The selection is copied first because each removal changes SelectedItems, and
        ' enumerating a collection while it changes throws.
        For Each SelItem In lBox.SelectedItems.Cast(Of Object)().ToList()
            lBox.Items.Remove(SelItem)
        Next

    End Sub

    ''' <summary>
    ''' Ends with strEntry selected when bValue is True and deselected when False; the IndexOf check
    ''' skips SetSelected when the entry is absent, since an index of -1 would throw.
    ''' </summary>
    Public Sub ListBoxItems_SelectText(lBox As ListBox, bValue As Boolean, strEntry As String)

        lBox.SelectedItem = strEntry
        If Not bValue AndAlso lBox.Items.IndexOf(strEntry) >= 0 Then lBox.SetSelected(lBox.Items.IndexOf(strEntry), False)


    End Sub

    ''' <summary>
    ''' In a single-selection ListBox each True call replaces the previous one, so only the last
    ''' item stays selected.
    ''' </summary>
    Public Sub ListBoxItems_SelectAll(lBox As ListBox, bValue As Boolean)

        For i As Integer = 0 To lBox.Items.Count - 1
            lBox.SetSelected(i, bValue)
        Next
 
    End Sub

    ''' <summary>
    ''' Returns each item's ToString, all items by default, unlike ListView_GetItems, which defaults
    ''' to selected rows only.
    ''' </summary>
    Public Function ListBoxItems_Get(lBox As ListBox, Optional SelectedOnly As Boolean = False) As List(Of String)

        Dim myList As New List(Of String)

        If SelectedOnly Then
            For Each lboxItem In lBox.SelectedItems
                myList.Add(lboxItem.ToString)
            Next
        Else
            For Each lboxItem In lBox.Items
                myList.Add(lboxItem.ToString)
            Next
        End If

        Return myList

    End Function

    Public Sub ProgressBarAtMax()

        frmMain.pBar.Value = frmMain.pBar.Maximum

    End Sub

    ''' <summary>
    ''' With the defaults, 0 to 100 by 1, a hundred ProgressUpdate calls fill the bar. Value is set
    ''' last so it lies in the new range; errors from the bar or labels are ignored.
    ''' </summary>
    Public Sub ProgressBarSetup(Optional minValue As Integer = 0, Optional maxValue As Integer = 100, Optional barIncrement As Integer = 1)

        CancelProcessing = False

        Try
            With frmMain.pBar
                .Minimum = minValue
                .Maximum = maxValue
                .Step = barIncrement
                .Value = minValue
            End With
            frmMain.lblMajor.Text = "Initializing"
            frmMain.lblMinor.Text = ""
        Catch
        End Try

        ' Lets the form repaint the reset bar and labels before the caller's work continues on the
        ' UI thread.
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' PerformStep stops at Maximum, so with Step 1 and Maximum 100 the hundred-and-first call
    ''' leaves Value at 100. An empty label argument keeps that label's current text.
    ''' </summary>
    Public Sub ProgressUpdate(Optional LabelMajor As String = "", Optional LabelMinor As String = "")

        Try
            frmMain.pBar.PerformStep()
            If LabelMajor.Length > 0 Then frmMain.lblMajor.Text = LabelMajor
            If LabelMinor.Length > 0 Then frmMain.lblMinor.Text = LabelMinor
        Catch
            frmMain.pBar.Value = frmMain.pBar.Maximum
        Finally
            ' Runs even after an error so the form still repaints.
            Application.DoEvents()
        End Try

    End Sub

    Public Function IsCancelled() As Boolean

        Return CancelProcessing

    End Function

    ''' <summary>
    ''' Returns the chosen path, or an empty string if the user cancels. The dialog starts in
    ''' strPath when that folder exists, otherwise at C:\; CheckFileExists accepts only existing
    ''' files, and zip files are the default filter.
    ''' </summary>
    Public Function OpenZipFile(OpenDialog As OpenFileDialog, strPath As String) As String

        With OpenDialog
            .FileName = ""
            If IO.Directory.Exists(strPath) Then
                .InitialDirectory = strPath
            Else
                .InitialDirectory = "C:\"
            End If
            .CheckFileExists = True
            .Multiselect = False
            .Filter = "Zip File (*.zip)|*.zip|All Files (*.*)|*.*"
            .Title = "Open Downloaded Zip File"
            .SupportMultiDottedExtensions = True
            If .ShowDialog = DialogResult.OK Then
                Return .FileName
            Else
                Return ""
            End If
        End With

    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' Holds no resources, so it only records that Dispose has run.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region

End Class
