' Stand-in for Microsoft Excel's object model (Microsoft.Office.Interop.Excel): only the members
' that the add-in calls, kept in memory.
'
' Workbook file, what SaveAs and ExportAsFixedFormat write and Excel.exe opens: plain text, one
' record a line, its fields split by tabs, the cells, comments and names belonging to the sheet above.
'   Sheet    <name>
'   Cell     <address, as B3>  <value; read back as a number where it reads as one>
'   Comment  <address>         <text>
'   Name     <name>            <refers to, as =Sheet1!$B$3>
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports HarmonyLib

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlOpenXMLWorkbook = 51
        xlOpenXMLWorkbookMacroEnabled = 52
        xlExcel8 = 56
    End Enum

    Public Enum XlFixedFormatType
        xlTypePDF
    End Enum

    Public Enum XlFixedFormatQuality
        xlQualityStandard
    End Enum

    Public Class _Application
        Private Shared patched As Boolean
        Private book As Workbook

        Public Event WorkbookOpen(ByVal Wb As Workbook)
        Public Event WorkbookActivate(ByVal Wb As Workbook)
        ''' <summary>Raised on each change that the window shows.</summary>
        Friend Event Changed()

        ''' <summary>
        ''' Only stored: nothing in this stub reads it, whereas in Excel False suppresses the
        ''' prompts and alerts Excel would otherwise show.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True

        Public Sub New()
            If Not patched Then
                patched = True
                ' Mono makes no COM objects, and its Marshal.ReleaseComObject throws for all else,
                ' while the add-in releases each Excel object it gets.
                Call New Harmony("Excel.ReleaseComObject").Patch(GetType(Marshal).GetMethod("ReleaseComObject"),
                    New HarmonyMethod(GetType(_Application).GetMethod("ReleaseComObjectPrefix", BindingFlags.NonPublic Or BindingFlags.Static)))
            End If
        End Sub

        Private Shared Function ReleaseComObjectPrefix(ByVal o As Object, ByRef __result As Integer) As Boolean
            If o Is Nothing OrElse o.GetType().Assembly IsNot GetType(_Application).Assembly Then Return True
            __result = 0
            Return False
        End Function

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return book
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return book.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return New Range(book.ActiveSheet, book.ActiveSheet.Selection, book.ActiveSheet.Selection)
            End Get
        End Property

        ''' <summary>
        ''' Asks for a file name in the current directory; returns its full path, or False on Cancel.
        ''' A name without an extension gets the filter's first one.
        ''' </summary>
        Public Function GetSaveAsFilename(Optional ByVal InitialFilename As Object = Nothing, Optional ByVal FileFilter As Object = Nothing,
                                          Optional ByVal FilterIndex As Object = Nothing, Optional ByVal Title As Object = Nothing) As Object
            ' Asks through a plain text box for a name in the current directory, unlike Excel,
            ' which shows its Save As dialog; an empty answer counts as Cancel and gives False, as
            ' Excel's Cancel does.
            Dim answer = InputBox("Save in " & CurDir() & vbCrLf & vbCrLf & "File name:", If(Title, "Save As"), CStr(InitialFilename))
            If answer = "" Then Return False
            Dim fileName = Path.Combine(CurDir(), answer)
            If Path.GetExtension(fileName) = "" AndAlso FileFilter IsNot Nothing Then
                fileName &= Split(CStr(FileFilter), ",")(1).Split(";"c)(0).Trim().TrimStart("*"c)
            End If
            Return fileName
        End Function

        Friend Sub Open(ByVal workbook As Workbook, ByVal fromFile As Boolean)
            book = workbook
            If fromFile Then RaiseEvent WorkbookOpen(workbook)
            RaiseEvent WorkbookActivate(workbook)
            Notify()
        End Sub

        Friend Sub Notify()
            If book IsNot Nothing Then RaiseEvent Changed()
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly list As List(Of Worksheet)

        Friend Sub New(ByVal list As List(Of Worksheet))
            Me.list = list
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly App As _Application
        Friend ReadOnly SheetList As New List(Of Worksheet)
        Friend ReadOnly AllNames As New List(Of Name)
        Friend ActiveSheet As Worksheet

        Public Property Name As String

        Friend Sub New(ByVal app As _Application, ByVal name As String)
            Me.App = app
            Me.Name = name
        End Sub

        ''' <summary>A new workbook, Book1 with Sheet1.</summary>
        Friend Shared Function Blank(ByVal app As _Application) As Workbook
            Dim book As New Workbook(app, "Book1")
            book.AddSheet("Sheet1")
            Return book
        End Function

        Friend Shared Function Open(ByVal app As _Application, ByVal fileName As String) As Workbook
            Dim book As New Workbook(app, Path.GetFileName(fileName))
            Dim sheet As Worksheet = Nothing
            For Each line In File.ReadAllLines(fileName)
                Dim field = line.Split({vbTab}, 3, StringSplitOptions.None)
                Select Case field(0)
                    Case "Sheet" : sheet = book.AddSheet(field(1))
                    Case "Cell" : sheet.Values(Range.ParseCell(field(1))) = Range.Typed(field(2))
                    Case "Comment" : Range.At(sheet, field(1)).AddComment().Text(field(2))
                    Case "Name" : book.AllNames.Add(New Name(sheet, field(1), field(2)))
                End Select
            Next
            Return book
        End Function

        Friend Function AddSheet(ByVal name As String) As Worksheet
            Dim sheet As New Worksheet(Me, name)
            SheetList.Add(sheet)
            If ActiveSheet Is Nothing Then ActiveSheet = sheet
            Return sheet
        End Function

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(SheetList)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        ''' <summary>Every name of the workbook.</summary>
        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me, Nothing)
            End Get
        End Property

        ''' <summary>Writes the workbook file whatever the extension; the workbook takes the new name.</summary>
        Public Sub SaveAs(ByVal Filename As Object, Optional ByVal FileFormat As Object = Nothing, Optional ByVal AddToMru As Object = Nothing)
            ' FileFormat and AddToMru are ignored and the same tab-separated text is written,
            ' unlike Excel, which writes the workbook in the format given, such as
            ' xlOpenXMLWorkbook.
            WriteTo(CStr(Filename))
            Name = Path.GetFileName(CStr(Filename))
            App.Notify()
        End Sub

        ''' <summary>The stand-in's PDF: the workbook file's plain rendering of the cells.</summary>
        Public Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, Optional ByVal Filename As Object = Nothing, Optional ByVal Quality As Object = Nothing,
                                       Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing,
                                       Optional ByVal OpenAfterPublish As Object = Nothing)
            ' Type, Quality and the other options are ignored, and OpenAfterPublish opens nothing,
            ' unlike Excel, which writes a real PDF and can open it afterwards.
            WriteTo(CStr(Filename))
        End Sub

        Private Sub WriteTo(ByVal fileName As String)
            Using writer As New StreamWriter(fileName)
                For Each sheet In SheetList
                    writer.WriteLine("Sheet" & vbTab & sheet.Name)
                    For Each cell In sheet.Values
                        writer.WriteLine(String.Join(vbTab, "Cell", Range.CellAddress(cell.Key, False), cell.Value))
                    Next
                    For Each note In sheet.Comments
                        writer.WriteLine(String.Join(vbTab, "Comment", Range.CellAddress(note.Key, False), note.Value.Text()))
                    Next
                    For Each definedName In AllNames.Where(Function(n) n.Sheet Is sheet)
                        writer.WriteLine(String.Join(vbTab, "Name", definedName.LocalName, definedName.RefersTo))
                    Next
                Next
            End Using
        End Sub
    End Class

    Public Class Worksheet
        Friend ReadOnly Book As Workbook
        ''' <summary>Cells by position: X the column, Y the row, both from 1.</summary>
        Friend ReadOnly Values As New Dictionary(Of Point, Object)
        Friend ReadOnly Comments As New Dictionary(Of Point, Comment)
        Friend Selection As New Point(1, 1)

        Public Property Name As String

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            Me.Book = book
            Me.Name = name
        End Sub

        ''' <summary>The names of this sheet.</summary>
        Public ReadOnly Property Names As Names
            Get
                Return New Names(Book, Me)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, New Point(1, 1), New Point(16384, 1048576))
            End Get
        End Property

        Public ReadOnly Property UsedRange As Range
            Get
                If Values.Count = 0 Then Return New Range(Me, New Point(1, 1), New Point(1, 1))
                Return New Range(Me, New Point(Values.Keys.Min(Function(p) p.X), Values.Keys.Min(Function(p) p.Y)),
                                 New Point(Values.Keys.Max(Function(p) p.X), Values.Keys.Max(Function(p) p.Y)))
            End Get
        End Property
    End Class

    Public Class Range
        Implements IEnumerable

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly First As Point
        Friend ReadOnly Last As Point

        Friend Sub New(ByVal sheet As Worksheet, ByVal first As Point, ByVal last As Point)
            Me.Sheet = sheet
            Me.First = first
            Me.Last = last
        End Sub

        Friend Shared Function At(ByVal sheet As Worksheet, ByVal address As String) As Range
            Dim cells = address.Split(":"c)
            Return New Range(sheet, ParseCell(cells(0)), ParseCell(cells(cells.Length - 1)))
        End Function

        Friend Shared Function ParseCell(ByVal address As String) As Point
            Dim m = Regex.Match(address, "^\$?([A-Za-z]{1,3})\$?([0-9]+)$")
            If Not m.Success Then Throw New ArgumentException("Not a cell address: " & address)
            Dim column = 0
            For Each letter In m.Groups(1).Value.ToUpperInvariant()
                column = column * 26 + AscW(letter) - 64
            Next
            Return New Point(column, CInt(m.Groups(2).Value))
        End Function

        Friend Shared Function CellAddress(ByVal cell As Point, ByVal absolute As Boolean) As String
            Dim letters = ""
            Dim column = cell.X
            Do While column > 0
                letters = ChrW(65 + (column - 1) Mod 26) & letters
                column = (column - 1) \ 26
            Loop
            Dim dollar = If(absolute, "$", "")
            Return dollar & letters & dollar & cell.Y
        End Function

        ''' <summary>What a typed text becomes: a number where it reads as one.</summary>
        Friend Shared Function Typed(ByVal text As String) As Object
            If IsNumeric(text) Then Return CDbl(text)
            Return text
        End Function

        ''' <summary>The first cell's value; Nothing when it is empty. Setting "" or Nothing empties it.</summary>
        Public Property Value(Optional ByVal RangeValueDataType As Object = Nothing) As Object
            Get
                Dim cellValue As Object = Nothing
                Sheet.Values.TryGetValue(First, cellValue)
                Return cellValue
            End Get
            Set(ByVal value As Object)
                If value Is Nothing OrElse value.Equals("") Then
                    Sheet.Values.Remove(First)
                Else
                    Sheet.Values(First) = value
                End If
                Sheet.Book.App.Notify()
            End Set
        End Property

        Public ReadOnly Property Address As String
            Get
                If First = Last Then Return CellAddress(First, True)
                Return CellAddress(First, True) & ":" & CellAddress(Last, True)
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Offset(ByVal RowOffset As Integer, ByVal ColumnOffset As Integer) As Range
            Get
                Dim moved = New Size(ColumnOffset, RowOffset)
                Return New Range(Sheet, First + moved, Last + moved)
            End Get
        End Property

        Public Sub Activate()
            Sheet.Book.ActiveSheet = Sheet
            Sheet.Selection = First
            Sheet.Book.App.Notify()
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return Me
            End Get
        End Property

        ''' <summary>Each cell as a Range, row by row.</summary>
        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For row = First.Y To Last.Y
                For column = First.X To Last.X
                    Yield New Range(Sheet, New Point(column, row), New Point(column, row))
                Next
            Next
        End Function

        ''' <summary>The first cell, row by row, whose text holds What, ignoring case; Nothing if none.</summary>
        Public Function Find(ByVal What As Object) As Range
            ' Excel's Find begins after the range's first cell and reaches that cell last; this
            ' stub checks the first cell first, so a match there wins over every later one.
            Dim found = Sheet.Values.Keys.Where(Function(p) p.X >= First.X AndAlso p.X <= Last.X AndAlso p.Y >= First.Y AndAlso p.Y <= Last.Y AndAlso
                                                    CStr(Sheet.Values(p)).IndexOf(CStr(What), StringComparison.OrdinalIgnoreCase) >= 0).
                                          OrderBy(Function(p) p.Y).ThenBy(Function(p) p.X).ToList()
            If found.Count = 0 Then Return Nothing
            Return New Range(Sheet, found(0), found(0))
        End Function

        Public ReadOnly Property Comment As Comment
            Get
                Dim note As Comment = Nothing
                Sheet.Comments.TryGetValue(First, note)
                Return note
            End Get
        End Property

        Public Function AddComment() As Comment
            Dim note As New Comment(Me)
            Sheet.Comments(First) = note
            Return note
        End Function
    End Class

    Public Class Comment
        Private ReadOnly cell As Range
        Private content As String = ""

        Friend Sub New(ByVal cell As Range)
            Me.cell = cell
        End Sub

        ''' <summary>Sets the text when one is given; returns it.</summary>
        Public Function Text(Optional ByVal newText As Object = Nothing) As String
            If newText IsNot Nothing Then
                content = CStr(newText)
                cell.Sheet.Book.App.Notify()
            End If
            Return content
        End Function

        Public Sub Delete()
            cell.Sheet.Comments.Remove(cell.First)
            cell.Sheet.Book.App.Notify()
        End Sub
    End Class

    ''' <summary>The names of a workbook, or of one of its sheets.</summary>
    Public Class Names
        Implements IEnumerable

        Private ReadOnly book As Workbook
        Private ReadOnly sheet As Worksheet

        Friend Sub New(ByVal book As Workbook, ByVal sheet As Worksheet)
            Me.book = book
            Me.sheet = sheet
        End Sub

        Private ReadOnly Property List As List(Of Name)
            Get
                Return book.AllNames.Where(Function(n) sheet Is Nothing OrElse n.Sheet Is sheet).ToList()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>By 1-based index, or by name (its sheet's name in front, as Name gives it).</summary>
        Public Function Item(ByVal Index As Object) As Name
            ' Matches the name with case, and throws InvalidOperationException from First where
            ' none matches, unlike Excel, which matches names regardless of case and raises a COM
            ' error.
            If TypeOf Index Is String Then Return List.First(Function(n) n.Name = CStr(Index))
            Return List(CInt(Index) - 1)
        End Function

        ''' <summary>Makes a name of this sheet, in place of one of the same name; throws where RefersTo is no reference.</summary>
        Public Function Add(ByVal Name As String, ByVal RefersTo As Object) As Name
            Excel.Name.Reference(CStr(RefersTo))
            ' The name being replaced is matched with case here, while Excel treats names that
            ' differ only in case as the same name.
            book.AllNames.RemoveAll(Function(n) n.LocalName = Name AndAlso n.Sheet Is sheet)
            Dim added As New Excel.Name(sheet, Name, CStr(RefersTo))
            book.AllNames.Add(added)
            book.App.Notify()
            Return added
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class Name
        ''' <summary>A sheet name that a reference takes without quotes.</summary>
        Private Const PlainSheet As String = "[A-Za-z_][A-Za-z0-9_.]*"

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly LocalName As String

        Public Property RefersTo As String

        Friend Sub New(ByVal sheet As Worksheet, ByVal name As String, ByVal refersTo As String)
            Me.Sheet = sheet
            LocalName = name
            Me.RefersTo = refersTo
        End Sub

        ''' <summary>As Excel names a name of a sheet: "Sheet1!Print_Area", "'Q1 Sales'!Total".</summary>
        Public ReadOnly Property Name As String
            Get
                If Regex.IsMatch(Sheet.Name, "^" & PlainSheet & "$") Then Return Sheet.Name & "!" & LocalName
                Return "'" & Sheet.Name.Replace("'", "''") & "'!" & LocalName
            End Get
        End Property

        ''' <summary>
        ''' The parts of a reference, "=Sheet1!$B$3" or "='Q1 Sales'!$B$3": 1 the quoted sheet, 2 the
        ''' plain one, 3 the cells. Like Excel, throws where a sheet name that isn't plain is not quoted.
        ''' </summary>
        Friend Shared Function Reference(ByVal refersTo As String) As Match
            Dim m = Regex.Match(refersTo, "^=(?:'((?:[^']|'')+)'|(" & PlainSheet & "))!(\$?[A-Za-z]{1,3}\$?[0-9]+(?::\$?[A-Za-z]{1,3}\$?[0-9]+)?)$")
            If Not m.Success Then Throw New ArgumentException("The formula contains an error: " & refersTo)
            Return m
        End Function

        ''' <summary>The cells of "=Sheet!$B$3"; throws where it names no sheet or cell.</summary>
        Public ReadOnly Property RefersToRange As Range
            Get
                Dim m = Reference(RefersTo)
                Dim sheetName = If(m.Groups(1).Success, m.Groups(1).Value.Replace("''", "'"), m.Groups(2).Value)
                Return Range.At(Sheet.Book.SheetList.First(Function(s) s.Name = sheetName), m.Groups(3).Value)
            End Get
        End Property

        Public Sub Delete()
            Sheet.Book.AllNames.Remove(Me)
            Sheet.Book.App.Notify()
        End Sub
    End Class
End Namespace
