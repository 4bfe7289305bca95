' Two serializable classes of public fields with preset defaults: one holds a user's name,
' password, group number and display settings, the other a user group.
#Region "User"
<Serializable()> Public Class user
    Public UID As UInteger = 0
    Public Name As String = Nothing
    Public Password As String = Nothing
    Public UGID As UInteger = 0
    Public LastFID As String = Nothing
    Public RefreshRate As UInteger = 30
    Public RowsPerPage As UInteger = 50
    Public URLSense As Boolean = False
    Public DefaultFont As String = "Arial"
    ''' <summary>
    ''' DefaultSize is a string, not a number, so readers must parse it themselves.
    ''' </summary>
    Public DefaultSize As String = "11"
End Class
#End Region

#Region "User Group"
<Serializable()> Public Class user_group
    Public UGID As UInteger = 0
    Public Name As String = Nothing
End Class

#End Region
