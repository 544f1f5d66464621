Imports System.IO
Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports Microsoft.Win32
Imports Xunit
Imports TemplateType = AdvancedExcelTemplatesAddIn.ReturnedData.TypeOfMainSourceRecord

''' <summary>
''' Drives the add-in through the Excel window as a user would. It checks the registry key the
''' add-in registers, the settings it reads at load, the task pane's lists and radio buttons, the
''' merge fields and ACT_ names written into cells, and saving as a template. Each test starts with
''' Prepare, which rewrites the settings and clears Messages, and then StartExcel. Pane and Addin
''' reach the instance that window loaded, and each Answer is queued before the click that opens its
''' dialog.
''' </summary>
Public Class PaneTests

    ''' <summary>
    ''' The field list's items as shown, in order, for comparison with the sections of FieldList.
    ''' </summary>
    Private Shared Function Listed(ByVal pane As ADXExcelTaskPane1) As String()
        Return pane.lstFields.Items.Cast(Of String)().ToArray()
    End Function

    <Fact>
    Public Sub RegisterAddsTheKeyExcelLoadsAndUnregisterRemovesIt()
        ' AddinsKey plus the ProgId, the name that ExcelWindow.OnLoad matches with ProgIdOf when
        ' it loads add-ins.
        Dim keyName = ADXAddinModule.AddinsKey & "AdvancedExcelTemplatesAdd_inII.AddinModule"
        AddinModule.AddinRegister(GetType(AddinModule))
        Using key = Registry.CurrentUser.OpenSubKey(keyName)
            ' OnLoad starts an add-in only when LoadBehavior is exactly 3 and loads it from this
            ' Assembly path, so StartExcel depends on both values.
            Assert.Equal(3, CInt(key.GetValue("LoadBehavior")))
            Assert.Equal(GetType(AddinModule).Assembly.Location, key.GetValue("Assembly"))
        End Using
        AddinModule.AddinUnregister(GetType(AddinModule))
        Assert.Null(Registry.CurrentUser.OpenSubKey(keyName))
    End Sub

    <Fact>
    Public Sub LoadReadsTheSettingsEnablesTheButtonsAndOpensThePaneInEditMode()
        ' MainSourceRecordType 2 is expected back as Company, and OpenMode Edit has the pane open
        ' at load.
        Prepare("Addin-OpenMode", "Edit", "Addin-MainSourceRecordType", "2", "Addin-AttachType", "0")
        Using window = StartExcel()
            Assert.Equal(TemplateType.Company, Addin.currentTemplateType)
            Assert.Equal(0, Addin.attachType)
            Assert.Equal(3, Addin.ImageList1.Images.Count)
            ' Buttons on the task pane form are left out, so only the ribbon buttons built by
            ' ShowTab are counted.
            Dim ribbonButtons = Controls(Of Button)(window).Where(Function(b) Not TypeOf b.FindForm() Is ADXExcelTaskPane1).ToList()
            Assert.Equal(4, ribbonButtons.Count)
            Assert.All(ribbonButtons, Sub(b) Assert.True(b.Enabled))
            Assert.True(Pane.Visible)
            Assert.Equal({"Company", "City"}, Listed(Pane))
            Assert.False(Pane.rbContactField.Enabled)
        End Using
        ' The add-in keeps its log open, so the file is opened with FileShare.ReadWrite; a read
        ' that denied write sharing would fail.
        Using reader As New StreamReader(New FileStream(Log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.Contains("End AddinModule_AddinInitialize", reader.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub MailMergeFieldsButtonShowsThenHidesThePane()
        Prepare()
        Using window = StartExcel()
            ' Without OpenMode Edit no pane exists until the button creates it; the same button
            ' then toggles it.
            Assert.Null(Pane)
            Click(window, "ACT! Mail Merge Fields")
            Assert.True(Pane.Visible)
            Click(window, "ACT! Mail Merge Fields")
            Assert.False(Pane.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub FieldTypeAndDirectionChooseWhatThePaneOffers()
        Prepare("Addin-OpenMode", "Edit")
        Using window = StartExcel()
            Assert.Equal({"Contact", "Last Name", "Phone/Fax", "E-mail"}, Listed(Pane))
            Pane.rbGroupField.PerformClick()
            Assert.Equal({"Group"}, Listed(Pane))
            Pane.rbMyRecordField.PerformClick()
            Assert.Equal({"Contact", "Last Name", "Phone/Fax", "E-mail"}, Listed(Pane))
            ' Variables offer the two constants instead of fields from the ini.
            Pane.rbVariables.PerformClick()
            Assert.Equal({AddinModule.TODAYS_DATE, AddinModule.AUTONUMBER}, Listed(Pane))
            Assert.False(Pane.chkComment.Visible)
            ' Index 1 of cboType is the mode that maps cells for ACT!, as in the mapping tests.
            Pane.cboType.SelectedIndex = 1
            Assert.False(Pane.rbMyRecordField.Enabled)
            Assert.False(Pane.rbVariables.Enabled)
            Assert.True(Pane.chkComment.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub InsertWritesTheMergeFieldLocksTheRecordTypeAndMovesOn()
        Prepare("Addin-OpenMode", "Edit")
        Using window = StartExcel()
            Pane.chkAutoSelect.Checked = True
            Pane.chkMoveDown.Checked = True
            Pane.chkMoveRight.Checked = True
            ' With AutoSelect and both Move boxes on, inserting at B3 moves one row down and one
            ' column right to C4 and advances the list to Last Name.
            SelectCell(window, "B3")
            Pane.btnInsert.PerformClick()
            Assert.Equal("$C$4", Addin.ExcelApp.ActiveCell.Address)
            Assert.Equal("Last Name", Pane.lstFields.SelectedItem)
            Assert.Equal(TemplateType.Contact, Addin.currentTemplateType)
            Assert.False(Pane.rbCompanyField.Enabled)
            ' A filled cell: No appends after one space, Cancel leaves it.
            Pane.chkMoveDown.Checked = False
            Pane.chkMoveRight.Checked = False
            SelectCell(window, "B5", "Dear ")
            Answer("No", "Cancel")
            Pane.btnInsert.PerformClick()
            Pane.btnInsert.PerformClick()
            ' Only one field follows "Dear", so the cancelled second insert added nothing.
            Assert.Equal("Dear [[C:Last Name]]", Addin.ExcelApp.ActiveCell.Value)
            Pane.lstFields.SelectedIndex = -1
            Answer("OK")
            Pane.btnInsert.PerformClick()
            Assert.Equal("Please select a field!", Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub OpportunityFieldsTakeTheNextFreeRow()
        Prepare("Addin-OpenMode", "Edit")
        Using window = StartExcel()
            Pane.rbOppField.PerformClick()
            Pane.lstFields.SelectedIndex = 0
            ' Cells are filled out of sheet order; the third insert, at B5, gets Row3, not its
            ' sheet row 5.
            For Each address In {"B4", "B3", "B5"}
                SelectCell(window, address)
                Pane.btnInsert.PerformClick()
            Next
            Assert.Equal("[[O:Amount.Row3]]", Addin.ExcelApp.ActiveCell.Value)
            Assert.Equal(TemplateType.Opportunity, Addin.currentTemplateType)
        End Using
    End Sub

    <Fact>
    Public Sub MapNamesTheCellAndRefusesAFieldMappedElsewhere()
        Dim workbook = Path.Combine(Prepare("Addin-OpenMode", "Edit"), "Book.xlsx")
        ' The sheet name has a space, so it is quoted both in the name's scope and in its
        ' reference.
        File.WriteAllLines(workbook, {"Sheet" & vbTab & "Q1 Sheet"})
        Using window = StartExcel(workbook)
            Pane.cboType.SelectedIndex = 1
            Pane.lstFields.SelectedIndex = 1
            SelectCell(window, "B3")
            Pane.btnInsert.PerformClick()
            Dim names = Addin.ExcelApp.ActiveWorkbook.Names
            Assert.Equal("='Q1 Sheet'!$B$3", names.Item("'Q1 Sheet'!ACT_C_Last??Name").RefersTo)
            Assert.Equal("EXCEL->ACT!: This cell is mapped to the ACT! 'Last Name' Contact field", Addin.ExcelApp.ActiveCell.Comment.Text())
            SelectCell(window, "C3")
            Answer("OK")
            Pane.btnInsert.PerformClick()
            ' Single holds because Prepare emptied Messages and this is the test's first dialog.
            Assert.Equal("Another cell is already mapped to this field!", Messages.Single())
            ' Another field on the mapped cell replaces its name on Yes.
            SelectCell(window, "B3")
            Pane.lstFields.SelectedIndex = 2
            Answer("Yes")
            Pane.btnInsert.PerformClick()
            ' Yes replaces the cell's name, so only the Phone/Fax mapping remains and the Last
            ' Name entry is gone.
            Assert.Equal({"'Q1 Sheet'!ACT_C_Phone?..?Fax"}, names.Cast(Of Microsoft.Office.Interop.Excel.Name)().Select(Function(n) n.Name))
        End Using
    End Sub

    <Fact>
    Public Sub TemplateTypeComesFromTheWorkbookOpenedAndFromRefresh()
        Dim folder = Prepare("Addin-OpenMode", "Edit")
        Dim workbook = Path.Combine(folder, "Quote.xlsx")
        File.WriteAllLines(workbook, {"Sheet" & vbTab & "Sheet1", "Sheet" & vbTab & "Sheet2", "Cell" & vbTab & "A2" & vbTab & "[[G:Group]] [[Y:City]]", "Comment" & vbTab & "A2" & vbTab & "Note"})
        Using window = StartExcel(workbook)
            ' Opening sets the type already: A2's City is a [CompanyFields] key, and Contact
            ' fields are locked out.
            Assert.Equal(TemplateType.Company, Addin.currentTemplateType)
            Assert.True(Pane.rbCompanyField.Checked)
            Assert.False(Pane.rbContactField.Enabled)
            SelectCell(window, "A1", "[[O:Amount.Row1]]")
            ' The type is read again on Refresh, now from the Opportunity field typed into A1.
            Pane.mnuRefresh.PerformClick()
            Assert.Equal(TemplateType.Opportunity, Addin.currentTemplateType)
            Assert.True(Pane.rbOppField.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsTemplateSavesUnderTheNewNameAndDeletesTheOldOne()
        Dim folder = Prepare("Addin-Template", "<folder>/Old.xlsx", "Addin-TemplateFolder", "<folder>")
        File.WriteAllText(Path.Combine(folder, "Old.xlsx"), "Sheet" & vbTab & "Sheet1")
        ' New.xlsx can't be written, so the save is tried again as New.xlsm.
        Directory.CreateDirectory(Path.Combine(folder, "New.xlsx"))
        Using window = StartExcel(Path.Combine(folder, "Old.xlsx"))
            ' Cancel on the name prompt saves nothing, so Old.xlsx stays.
            Answer("Cancel")
            Click(window, "Save As" & vbCr & "(To Template Folder)")
            Assert.True(File.Exists(Path.Combine(folder, "Old.xlsx")))
            SelectCell(window, "B3", "[[C:Contact]]")
            Answer("OK|New")
            Click(window, "Save As" & vbCr & "(To Template Folder)")
            Assert.Contains("[[C:Contact]]", File.ReadAllText(Path.Combine(folder, "New.xlsm")))
            ' The .xlsm retry succeeded, and the template it replaced was deleted.
            Assert.False(File.Exists(Path.Combine(folder, "Old.xlsx")))
        End Using
        ' Without a template name the prompt still opens and the workbook is saved.
        folder = Prepare("Addin-TemplateFolder", "<folder>")
        Using window = StartExcel()
            Answer("OK|First")
            Click(window, "Save As" & vbCr & "(To Template Folder)")
            Assert.True(File.Exists(Path.Combine(folder, "First.xlsx")))
        End Using
    End Sub
End Class
