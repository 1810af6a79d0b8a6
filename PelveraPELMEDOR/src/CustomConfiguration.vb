' Defines the XML settings tree that XmlSerializer reads and writes: a root element named
' Configuration holding one ApplicationData object, whose three properties become its child
' elements.
Imports System.Xml.Serialization

<Serializable()>
<XmlRoot("Configuration")>
Public Class CustomConfiguration
    ''' <summary>
    ''' Created here so a newly constructed configuration already has application settings to read
    ''' and change.
    ''' </summary>
    Public Application As New ApplicationData()
End Class
#Region " ApplicationData class "
''' <summary>
''' Represents the store where the application's business logic data is maintained.
''' </summary>
Public Class ApplicationData
    Private _DatabaseName As String
    Public Property DatabaseName() As String
        Get
            Return Me._DatabaseName
        End Get
        Set(ByVal value As String)
            Me._DatabaseName = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, and XmlSerializer leaves this default in place when the element is absent
    ''' from the file.
    ''' </summary>
    Private _AllowIISParsing As Boolean = True
    Public Property AllowIISParsing() As Boolean
        Get
            Return _AllowIISParsing
        End Get
        Set(ByVal value As Boolean)
            _AllowIISParsing = value
        End Set
    End Property
    Private _DoNotIncludeSystemActivities As Boolean = False
    Public Property DoNotIncludeSystemActivities() As Boolean
        Get
            Return _DoNotIncludeSystemActivities
        End Get
        Set(ByVal value As Boolean)
            Me._DoNotIncludeSystemActivities = value
        End Set
    End Property
End Class
#End Region
