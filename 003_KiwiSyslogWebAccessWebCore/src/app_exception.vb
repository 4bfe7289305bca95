#Region "Namespace"
#End Region

#Region "Exception Class Definition"
<Serializable()> Public Class app_exception
    Inherits Exception
#End Region

#Region "Module Variables"
    Private m_ErrorCode As UInt32
    Private m_ErrorDesc As String
    Private m_ErrorSeverity As errSeverity
    Private m_ErrorInnerFlag As Boolean
    Private m_ErrorInnerDesc As String
#End Region

#Region "Class Public Properties"
    Public ReadOnly Property ErrorCode() As UInt32
        Get
            Return m_ErrorCode
        End Get
    End Property

    Public Property ErrorDescription() As String
        Get
            Return m_ErrorDesc
        End Get
        Set(ByVal Value As String)
            m_ErrorDesc = Value
        End Set
    End Property

    Public Property ErrorSeverity() As errSeverity
        Get
            Return m_ErrorSeverity
        End Get
        Set(ByVal Value As errSeverity)
            m_ErrorSeverity = Value
        End Set
    End Property

    Public Property InnerErrorFlag() As Boolean
        Get
            Return m_ErrorInnerFlag
        End Get
        Set(ByVal Value As Boolean)
            m_ErrorInnerFlag = Value
        End Set
    End Property

    Public Property InnerErrorDescription() As String
        Get
            Return m_ErrorInnerDesc
        End Get
        Set(ByVal Value As String)
            m_ErrorInnerDesc = Value
        End Set
    End Property
#End Region

#Region "Class Constructor"
    Public Sub New(ByVal ErrorCode As UInt32, ByVal ErrorDescription As String, ByVal ErrorSeverity As errSeverity, _
        Optional ByVal ErrInnerFlag As Boolean = False, Optional ByVal ErrInnerDesc As String = Nothing)
        MyBase.New(ErrorDescription)
        Me.m_ErrorCode = ErrorCode
        Me.m_ErrorDesc = ErrorDescription
        Me.m_ErrorSeverity = ErrorSeverity
        Me.m_ErrorInnerFlag = ErrInnerFlag
        Me.m_ErrorInnerDesc = ErrInnerDesc
    End Sub

#End Region

#Region "Public Enumerations"
    Public Enum errSeverity
        Informational = 1
        Debug = 2
        Warning = 16
        Critical = 28
    End Enum

#End Region
End Class
