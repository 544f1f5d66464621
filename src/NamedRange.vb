''' <summary>
''' A defined name of a sheet and its cell's value, as the transfer back to ACT! reads it. A name
''' that btnInsert_Click maps is ACT_&lt;C|Y|G|O&gt;_&lt;encoded field&gt;, maybe behind its sheet
''' ("Sheet1!ACT_C_Last??Name").
''' </summary>
Public Class NamedRange
    Public ReadOnly isReturnToAct As Boolean
    Public ReadOnly FieldRealName As String = String.Empty
    Public ReadOnly RecordID As String
    Public ReadOnly Value As Object

    Public Sub New(ByVal name As String, ByVal value As Object, ByVal recordID As String, ByVal fieldFile As Files.OldIniFile)
        Me.Value = value
        Me.RecordID = recordID
        name = LocalName(name)
        Dim section As String = Nothing
        If name.Length > 6 AndAlso name.StartsWith("ACT_", StringComparison.Ordinal) AndAlso name(5) = "_" Then
            Select Case name(4)
                Case "C"c : section = "ContactFields"
                Case "Y"c : section = "CompanyFields"
                Case "G"c : section = "GroupFields"
                Case "O"c : section = "OppFields"
            End Select
        End If
        isReturnToAct = section IsNot Nothing
        If isReturnToAct Then
            ' Undoes btnInsert_Click's encoding of the field that the pane lists.
            Dim field As String = name.Substring(6).Replace("?..?", "/").Replace("?.?", "-").Replace("??", " ")
            FieldRealName = fieldFile.GetKeyValue(section, field)
        End If
    End Sub

    ''' <summary>The name without its sheet in front: "Sheet1!ACT_C_Last??Name" gives "ACT_C_Last??Name".</summary>
    Friend Shared Function LocalName(ByVal name As String) As String
        Return name.Substring(name.LastIndexOf("!") + 1)
    End Function
End Class
