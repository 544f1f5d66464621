Imports System.IO
Imports Xunit

''' <summary>
''' Checks what the add-in hands back to the CRM: the record it stores in the Return setting after
''' saving or transferring, and the data file it writes. It also checks the pieces these rest on,
''' namely ReturnedData's ^-separated text, OldIniFile lookups and ACT_ names. The window tests run
''' Prepare, then StartExcel, then queue Answer ahead of each click.
''' </summary>
Public Class DataTests

    ''' <summary>
    ''' Parses the Return value kept in VB's program settings; Prepare deletes only SettingsKey, so
    ''' this value survives between tests and shows whatever the latest action wrote.
    ''' </summary>
    Private Shared Function Returned() As ReturnedData
        Return ReturnedData.GetReturnedData(GetSetting("Advanced Excel Templates II\Settings", "Temp", "Return"))
    End Function

    <Fact>
    Public Sub SaveAsAndUpdateHistorySavesTheDocumentAndHandsACTAHistoryRecord()
        Dim folder = Prepare("Addin-DocumentFolder", "<folder>", "Addin-MainSourceRecordType", "1")
        Dim document = Path.Combine(folder, "Quote.xlsx")
        Using window = StartExcel()
            SelectCell(window, "A1", "Hello")
            Answer("OK|Quote", "OK")
            Click(window, "Save As and Update ACT! History...")
            Assert.Contains("Hello", File.ReadAllText(document))
            Dim history = Returned()
            Assert.Equal(ReturnedData.TypeOfReturn.History, history.ReturnType)
            Assert.Equal(ReturnedData.TypeOfMainSourceRecord.Contact, history.MainSourceRecordType)
            Assert.True(history.CreateHistory)
            Assert.True(history.Attach)
            Assert.Equal("Quote.xlsx", history.Regarding)
            Assert.Equal(document, history.AttachmentPath)
            ' No to replacing the file: nothing is saved and no history dialog opens.
            SaveSetting("Advanced Excel Templates II\Settings", "Temp", "Return", "")
            SelectCell(window, "A1", "Changed")
            Answer("OK|Quote", "No")
            Click(window, "Save As and Update ACT! History...")
            Assert.DoesNotContain("Changed", File.ReadAllText(document))
            ' Each round answered two dialogs, so 2 + 2 = 4 messages since Prepare, the last being
            ' the question about the existing file.
            Assert.Equal(4, Messages.Count)
            Assert.StartsWith("A file named", Messages.Last())
            ' Return was emptied before this round, so an empty value shows that no history record
            ' was handed over.
            Assert.Equal("", GetSetting("Advanced Excel Templates II\Settings", "Temp", "Return"))
            ' A .xlsx save that fails leaves Excel's alerts on.
            Directory.CreateDirectory(Path.Combine(folder, "Locked.xlsx"))
            Answer("OK|Locked")
            Assert.ThrowsAny(Of Exception)(Sub() Click(window, "Save As and Update ACT! History..."))
            Assert.True(Addin.ExcelApp.DisplayAlerts)
        End Using
    End Sub

    <Fact>
    Public Sub TransferWritesTheMappedValuesForACTBesideAnEarlierFile()
        Dim folder = Prepare("Addin-OpenMode", "Edit", "Addin-MainSourceRecordType", "1",
                             "Addin-ReturnFile", "<folder>/Return.txt", "Addin-SheetFile", "<folder>/sheets.ini")
        File.WriteAllText(Path.Combine(folder, "sheets.ini"), "[Sheets]" & vbLf & "Sheet1=CONTACT-1")
        Using window = StartExcel()
            ' cboType index 1 maps cells for ACT!, and AutoSelect moves the list on after each
            ' insert, so B3 takes Last Name and B4 the next field, Phone/Fax.
            Pane.cboType.SelectedIndex = 1
            Pane.chkAutoSelect.Checked = True
            Pane.lstFields.SelectedIndex = 1
            SelectCell(window, "B3", "Smith")
            Pane.btnInsert.PerformClick()
            SelectCell(window, "B4", "555")
            Pane.btnInsert.PerformClick()
            ' The second transfer finds Return.txt already there and writes Return1.txt, with the
            ' same content, beside it.
            For Each dataFile In {"Return.txt", "Return1.txt"}
                Answer("Yes")
                Click(window, "Transfer Mapped Data to ACT!")
                ' Keys are the ACT! names on the right of FieldList (Phone/Fax gives Phone), under
                ' the section that sheets.ini gives for Sheet1.
                Assert.Equal({"[Records]", "Type=Contact", "[CONTACT-1]", "Last Name=Smith", "Phone=555"}, File.ReadAllLines(Path.Combine(folder, dataFile)))
                Assert.Equal(ReturnedData.TypeOfReturn.ValuesOnly, Returned().ReturnType)
                Assert.Equal(Path.Combine(folder, dataFile), Returned().DataFileName)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TransferWithoutAMappedCellWritesNoFile()
        Dim folder = Prepare("Addin-ReturnFile", "<folder>/Return.txt", "Addin-SheetFile", "<folder>/sheets.ini")
        File.WriteAllText(Path.Combine(folder, "sheets.ini"), "[Sheets]" & vbLf & "Sheet1=CONTACT-1")
        Dim workbook = Path.Combine(folder, "Book.xlsx")
        ' Workbook.Open reads tab-separated lines: a sheet, then a defined name that is not an
        ' ACT_ name, so no cell is mapped.
        File.WriteAllLines(workbook, {"Sheet" & vbTab & "Sheet1", "Name" & vbTab & "Print_Area" & vbTab & "=Sheet1!$A$1:$C$3"})
        Using window = StartExcel(workbook)
            Answer("Yes", "OK", "OK")
            Click(window, "Transfer Mapped Data to ACT!")
            Assert.Equal("There is no Excel->Act! cell in this workbook!", Messages(1))
            Assert.Empty(Directory.GetFiles(folder, "Return*"))
        End Using
    End Sub

    <Fact>
    Public Sub GetReturnedDataReadsBackWhatToStringWrites()
        Dim sent As New ReturnedData With {.ReturnType = ReturnedData.TypeOfReturn.HistoryAndValues, .MainSourceRecordType = ReturnedData.TypeOfMainSourceRecord.Opportunity,
            .MainRecordID = "R1", .Attach = True, .Regarding = "Quote, final", .AttachmentPath = "/d/Quote.xlsx", .DataFileName = "/d/Return.txt"}
        Dim back = ReturnedData.GetReturnedData(sent.ToString)
        ' The expected string fixes field order and encoding: Attach comes out as -1 and the unset
        ' CreateHistory as 0, as CInt gives for True and False, and the comma in Regarding
        ' survives because fields are joined with ^.
        Assert.Equal("2^4^R1^-1^0^Quote, final^/d/Quote.xlsx^/d/Return.txt", back.ToString)
        Assert.True(back.Attach)
        Assert.False(back.CreateHistory)
    End Sub

    <Fact>
    Public Sub IniFileKeepsKeyOrderTrimsValuesAndIgnoresCase()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "[Fields]" & vbLf & " Last Name = Name2 " & vbLf & ";City=x" & vbLf & "Amount=Value" & vbLf & "[Other]" & vbLf & "City=y")
        Dim ini As New Files.OldIniFile(file)
        ' Section names match in any case, keys come in file order with spaces trimmed, and the
        ' ;City line is skipped.
        Assert.Equal({"Last Name", "Amount"}, ini.GetSectionKeys("FIELDS").Cast(Of String)())
        Assert.Equal("Name2", ini.GetKeyValue("fields", "last name"))
        ' City appears in Fields only on a commented line, and the City under [Other] is not
        ' found, so the result is an empty string.
        Assert.Equal("", ini.GetKeyValue("Fields", "City"))
        Assert.Equal("", ini.GetKeyValue("Missing", "Amount"))
    End Sub

    <Fact>
    Public Sub NamedRangeDecodesTheFieldOfAnACTNameOnly()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, FieldList & vbLf & "Phone/Fax - Home=HomePhone")
        Dim ini As New Files.OldIniFile(file)
        Dim mapped As New NamedRange("Sheet1!ACT_O_Phone?..?Fax???.???Home", 5.0, "OPP-1", ini)
        Assert.True(mapped.isReturnToAct)
        ' The encoded name after ACT_O_ resolves to the appended key Phone/Fax - Home, which falls
        ' under [OppFields], the last section of FieldList; its value is the real field name.
        Assert.Equal("HomePhone", mapped.FieldRealName)
        Assert.False(New NamedRange("Print_Area", 5.0, "OPP-1", ini).isReturnToAct)
        ' A plain name and an unknown ACT_X_ prefix are both not returned to ACT!.
        Assert.False(New NamedRange("ACT_X_Phone", 5.0, "OPP-1", ini).isReturnToAct)
    End Sub
End Class
