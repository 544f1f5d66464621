Public Class ReturnedData

#Region "Public Enumerations"
    Public Enum TypeOfReturn
        History
        ValuesOnly
        HistoryAndValues
    End Enum

    ''' <summary>
    ''' Stored by integer value, so reordering members changes how saved data is read back.
    ''' </summary>
    Public Enum TypeOfMainSourceRecord
        Unknown
        Contact
        Company
        Group
        Opportunity
    End Enum
#End Region

    Public Property ReturnType As TypeOfReturn
    Public Property MainSourceRecordType As TypeOfMainSourceRecord
    Public Property MainRecordID As String
    Public Property Attach As Boolean
    Public Property CreateHistory As Boolean
    Public Property Regarding As String
    Public Property AttachmentPath As String
    Public Property DataFileName As String

    Public ReadOnly Property ToString() As String
        Get
            ' Enums and Booleans are written as integers, and True becomes -1; for example,
            ' HistoryAndValues for a Contact with Attach on gives "2^1^<id>^-1^0^...".
            Return String.Format("{0}^{1}^{2}^{3}^{4}^{5}^{6}^{7}",
                                 CType(Me.ReturnType, Integer),
                                 CType(Me.MainSourceRecordType, Integer),
                                 Me.MainRecordID,
                                 CType(Me.Attach, Integer),
                                 CType(Me.CreateHistory, Integer),
                                 Me.Regarding,
                                 Me.AttachmentPath,
                                 Me.DataFileName)

        End Get
    End Property

    Public Sub SendToRegistry()
        SaveSetting("Advanced Excel Templates II\Settings", "Temp", "Return", ToString)
    End Sub

    Public Shared Function GetReturnedData(ByVal stringValue As String) As ReturnedData
        Dim i As New ReturnedData
        Dim ss() As String
        ' At least eight ^-separated fields, as ToString writes them, are required, or indexing
        ' throws; a ^ inside Regarding or a path shifts every later field.
        ss = Split(stringValue, "^")
        i.ReturnType = CType(ss(0), TypeOfReturn)
        i.MainSourceRecordType = CType(ss(1), TypeOfMainSourceRecord)
        i.MainRecordID = ss(2)
        ' Numeric text converts with nonzero as True, so "-1" reads back as True.
        i.Attach = CType(ss(3), Boolean)
        i.CreateHistory = CType(ss(4), Boolean)
        i.Regarding = ss(5)
        i.AttachmentPath = ss(6)
        i.DataFileName = ss(7)
        Return i
    End Function
End Class
