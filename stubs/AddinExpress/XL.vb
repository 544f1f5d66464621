' Stand-in for Add-in Express (AddinExpress.XL), which no package registry serves: Excel task panes,
' each a form of the add-in made on first show and docked in the host's window.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports AddinExpress.MSO

Namespace AddinExpress.XL

    Public Enum ADXExcelTaskPanePosition
        Right = 6
    End Enum

    Public Class ADXExcelTaskPane
        Inherits Form
    End Class

    Public Class ADXExcelTaskPanesManager
        Inherits Component

        Public ReadOnly Property Items As New List(Of ADXExcelTaskPanesCollectionItem)

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Sub SetOwner(ByVal owner As ADXAddinModule)
            For Each item In Items
                item.Owner = owner
            Next
        End Sub
    End Class

    Public Class ADXExcelTaskPanesCollectionItem
        Inherits Component

        Friend Owner As ADXAddinModule
        Private paneEnabled As Boolean
        Private pane As ADXExcelTaskPane

        Public Property AlwaysShowHeader As Boolean
        Public Property Position As ADXExcelTaskPanePosition
        ''' <summary>The full name of the pane's form, a type of the owner module's assembly.</summary>
        Public Property TaskPaneClassName As String
        Public Property UseOfficeThemeForBackground As Boolean

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>The pane is shown only while Enabled; setting it to False hides the pane.</summary>
        Public Property Enabled As Boolean
            Get
                Return paneEnabled
            End Get
            Set(ByVal value As Boolean)
                paneEnabled = value
                If Not value AndAlso pane IsNot Nothing Then pane.Hide()
            End Set
        End Property

        ''' <summary>Nothing until the pane is first shown.</summary>
        Public ReadOnly Property TaskPaneInstance As ADXExcelTaskPane
            Get
                Return pane
            End Get
        End Property

        Public Sub ShowTaskPane()
            If Not Enabled Then Return
            If pane Is Nothing Then
                pane = CType(Activator.CreateInstance(Owner.GetType().Assembly.GetType(TaskPaneClassName, True)), ADXExcelTaskPane)
                pane.TopLevel = False
                pane.FormBorderStyle = If(AlwaysShowHeader, FormBorderStyle.FixedToolWindow, FormBorderStyle.None)
                pane.ControlBox = False
                pane.Dock = DockStyle.Right
                Owner.TaskPaneHost.Controls.Add(pane)
            End If
            pane.Show()
        End Sub
    End Class
End Namespace
