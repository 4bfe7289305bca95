Imports System.Xml.Serialization

#Region "Highlight Object"
<Serializable()> Public Class highlight
    Public HID As UInt32 = Nothing
    Public PublicShared As Boolean = False
    Public items As highlight_item() = Nothing
    <XmlAttribute("app")> Public app As String = "KiwiSyslogWebAccess"
    <XmlAttribute("version")> Public version As String = "1.0.0"
End Class
#End Region

#Region "Highlight Item Object"
<Serializable()> Public Class highlight_item
    Public HIID As UInt32 = Nothing
    Public ETID As UInt32 = Nothing
    Public EFID As UInt32 = Nothing
    Public StringMatch As String = Nothing
    Public RegEx As Boolean = False
    Public IgnoreCase As Boolean = True

    Public fxFont As String = "Tahoma"
    Public fxSize As String = 12
    Public fxBold As Boolean = False
    Public fxItalic As Boolean = False
    Public fxUnderline As Boolean = False
    Public fxForeColor As String = "#000000"

    Public fxBackColor As String = "#FFFFFF"
    Public WholeRow As Boolean = False
    Public Enabled As Boolean = True
End Class
#End Region
