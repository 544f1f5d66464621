Imports AddinExpress.XL
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Imports AdvancedExcelTemplatesAddIn.AddinModule
Public Class ADXExcelTaskPane1
    Private ExcelApp As Excel._Application
    Private alreadyInitialized As Boolean

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ExcelApp = CurrentInstance.ExcelApp
    End Sub

    Public Sub InitializePane()
        ' Populate this combobox and listbox only if not already loaded
        If Not alreadyInitialized Then
            ' Runs before the combo is filled, so the Contact list is shown by default.
            PopulateFieldList(TypeOfRecord.Contact)
            cboType.Items.AddRange(New Object() {"ACT! -> Excel", "Excel -> ACT!"})

            ' The first field is preselected so that Insert works at once.
            If lstFields.Items.Count > 0 Then
                lstFields.SelectedIndex = 0
            End If
            ' Setting the index raises cboType_SelectedIndexChanged, which sets which buttons are
            ' enabled for that direction.
            If cboType.SelectedIndex = -1 Then
                cboType.SelectedIndex = 0
            End If
            alreadyInitialized = True

            ' If the task pane is made visible after a template has been opened, ensure the currentTemplateType is not overwritten
            ' (or reset to unknown) due to initializing radio buttons, set the radio control and its event handlers to the correct setting
            ' and disable other radio buttons. 
            If Not CurrentInstance.currentTemplateType = ReturnedData.TypeOfMainSourceRecord.Unknown Then
                DisableRadioButtons()
            End If
        End If
    End Sub

    Private Sub btnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsert.Click
        ' Left as Nothing, it adds nothing when concatenated.
        Dim separator As String = Nothing

        If lstFields.SelectedIndex = -1 Then
            System.Windows.Forms.MessageBox.Show("Please select a field!", applicationName)
            Exit Sub
        End If

        ' Get a reference to the active cell
        Dim refCell As Excel.Range = ExcelApp.ActiveCell
        ' Index 0 writes a placeholder into the cell. Index 1 leaves the cell value alone and maps
        ' it through a defined name.
        Select Case cboType.SelectedIndex
            Case 0  ' ACT! to Excel
                ' A value of Nothing means the cell is empty, so the placeholder is written
                ' without asking.
                If refCell.Value() Is Nothing Then
                    refCell.Value() = GetValueToDisplay()
                Else
                    ' Ask if we need to overwrite the cell
                    Dim res As DialogResult = MessageBox.Show("Do you want to overwrite the current cell?" & vbCr & "Click Yes to overwrite or No to append to the cell content.", applicationName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                    If res = DialogResult.Yes Then
                        refCell.Value = GetValueToDisplay()
                    ElseIf res = DialogResult.No Then
                        If refCell.Value.ToString() <> String.Empty AndAlso Not refCell.Value.ToString().EndsWith(" ") Then
                            separator = " "
                        End If
                        refCell.Value = refCell.Value & separator & GetValueToDisplay()
                    ElseIf res = DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If
                ' Is this the first field inserted into the template? Just use first inserted field as a determination of the source ACT record during design time
                ' Later, during merge time, it is theoretically acceptable to mix various types of fields in the same template (in this version)
                If CurrentInstance.currentTemplateType = ReturnedData.TypeOfMainSourceRecord.Unknown Then
                    SetTemplateType()
                End If
            Case 1  ' Excel To Act
                Dim aryNames As List(Of String) = NamesAlreadyAppliedToCell(refCell)
                If aryNames.Count > 0 Then
                    ' Existing ACT_ names on this cell are deleted only on Yes. No leaves the cell
                    ' unchanged.
                    Dim resToDelete As DialogResult = MessageBox.Show("The cell already contains an Excel->ACT Field. Do you want to overwrite it?", applicationName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                    If resToDelete = DialogResult.Yes Then
                        Dim ii As Integer
                        For ii = 0 To aryNames.Count - 1
                            ' Empty entries are skipped so that Names.Item is never asked for a
                            ' blank name.
                            If aryNames(ii) <> String.Empty Then
                                ExcelApp.ActiveWorkbook.Names.Item(aryNames(ii)).Delete()
                            End If
                        Next
                    Else
                        Exit Sub
                    End If
                End If
                Dim AppendName As String
                Dim sPrefix As String = Nothing
                Dim sField As String = Nothing
                ' cboType_SelectedIndexChanged disables the My Record and Variables buttons in
                ' this mode, so the choice is expected to be one of these four.
                If rbContactField.Checked Then
                    sPrefix = "C"
                    sField = "Contact"
                ElseIf rbCompanyField.Checked Then
                    sPrefix = "Y"
                    sField = "Company"
                ElseIf rbGroupField.Checked Then
                    sPrefix = "G"
                    sField = "Group"
                ElseIf rbOppField.Checked Then
                    sPrefix = "O"
                    sField = "Opportunity"
                End If

                ' The field name is encoded so Excel accepts it as a defined name. Spaces become
                ' "??", so Contact "Last Name" becomes "ACT_C_Last??Name". Changing any token
                ' changes every stored name.
                AppendName = String.Format("ACT_{0}_{1}", sPrefix, Replace(lstFields.Items(lstFields.SelectedIndex), " ", "??"))
                AppendName = Replace(AppendName, "/", "?..?")
                ' Spaces are replaced before "/" and "-", and neither replacement produces a
                ' character a later step would match again.
                AppendName = Replace(AppendName, "-", "?.?")
                ' ExistsName searches the whole workbook, so each encoded field can be mapped to
                ' at most one cell.
                If ExistsName(AppendName) Then
                    MessageBox.Show("Another cell is already mapped to this field!", applicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' RefersTo takes the form "='Sheet1'!$B$3", because Range.Address is absolute by
                ' default; the quotes keep a sheet name with spaces or punctuation a valid reference.
                ExcelApp.ActiveSheet.Names.Add(Name:=AppendName, RefersTo:=String.Format("='{0}'!{1}", Replace(ExcelApp.ActiveSheet.Name, "'", "''"), refCell.Address))
                If chkComment.Checked Then
                    ' An existing comment is removed first, so the cell ends up with only the new
                    ' note.
                    If Not refCell.Comment() Is Nothing Then
                        refCell.Comment.Delete()
                    End If
                    refCell.AddComment().Text(String.Format("EXCEL->ACT!: This cell is mapped to the ACT! '{0}' {1} field", lstFields.Items(lstFields.SelectedIndex), sField))
                End If
        End Select

        ' When the last field is reached, the selection wraps back to the first.
        If chkAutoSelect.Checked Then
            'Automatically select the next item in the listbox when a field has been selected
            If lstFields.SelectedIndex < lstFields.Items.Count - 1 Then
                lstFields.SelectedIndex = lstFields.SelectedIndex + 1
            Else : lstFields.SelectedIndex = 0
            End If
        End If

        'Move down to the next row when inserting the field
        If chkMoveDown.Checked Then
            refCell.Offset(1, 0).Activate()
            ' refCell is re-read after moving down, so a move right starts from the new row. With
            ' both boxes checked, B3 goes to B4 and then to C4.
            refCell = ExcelApp.ActiveCell()
        End If

        'Move right to the next cell when inserting a field
        If chkMoveRight.Checked Then refCell.Offset(0, 1).Activate()
        ' Only the last cell reference is released. The Offset and ActiveCell objects are left to
        ' the runtime.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(refCell)
    End Sub

    Private Sub PopulateFieldList(ByVal recType As AddinModule.TypeOfRecord)
        'Make sure that the External .ini file has already been read-in
        'This would take care of the situation that we need to run the task pane even if the initial task pane is not shown
        If CurrentInstance.iniFieldFile IsNot Nothing Then
            Dim i As Integer
            ' The list is only cleared when the ini file is loaded. Otherwise the previous entries
            ' stay.
            lstFields.Items.Clear()
            Dim tmpIniFields As ArrayList = Nothing
            Select Case recType
                ' My Record fields use the same ContactFields section as Contact.
                Case TypeOfRecord.Contact, TypeOfRecord.MyRecord
                    tmpIniFields = CurrentInstance.iniFieldFile.GetSectionKeys("ContactFields")
                Case TypeOfRecord.Company
                    tmpIniFields = CurrentInstance.iniFieldFile.GetSectionKeys("CompanyFields")
                Case TypeOfRecord.Group
                    tmpIniFields = CurrentInstance.iniFieldFile.GetSectionKeys("GroupFields")
                Case TypeOfRecord.Opp
                    tmpIniFields = CurrentInstance.iniFieldFile.GetSectionKeys("OppFields")
                ' Variables have a fixed list of two entries, so tmpIniFields stays Nothing.
                Case TypeOfRecord.Variable
                    lstFields.Items.Add(TODAYS_DATE)
                    lstFields.Items.Add(AUTONUMBER)
            End Select
            If tmpIniFields IsNot Nothing Then
                For i = 0 To tmpIniFields.Count - 1
                    lstFields.Items.Add(tmpIniFields(i))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enable/Disable radio buttons depending on the selected Combo box item
    ''' </summary>
    Private Sub cboType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboType.SelectedIndexChanged
        ' My Record and Variables are only offered for ACT! -> Excel. The comment option only
        ' applies to Excel -> ACT!.
        rbMyRecordField.Enabled = (cboType.SelectedIndex = 0)
        rbVariables.Enabled = (cboType.SelectedIndex = 0)
        chkComment.Visible = (cboType.SelectedIndex = 1)

        ' Contact is re-enabled because a locked template may have disabled it.
        If cboType.SelectedIndex = 1 Then rbContactField.Enabled = True
    End Sub

    ''' <summary>
    ''' Get the content of the text to display in the template cells
    ''' </summary>
    Private Function GetValueToDisplay()
        Dim sPrefix As String = Nothing
        Dim sSuffix As String = "]]"

        If rbContactField.Checked Then
            sPrefix = "[[C:"
        ElseIf rbCompanyField.Checked Then
            sPrefix = "[[Y:"
        ElseIf rbGroupField.Checked Then
            sPrefix = "[[G:"
        ElseIf rbVariables.Checked Then
            sPrefix = "[[V:"
        ElseIf rbMyRecordField.Checked Then
            sPrefix = "[[My:"
        ElseIf rbOppField.Checked Then
            sPrefix = "[[O:"
            Dim currentRowNumber As Integer
            ' Opportunity fields get a row number so that repeated inserts of the same field fill
            ' successive rows.
            currentRowNumber = GetNextValue(sPrefix, lstFields.Items(lstFields.SelectedIndex))
            If currentRowNumber = 0 Then
                MsgBox("You've reached the limit of rows you can insert!", MsgBoxStyle.Exclamation, applicationName)
                Return Nothing
            Else
                sSuffix = ".Row" & currentRowNumber & "]]"
            End If
        End If
        ' For Contact "Last Name" this gives "[[C:Last Name]]". For an opportunity field on row 2
        ' it gives "[[O:Amount.Row2]]".
        Return sPrefix & lstFields.Items(lstFields.SelectedIndex) & sSuffix
    End Function

    Private Function GetNextValue(ByVal prefix As String, ByVal fieldDisplayName As String) As Integer
        ' Scan all the cells on the active worksheet for an existing mapping. If opp/notes/history/attachment/custom field
        ' is already mapped, it should be skipped. If not, increment row number for the current field and enter it in the cell as a merge field
        Dim maxValue As Integer
        maxValue = 0
        Dim xlRange As Excel.Range
        xlRange = ExcelApp.ActiveSheet.UsedRange

        For Each cell In xlRange.Cells
            If Not IsError(cell) Then
                Try
                    If cell.value() IsNot Nothing Then
                        If TypeOf cell.value() Is String Then
                            ' find the position of the next row mapping, and if it's > -1, it is already mapped
                            Dim nextRowPosition As Integer = cell.Value().ToString.IndexOf(prefix & fieldDisplayName & ".Row")
                            If nextRowPosition > -1 Then
                                Dim rowValue As String = Nothing
                                ' this text represents the row number of the already mapped opp/notes/history/attachment field
                                Try
                                    ' The offset of 8 is the 4-character "[[O:" prefix plus the 4
                                    ' characters of ".Row". For "[[O:Amount.Row3]]" found at 0, it
                                    ' reads from 0 + 6 + 8 = 14, giving "3]]", and stripping "]"
                                    ' leaves "3". Only the "[[O:" caller keeps this offset
                                    ' correct.
                                    rowValue = cell.value().ToString.Substring(nextRowPosition + fieldDisplayName.Length + 8).Replace("]", "")
                                Catch ex As Exception
                                End Try
                                ' now we need to determine what number it is
                                If IsNumeric(rowValue) Then
                                    maxValue = Math.Max(maxValue, CInt(rowValue))
                                End If
                            End If

                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Next
        ' UsedRange is released here, but the per-cell objects from the loop are not.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(xlRange)
        ' This is the next free row number. With no mapped cells it is 1, and after "Row3" it is
        ' 4.
        Return maxValue + 1
    End Function

    Private Function NamesAlreadyAppliedToCell(ByVal cell As Excel.Range) As List(Of String)
        Dim aryList As New List(Of String)
        ' Find all names that applied to this worksheet and cell that begin ACT_
        Dim names As Excel.Names
        names = ExcelApp.ActiveWorkbook.Names
        Dim checkAgain As Boolean

        If names.Count > 0 Then
            Dim aryAllNames As New List(Of String)
            Dim ii As Integer

            Dim objName As Excel.Name
            ' Names are copied into a list before testing, because the Catch below deletes names
            ' and would change the collection being walked.
            For Each objName In names
                aryAllNames.Add(objName.Name)
            Next
            For ii = 0 To aryAllNames.Count - 1

                Try
                    ' A sheet's name comes with its sheet in front, as "Sheet1!ACT_C_Last??Name".
                    If NamedRange.LocalName(aryAllNames(ii)).StartsWith("ACT_", StringComparison.Ordinal) Then

                        ' RefersToRange raises an error for a name that does not refer to a range.
                        ' Such a name goes to the Catch, which deletes it.
                        Dim target As Excel.Range = names.Item(aryAllNames(ii)).RefersToRange
                        If target.Address = cell.Address AndAlso target.Worksheet.Name = cell.Worksheet.Name Then
                            If Not checkAgain Then
                                aryList.Add(aryAllNames(ii))
                            Else
                                checkAgain = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' for some reason an exception was raised.
                    ' Perhaps the name is bad/busted. Because it caused an error, let's delete it and try again
                    names.Item(aryAllNames(ii)).Delete()
                    checkAgain = True
                End Try
            Next
        End If

        ' The Names collection is released here. The names themselves come from a separate Item
        ' call.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(names)
        Return aryList
    End Function

    Private Function ExistsName(ByVal sName As String) As Boolean
        Dim names As Excel.Names
        Dim index As Integer
        names = ExcelApp.ActiveWorkbook.Names
        ' Names.Item takes a 1-based index. With no match, the function returns its default of
        ' False.
        For index = 1 To names.Count
            ' names.Item(index) returns a reference to the item in the Name object
            ' collection located at position index; a sheet's name has its sheet in front
            If NamedRange.LocalName(names.Item(index).Name) = sName Then
                ExistsName = True
                Exit For
            End If
        Next index
        System.Runtime.InteropServices.Marshal.ReleaseComObject(names)
    End Function

    Private Function Next_Available_Index(ByVal sName As String) As Integer
        ' This is extremely rude programming but works great.
        ' If you need more than 200 (or even 20) iterations, change to something more robust
        Dim index As Integer
        For index = 1 To 200
            If Not ExistsName(sName & "_" & index) Then
                Next_Available_Index = index
                Exit For
            End If
        Next
    End Function

    Private Sub lstFields_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstFields.DoubleClick
        ' A double-click performs the same insert as the button, with no sender.
        btnInsert_Click(Nothing, Nothing)
    End Sub

    Private Sub MergeFieldTaskPane_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

    End Sub

    Private Sub rbContactField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbContactField.CheckedChanged
        If rbContactField.Checked Then
            PopulateFieldList(TypeOfRecord.Contact)
        End If
    End Sub

    Private Sub rbMyRecordField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbMyRecordField.CheckedChanged
        If rbMyRecordField.Checked Then
            PopulateFieldList(TypeOfRecord.MyRecord)
        End If
    End Sub

    Private Sub rbOppField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOppField.CheckedChanged
        If rbOppField.Checked Then
            PopulateFieldList(TypeOfRecord.Opp)
        End If
    End Sub

    Private Sub rbCompany_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbCompanyField.CheckedChanged
        If rbCompanyField.Checked Then
            PopulateFieldList(TypeOfRecord.Company)
        End If
    End Sub

    Private Sub rbGroupField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbGroupField.CheckedChanged
        If rbGroupField.Checked Then
            PopulateFieldList(TypeOfRecord.Group)
        End If
    End Sub

    Private Sub rbVariables_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbVariables.CheckedChanged
        If rbVariables.Checked Then
            PopulateFieldList(TypeOfRecord.Variable)
        End If
    End Sub

    Private Sub MergeFieldTaskPane_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            ' The pane may be shown many times, and InitializePane only does its work the first
            ' time.
            InitializePane()
        End If
    End Sub

    ' The Template type is set only if one of the secondary records is used, since all secondary records are tied to the
    ' ACT! Contact as a source
    ' If the main source record could be one of Company/Group/Opportunity, then the currentTemplateType is set 
    ' to the proper type according to the field just inserted.
    Private Sub SetTemplateType()
        ' My Record and Variables set no type, so the template stays Unknown and the buttons stay
        ' unlocked.
        If rbContactField.Checked Then
            CurrentInstance.currentTemplateType = ReturnedData.TypeOfMainSourceRecord.Contact
        Else
            If rbCompanyField.Checked Then
                CurrentInstance.currentTemplateType = ReturnedData.TypeOfMainSourceRecord.Company
            ElseIf rbGroupField.Checked Then
                CurrentInstance.currentTemplateType = ReturnedData.TypeOfMainSourceRecord.Group
            ElseIf rbOppField.Checked Then
                CurrentInstance.currentTemplateType = ReturnedData.TypeOfMainSourceRecord.Opportunity
            End If
        End If
        If Not CurrentInstance.currentTemplateType = ReturnedData.TypeOfMainSourceRecord.Unknown Then
            DisableRadioButtons()

        End If
    End Sub

    Private Sub ToggleRadioButtons(ByVal enableContact As Boolean, ByVal enableCompany As Boolean, ByVal enableGroup As Boolean, ByVal enableOpp As Boolean)
        rbContactField.Enabled = enableContact
        rbCompanyField.Enabled = enableCompany
        rbGroupField.Enabled = enableGroup
        rbOppField.Enabled = enableOpp
    End Sub

    ' depending on the record type of the template, set the other radio buttons to false
    ' and the corresponding button to true. This is to prevent inserting field types 
    ' which do not apply to the type of template
    Public Sub DisableRadioButtons()

        ' Setting Checked raises CheckedChanged only when the value actually changes. When it
        ' does, lstFields is reloaded and its selection is cleared.
        Select Case CurrentInstance.currentTemplateType
            Case ReturnedData.TypeOfMainSourceRecord.Contact
                ToggleRadioButtons(True, False, False, False)
                rbContactField.Checked = True
            Case ReturnedData.TypeOfMainSourceRecord.Company
                ToggleRadioButtons(False, True, False, False)
                rbCompanyField.Checked = True
            Case ReturnedData.TypeOfMainSourceRecord.Group
                ToggleRadioButtons(False, False, True, False)
                rbGroupField.Checked = True
            Case ReturnedData.TypeOfMainSourceRecord.Opportunity
                ToggleRadioButtons(False, False, False, True)
                rbOppField.Checked = True
            ' Unknown unlocks all four record types again.
            Case ReturnedData.TypeOfMainSourceRecord.Unknown
                ToggleRadioButtons(True, True, True, True)
        End Select
    End Sub

    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        'This menu item is necessary because during mail merge and during single-item merge, the 
        ' template type can change from within the same document, therefore the radio placement
        ' must be refreshed such that the type can be changed from within the same document.
        CurrentInstance.currentTemplateType = CurrentInstance.GetTemplateType()
        DisableRadioButtons()

    End Sub

End Class
