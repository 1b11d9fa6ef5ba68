' Holds three strings (type, rel and href) describing one linked resource, filled once by the
' constructor and readable or replaceable afterwards through the matching properties.
Imports Microsoft.VisualBasic

Public Class ResourceURL
    Public Property ResourceHref() As String
        Get
            Return m_ResourceHref
        End Get
        Set(ByVal value As String)
            m_ResourceHref = value
        End Set
    End Property
    Private m_ResourceHref As String
    Public Property ResourceRel() As String
        Get
            Return m_ResourceRel
        End Get
        Set(ByVal value As String)
            m_ResourceRel = value
        End Set
    End Property
    Private m_ResourceRel As String
    Public Property ResourceType() As String
        Get
            Return m_ResourceType
        End Get
        Set(ByVal value As String)
            m_ResourceType = value
        End Set
    End Property
    Private m_ResourceType As String


    ''' <summary>
    ''' Arguments come in the order type, rel, href, which is not the property declaration order, so
    ''' callers passing them positionally must follow this signature.
    ''' </summary>
    Public Sub New(ByVal _ResourceType As String, ByVal _ResourceRel As String, ByVal _ResourceHref As String)
        Me.ResourceHref = _ResourceHref
        Me.ResourceRel = _ResourceRel
        Me.ResourceType = _ResourceType
    End Sub

End Class
