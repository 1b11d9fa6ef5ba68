Imports Microsoft.VisualBasic

''' <summary>
''' Holds report layout settings as plain get/set properties with no validation. Int32 values start
''' at 0, and strings and arrays start at Nothing until a caller sets them.
''' </summary>
Public Class XMLReportProperties
    ''' <summary>
    ''' Margins are stored as given, so zero or negative values pass through unchanged.
    ''' </summary>
    Public Property LeftMargin() As [Int32]
        Get
            Return m_LeftMargin
        End Get
        Set(ByVal value As [Int32])
            m_LeftMargin = value
        End Set
    End Property
    Private m_LeftMargin As [Int32]
    Public Property RightMargin() As [Int32]
        Get
            Return m_RightMargin
        End Get
        Set(ByVal value As [Int32])
            m_RightMargin = value
        End Set
    End Property
    Private m_RightMargin As [Int32]
    Public Property HeadingLevel() As [Int32]
        Get
            Return m_HeadingLevel
        End Get
        Set(ByVal value As [Int32])
            m_HeadingLevel = value
        End Set
    End Property
    Private m_HeadingLevel As [Int32]
    Public Property PageSize() As String
        Get
            Return m_PageSize
        End Get
        Set(ByVal value As String)
            m_PageSize = value
        End Set
    End Property
    Private m_PageSize As String
    Public Property ReportTitle() As String
        Get
            Return m_ReportTitle
        End Get
        Set(ByVal value As String)
            m_ReportTitle = value
        End Set
    End Property
    Private m_ReportTitle As String
    ''' <summary>
    ''' The getter returns the same array instance that was assigned, so a caller's later changes to
    ''' it show up here. Nothing checks that the widths array matches the headings array in length.
    ''' </summary>
    Public Property strColumnWidthsarray() As String()
        Get
            Return m_strColumnWidthsarray
        End Get
        Set(ByVal value As String())
            m_strColumnWidthsarray = value
        End Set
    End Property
    Private m_strColumnWidthsarray As String()
    Public Property strColumnHeadingsarray() As String()
        Get
            Return m_strColumnHeadingsarray
        End Get
        Set(ByVal value As String())
            m_strColumnHeadingsarray = value
        End Set
    End Property
    Private m_strColumnHeadingsarray As String()
    ''' <summary>
    ''' LandScape is a string while Orientation is an Int32, and the class does not keep the two in
    ''' step.
    ''' </summary>
    Public Property LandScape() As String
        Get
            Return m_LandScape
        End Get
        Set(ByVal value As String)
            m_LandScape = value
        End Set
    End Property
    Private m_LandScape As String
    ''' <summary>
    ''' Font sizes and weights for the heading and the footer are unchecked Int32 values.
    ''' </summary>
    Public Property HeadingFontSize() As [Int32]
        Get
            Return m_HeadingFontSize
        End Get
        Set(ByVal value As [Int32])
            m_HeadingFontSize = value
        End Set
    End Property
    Private m_HeadingFontSize As [Int32]
    Public Property HeadingFontWeight() As [Int32]
        Get
            Return m_HeadingFontWeight
        End Get
        Set(ByVal value As [Int32])
            m_HeadingFontWeight = value
        End Set
    End Property
    Private m_HeadingFontWeight As [Int32]
    Public Property Font() As String
        Get
            Return m_Font
        End Get
        Set(ByVal value As String)
            m_Font = value
        End Set
    End Property
    Private m_Font As String
    Public Property FooterFontWeight() As [Int32]
        Get
            Return m_FooterFontWeight
        End Get
        Set(ByVal value As [Int32])
            m_FooterFontWeight = value
        End Set
    End Property
    Private m_FooterFontWeight As [Int32]
    Public Property FooterFontSize() As [Int32]
        Get
            Return m_FooterFontSize
        End Get
        Set(ByVal value As [Int32])
            m_FooterFontSize = value
        End Set
    End Property
    Private m_FooterFontSize As [Int32]
    Public Property Orientation() As [Int32]
        Get
            Return m_Orientation
        End Get
        Set(ByVal value As [Int32])
            m_Orientation = value
        End Set
    End Property
    Private m_Orientation As [Int32]
    ''' <summary>
    ''' dstable is a plain Int32 with no range check, like the other numeric settings.
    ''' </summary>
    Public Property dstable() As [Int32]
        Get
            Return m_dstable
        End Get
        Set(ByVal value As [Int32])
            m_dstable = value
        End Set
    End Property
    Private m_dstable As [Int32]
    ''' <summary>
    ''' The brackets are needed because Loop is a VB keyword. The value is stored as text.
    ''' </summary>
    Public Property [Loop]() As String
        Get
            Return m_Loop
        End Get
        Set(ByVal value As String)
            m_Loop = value
        End Set
    End Property
    Private m_Loop As String
End Class
