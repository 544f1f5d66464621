Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests do as a user would: the settings the CRM writes, Excel started with the add-in, clicks, dialogs answered.</summary>
Module User
    Public Const SettingsKey As String = "Software\Fenmelix\Advanced Excel Templates II\Application"
    Public Const FieldList As String =
        "[ContactFields]" & vbLf & "; the pane's names = ACT!'s names" & vbLf & "Contact=Contact Name" & vbLf & "Last Name=Last Name" & vbLf & "Phone/Fax=Phone" & vbLf & "E-mail=E-mail" & vbLf &
        "[CompanyFields]" & vbLf & "Company=Company Name" & vbLf & "City=City" & vbLf & "[GroupFields]" & vbLf & "Group=Group Name" & vbLf & "[OppFields]" & vbLf & "Amount=Opportunity Amount"

    Public ReadOnly Log As String = Path.Combine(FileIO.SpecialDirectories.MyDocuments, "Add-in Express\AETIILog.txt")

    ''' <summary>The messages of the dialogs answered so far.</summary>
    Public ReadOnly Messages As New List(Of String)

    ''' <summary>A new folder holding the field list; the settings replaced by these, the field list's among them.</summary>
    Function Prepare(ParamArray settings As String()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "fields.ini"), FieldList)
        Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, False)
        Using key = Registry.CurrentUser.CreateSubKey(SettingsKey)
            key.SetValue("Addin-FieldListFile", Path.Combine(folder, "fields.ini"))
            For i = 0 To settings.Length - 1 Step 2
                key.SetValue(settings(i), settings(i + 1).Replace("<folder>", folder))
            Next
        End Using
        Messages.Clear()
        Return folder
    End Function

    ''' <summary>Registers the add-in and starts Excel with it, as Excel.exe does.</summary>
    Function StartExcel(Optional ByVal workbook As String = Nothing) As ExcelWindow
        AddinModule.AddinRegister(GetType(AddinModule))
        ' The add-in of an earlier test holds its log open: the new one writes a new file.
        File.Delete(Log)
        Dim window As New ExcelWindow(workbook)
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    Function Addin() As AddinModule
        Return AddinModule.CurrentInstance
    End Function

    Function Pane() As ADXExcelTaskPane1
        Return CType(Addin.AdxExcelTaskPanesCollectionItem1.TaskPaneInstance, ADXExcelTaskPane1)
    End Function

    Function Controls(Of T As Control)(ByVal parent As Control) As IEnumerable(Of T)
        Return parent.Controls.OfType(Of T)().Concat(parent.Controls.Cast(Of Control)().SelectMany(Function(c) Controls(Of T)(c)))
    End Function

    ''' <summary>Clicks the ribbon button with this caption.</summary>
    Sub Click(ByVal window As ExcelWindow, ByVal caption As String)
        Controls(Of Button)(window).First(Function(b) b.Text = caption).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Selects the cell (as "B3") in the window's grid, and types the value into it where one is given.</summary>
    Sub SelectCell(ByVal window As ExcelWindow, ByVal address As String, Optional ByVal value As String = Nothing)
        Dim grid = Controls(Of DataGridView)(window).First()
        grid.CurrentCell = grid(AscW(address(0)) - 65, CInt(address.Substring(1)) - 1)
        If value IsNot Nothing Then grid.CurrentCell.Value = value
    End Sub

    ''' <summary>Answers the next dialogs, in turn: fills in the text, if any, and clicks the button.</summary>
    Sub Answer(ParamArray answers As String())
        Dim pending As New Queue(Of String)(answers)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim dialog = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If dialog Is Nothing OrElse dialog.Tag Is timer Then Return
                dialog.Tag = timer
                Dim message = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Messages.Add(If(message Is Nothing, dialog.Text, CStr(message.GetValue(dialog))))
                Dim answer = pending.Dequeue().Split("|"c)
                If answer.Length > 1 Then Controls(Of TextBox)(dialog).First().Text = answer(1)
                Controls(Of Button)(dialog).First(Function(b) b.Text.Replace("&", "") = answer(0)).PerformClick()
                If pending.Count = 0 Then timer.Dispose()
            End Sub
        timer.Start()
    End Sub
End Module
