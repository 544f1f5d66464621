' Stand-in for Microsoft Excel, the host program.
'   Excel.exe /regserver <assembly>     calls the assembly's ComRegisterFunction methods, as regasm does
'   Excel.exe /unregserver <assembly>   calls its ComUnregisterFunction methods
'   Excel.exe [workbook]                opens its window, loads the registered add-ins (LoadBehavior 3),
'                                       then opens the workbook, or a blank Book1
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Win32

''' <summary>
''' Imitates the Excel host: Main either calls an assembly's registration methods or shows the
''' window. OnLoad starts each registered add-in, handing it App and the body panel, and then opens
''' a workbook. The virtual grid reads and writes cells of the active sheet through Range, and
''' App.Changed runs ShowChanges to redraw the title, sheet list, cell bar and grid.
''' </summary>
Public Class ExcelWindow
    Inherits Form

    Private ReadOnly App As New _Application
    Private ReadOnly workbookFile As String
    Private ReadOnly ribbon As New TabControl With {.Dock = DockStyle.Top, .Height = 120}
    Private ReadOnly cellBar As New Label With {.Dock = DockStyle.Top, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly sheetBox As New ComboBox With {.Dock = DockStyle.Bottom, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly body As New Panel With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Only 12 columns and 60 rows, far fewer than a real Excel sheet.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .VirtualMode = True, .ColumnCount = 12, .RowCount = 60,
        .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.CellSelect, .MultiSelect = False}

    <STAThread>
    Public Shared Sub Main(ByVal args As String())
        ' Real Excel's /regserver re-registers Excel itself and takes no assembly; here the second
        ' argument names an assembly whose ComRegisterFunction or ComUnregisterFunction methods
        ' are called with each of its types.
        If args.Length = 2 AndAlso (args(0) = "/regserver" OrElse args(0) = "/unregserver") Then
            Dim marker = If(args(0) = "/regserver", GetType(ComRegisterFunctionAttribute), GetType(ComUnregisterFunctionAttribute))
            For Each t In Assembly.LoadFrom(IO.Path.GetFullPath(args(1))).GetTypes()
                For Each method In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                    If method.IsDefined(marker, False) Then method.Invoke(Nothing, {t})
                Next
            Next
            Return
        End If
        Application.EnableVisualStyles()
        Application.Run(New ExcelWindow(args.FirstOrDefault()))
    End Sub

    Public Sub New(Optional ByVal workbookFile As String = Nothing)
        Me.workbookFile = workbookFile
        Size = New Size(1100, 960)
        For column = 0 To grid.ColumnCount - 1
            grid.Columns(column).HeaderText = Range.CellAddress(New Point(column + 1, 1), False).TrimEnd("1"c)
        Next
        For row = 0 To grid.RowCount - 1
            grid.Rows(row).HeaderCell.Value = CStr(row + 1)
        Next
        grid.RowHeadersWidth = 50
        body.Controls.Add(grid)
        Controls.AddRange({body, cellBar, ribbon, sheetBox})
        AddHandler grid.CellValueNeeded, Sub(s, e) e.Value = CellAt(e.ColumnIndex, e.RowIndex).Value
        AddHandler grid.CellValuePushed, Sub(s, e) CellAt(e.ColumnIndex, e.RowIndex).Value = Range.Typed(CStr(e.Value))
        AddHandler grid.CellFormatting, AddressOf MarkComment
        AddHandler grid.CurrentCellChanged, AddressOf SelectCell
        AddHandler sheetBox.SelectionChangeCommitted, AddressOf SelectSheet
        AddHandler App.Changed, AddressOf ShowChanges
    End Sub

    ''' <summary>Loads each add-in registered with LoadBehavior 3, then opens the workbook.</summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Using addins = Registry.CurrentUser.CreateSubKey(ADXAddinModule.AddinsKey)
            For Each progId In addins.GetSubKeyNames()
                Using key = addins.OpenSubKey(progId)
                    If CInt(key.GetValue("LoadBehavior", 0)) <> 3 Then Continue For
                    Dim addinType = Assembly.LoadFrom(CStr(key.GetValue("Assembly"))).GetTypes().First(Function(t) String.Equals(ADXAddinModule.ProgIdOf(t), progId, StringComparison.OrdinalIgnoreCase))
                    Dim addin = CType(Activator.CreateInstance(addinType), ADXAddinModule)
                    For Each addinTab In addin.OnConnection(App, body)
                        ShowTab(addinTab)
                    Next
                End Using
            Next
        End Using
        If workbookFile Is Nothing Then
            App.Open(Workbook.Blank(App), False)
        Else
            App.Open(Workbook.Open(App, workbookFile), True)
        End If
    End Sub

    Private Sub ShowTab(ByVal tab As ADXRibbonTab)
        Dim page As New TabPage(tab.Caption)
        Dim groups As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        For Each group In tab.Controls
            Dim box As New GroupBox With {.Text = group.Caption, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            Dim buttons As New FlowLayoutPanel With {.Location = New Point(3, 16), .AutoSize = True, .WrapContents = False}
            For Each ribbonButton In group.Controls
                Dim button As New Button With {.Text = ribbonButton.Caption, .Enabled = ribbonButton.Enabled, .Size = New Size(150, 70),
                    .TextImageRelation = TextImageRelation.ImageAboveText, .Image = ribbonButton.ImageList.Images(ribbonButton.Image)}
                AddHandler button.Click, Sub() ribbonButton.PerformClick()
                buttons.Controls.Add(button)
            Next
            box.Controls.Add(buttons)
            groups.Controls.Add(box)
        Next
        page.Controls.Add(groups)
        ribbon.TabPages.Add(page)
    End Sub

    Private Function CellAt(ByVal column As Integer, ByVal row As Integer) As Range
        Dim cell As New Point(column + 1, row + 1)
        Return New Range(App.ActiveWorkbook.ActiveSheet, cell, cell)
    End Function

    Private Sub MarkComment(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso CellAt(e.ColumnIndex, e.RowIndex).Comment IsNot Nothing Then
            e.CellStyle.BackColor = Color.LightYellow
        End If
    End Sub

    Private Sub SelectCell(ByVal sender As Object, ByVal e As EventArgs)
        If grid.CurrentCell IsNot Nothing AndAlso App.ActiveWorkbook IsNot Nothing Then
            CellAt(grid.CurrentCell.ColumnIndex, grid.CurrentCell.RowIndex).Activate()
        End If
    End Sub

    Private Sub SelectSheet(ByVal sender As Object, ByVal e As EventArgs)
        App.ActiveWorkbook.ActiveSheet = App.ActiveWorkbook.SheetList(sheetBox.SelectedIndex)
        App.Notify()
    End Sub

    ''' <summary>Shows the workbook as it is now: title, sheets, the active cell with its comment, the cells.</summary>
    Private Sub ShowChanges()
        Dim book = App.ActiveWorkbook
        Text = book.Name & " - Excel"
        sheetBox.DataSource = book.SheetList.Select(Function(s) s.Name).ToList()
        sheetBox.SelectedIndex = book.SheetList.IndexOf(book.ActiveSheet)
        Dim cell = App.ActiveCell
        Dim note = cell.Comment
        cellBar.Text = cell.Address & "   " & CStr(cell.Value) & If(note Is Nothing, "", "   [Comment: " & note.Text() & "]")
        Dim selection = book.ActiveSheet.Selection
        If selection.X <= grid.ColumnCount AndAlso selection.Y <= grid.RowCount AndAlso
           (grid.CurrentCell Is Nothing OrElse grid.CurrentCell.ColumnIndex <> selection.X - 1 OrElse grid.CurrentCell.RowIndex <> selection.Y - 1) Then
            grid.CurrentCell = grid(selection.X - 1, selection.Y - 1)
        End If
        grid.Invalidate()
    End Sub
End Class
