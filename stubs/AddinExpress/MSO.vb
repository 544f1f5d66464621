' Stand-in for Add-in Express (AddinExpress.MSO), which no package registry serves: only what the
' add-in and the Excel stand-in call. The host connects a module, the module raises its events and
' hands the host its ribbon tabs, and the host's clicks come back as OnClick.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32

Namespace AddinExpress.MSO

    Public Enum ADXOfficeHostApp
        ohaExcel = 1
    End Enum

    <Flags>
    Public Enum ADXRibbons
        ExcelWorkbook = 524288
    End Enum

    Public Enum ADXRibbonXControlSize
        Regular
        Large
    End Enum

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    Public Class ADXAddinModule
        Inherits Component

        ''' <summary>Where Excel looks for the COM add-ins it loads, one key a ProgId.</summary>
        Public Const AddinsKey As String = "Software\Microsoft\Office\Excel\Addins\"

        Private Shared current As ADXAddinModule
        Friend TaskPaneHost As Control

        Public Property HostApplication As Object
        Public Property AddinName As String
        Public Property [Namespace] As String
        Public Property SupportedApps As ADXOfficeHostApp

        Public Event AddinInitialize As EventHandler
        Public Event OnRibbonBeforeCreate(ByVal sender As Object, ByVal ribbonId As String)

        Public Sub New()
            current = Me
            ' Add-in Express keeps its logs in this folder.
            Directory.CreateDirectory(Path.Combine(FileIO.SpecialDirectories.MyDocuments, "Add-in Express"))
        End Sub

        Public Shared ReadOnly Property CurrentInstance() As ADXAddinModule
            Get
                Return current
            End Get
        End Property

        Public Overridable Function GetContainer() As IContainer
            Return Nothing
        End Function

        Public Overridable Sub UninstallControls()
        End Sub

        ''' <summary>
        ''' What Excel's loading of a COM add-in triggers: hooks the module's Excel events to the
        ''' host, raises AddinInitialize and OnRibbonBeforeCreate, and returns the ribbon tabs for
        ''' the host to show. Task panes are shown in taskPaneHost.
        ''' </summary>
        Public Function OnConnection(ByVal application As Object, ByVal taskPaneHost As Control) As ADXRibbonTab()
            HostApplication = application
            Me.TaskPaneHost = taskPaneHost
            Dim parts = GetContainer().Components.Cast(Of Object)()
            For Each appEvents In parts.OfType(Of ADXExcelAppEvents)()
                appEvents.Hook(application)
            Next
            RaiseEvent AddinInitialize(Me, EventArgs.Empty)
            RaiseEvent OnRibbonBeforeCreate(Me, "Microsoft.Excel.Workbook")
            Return parts.OfType(Of ADXRibbonTab)().ToArray()
        End Function

        Public Shared Sub ADXRegister(ByVal t As Type)
            Using key = Registry.CurrentUser.CreateSubKey(AddinsKey & ProgIdOf(t))
                key.SetValue("LoadBehavior", 3, RegistryValueKind.DWord)
                key.SetValue("FriendlyName", t.Assembly.GetName().Name)
                key.SetValue("Assembly", t.Assembly.Location)
            End Using
        End Sub

        Public Shared Sub ADXUnregister(ByVal t As Type)
            Registry.CurrentUser.DeleteSubKeyTree(AddinsKey & ProgIdOf(t), False)
        End Sub

        Public Shared Function ProgIdOf(ByVal t As Type) As String
            Dim progId = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
            Return If(progId Is Nothing, Nothing, progId.Value)
        End Function
    End Class

    Public Class ADXExcelAppEvents
        Inherits Component

        Public Event WorkbookOpen(ByVal sender As Object, ByVal hostObj As Object)
        Public Event WorkbookActivate(ByVal sender As Object, ByVal hostObj As Object)

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>Passes on the host Application's events of the same names, whose one argument is the workbook.</summary>
        Friend Sub Hook(ByVal application As Object)
            For Each name In {"WorkbookOpen", "WorkbookActivate"}
                Dim hostEvent = application.GetType().GetEvent(name)
                hostEvent.AddEventHandler(application, [Delegate].CreateDelegate(hostEvent.EventHandlerType, Me, GetType(ADXExcelAppEvents).GetMethod("On" & name)))
            Next
        End Sub

        Public Sub OnWorkbookOpen(ByVal workbook As Object)
            RaiseEvent WorkbookOpen(Me, workbook)
        End Sub

        Public Sub OnWorkbookActivate(ByVal workbook As Object)
            RaiseEvent WorkbookActivate(Me, workbook)
        End Sub
    End Class

    Public MustInherit Class ADXRibbonComponent
        Inherits Component

        Public Property Caption As String
        Public Property Id As String
        Public Property Ribbons As ADXRibbons
        Public Property [Shared] As Boolean
        Public Property ImageTransparentColor As Color

        Protected Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub
    End Class

    Public Class ADXRibbonTab
        Inherits ADXRibbonComponent

        Public Property IdMso As String
        Public ReadOnly Property Controls As New List(Of ADXRibbonGroup)

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonGroup
        Inherits ADXRibbonComponent

        Public ReadOnly Property Controls As New List(Of ADXRibbonButton)

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonButton
        Inherits ADXRibbonComponent
        Implements IRibbonControl

        ''' <summary>The index of the button's picture in ImageList.</summary>
        Public Property Image As Integer
        Public Property ImageList As ImageList
        Public Property Size As ADXRibbonXControlSize
        Public Property Enabled As Boolean = True

        Public Event OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub

        Private ReadOnly Property ControlId As String Implements IRibbonControl.Id
            Get
                Return Id
            End Get
        End Property

        ''' <summary>What the host calls when the user clicks the button.</summary>
        Public Sub PerformClick()
            RaiseEvent OnClick(Me, Me, False)
        End Sub
    End Class
End Namespace
