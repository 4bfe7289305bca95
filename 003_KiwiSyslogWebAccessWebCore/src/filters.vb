Imports System.Xml.Serialization

#Region "Filter Object"
<Serializable()> Public Class filter
    ' TABLE info will be at top level.

    Public FID As UInt32 = Nothing
    Public Name As String = "New Filter"
    Public PublicShared As Boolean = False
    Public Custom As Boolean = False
    Public CustomSQL As String = Nothing
    Public EventGridSettings As String = "/wEUKwACFCoSU3lzdGVtLldlYi5VSS5QYWlyBg8CAhsAAAAAAIBTQAEAAAAPAgMbAAAAAAAATkABAAAADwIEGwAAAAAAwFRAAQAAAA8CBRsAAAAAAABSQAEAAAAPAgYbAAAAAABAVkABAAAADwIHGwAAAAAAKIZAAQAAABYGZ2dnZ2dn"
    Public DefaultETID As UInt32 = 1
    Public items As List(Of filter_item) = Nothing

    <XmlAttribute("app")> Public app As String = "KiwiSyslogWebAccess"
    <XmlAttribute("version")> Public version As String = "1.0.0"
End Class

#End Region

#Region "Filter Item Object"

<Serializable()> Public Class filter_item
    ' LEFT JOIN to event_fields table for info on item.
    Public FIID As UInt32 = Nothing
    Public ETID As UInt32 = Nothing
    Public EFID As UInt32 = Nothing
    Public ValuePredicate As enumPredicate = 0
    Public ValueOperator As enumOperator = 0
    Public LogicalOperator As enumLogicalOperator = 0
    Public Value As String = Nothing
    Public ValueEx As String = Nothing
    Public items As List(Of filter_item) = New List(Of filter_item)

    Public Enum enumPredicate
        predIs = 0
        predIsNot = 1
    End Enum
    Public Enum enumOperator
        opEqualTo = 0
        opLessThan = 1
        opLessThanOrEqualTo = 2
        opGreaterThan = 3
        opGreaterThanOrEqualTo = 4
        opLike = 5
        opInTheList = 6
        opBetween = 7
        opNull = 8

    End Enum
    Public Enum enumLogicalOperator
        lgopNoOp = 0
        lgopOr = 1
        lgopAnd = 2
    End Enum
End Class
#End Region
