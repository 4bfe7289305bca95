#Region "Event Field Object"
<Serializable()> Public Class event_field
    Public EFID As UInt32 = Nothing
    Public Name As String = Nothing
    Public EFDTID As enumFieldType = Nothing

    Public Enum enumFieldType
        dbUndefined = 0
        dbText = 1
        dbInteger = 2
        dbReal = 3
        dbBlob = 4
        dbVarchar = 5
        dbSmallint = 6
        dbFloat = 7
        dbDouble = 8
        dbBoolean = 9
        dbDate = 10
        dbTime = 11
        dbTimestamp = 12
        dbBinary = 13
    End Enum
End Class
#End Region

#Region "Event Type Object"
<Serializable()> Public Class event_type
    ' TABLE info will be at top level.
    Public ETID As UInt32 = Nothing
    Public EventName As String = Nothing
    Public EntityName As String = Nothing
    Public items As event_field() = Nothing
End Class
#End Region
