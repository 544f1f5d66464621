''' <summary>
''' Records a saved document in ACT!'s history: OK hands ACT! a History record for the file
''' through ReturnedData; Cancel sends nothing.
''' </summary>
Public Class frmCreateHistory
    Private ReadOnly savedFileName As String

    Sub New(ByVal savedFileName As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.savedFileName = savedFileName
        txtRegarding.Text = IO.Path.GetFileName(savedFileName)
        ' An attach type of 0 means the document is not attached by default.
        chkAttach.Checked = AddinModule.CurrentInstance.attachType <> 0
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim history As New ReturnedData
        With history
            .ReturnType = ReturnedData.TypeOfReturn.History
            .MainSourceRecordType = AddinModule.CurrentInstance.currentTemplateType
            .CreateHistory = True
            .Regarding = txtRegarding.Text
            .Attach = chkAttach.Checked
            .AttachmentPath = savedFileName
            .SendToRegistry()
        End With
        Me.Close()
    End Sub
End Class
