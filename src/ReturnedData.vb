''' <summary>
''' Holds eight settings (a return kind, a source record kind and ID, two flags, a regarding text
''' and two paths) and round-trips them as one ^-delimited string. ToString packs them in a fixed
''' order, SendToRegistry stores that string under a fixed application-settings key, and
''' GetReturnedData rebuilds an instance from it by position, so both must keep the same field
''' order.
''' </summary>
Public Class ReturnedData

#Region "Public Enumerations"
    Public Enum TypeOfReturn
        History
        ValuesOnly
        HistoryAndValues
    End Enum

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
            ' Enums are written as their integer values and Booleans as VB integers, so True
            ' becomes -1; e.g. ValuesOnly, Company, "C1", True, False gives "1^2^C1^-1^0^…".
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
        ' SaveSetting writes to the current user's VB and VBA settings area, replacing any earlier
        ' value of key Return.
        SaveSetting("Advanced Excel Templates II\Settings", "Temp", "Return", ToString)
    End Sub

    Public Shared Function GetReturnedData(ByVal stringValue As String) As ReturnedData
        Dim returned As New ReturnedData
        Dim fields() As String
        ' At least eight ^-separated fields, as ToString writes them, are required, or indexing
        ' throws; a ^ inside Regarding or a path shifts every later field.
        fields = Split(stringValue, "^")
        returned.ReturnType = CType(fields(0), TypeOfReturn)
        returned.MainSourceRecordType = CType(fields(1), TypeOfMainSourceRecord)
        returned.MainRecordID = fields(2)
        ' The numeric text converts back: "-1" or any nonzero number gives True, "0" gives False.
        returned.Attach = CType(fields(3), Boolean)
        returned.CreateHistory = CType(fields(4), Boolean)
        returned.Regarding = fields(5)
        returned.AttachmentPath = fields(6)
        returned.DataFileName = fields(7)
        Return returned
    End Function
End Class
