' Holds connection and session settings as a plain bag of read-write properties, each backed by
' one private field, with no checks or side effects. The import supplies Hashtable for the
' metadata map. Callers set values and read them back later, in any order. Until assigned, the
' strings and the hashtable are Nothing, the Long is 0 and the Boolean is False.
Imports System.Collections
''' -----------------------------------------------------------------------------
''' Project	 : SAWrapper
''' Class	 : SALibnetProps
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Used for Both Citrix Use and ConnectionDlg Settings
''' </summary>
''' -----------------------------------------------------------------------------
Public Class SALibnetProps
    Private strUser As String
    Private strEncyName As String
    Private strServerName As String
    Private bIsSalibnet As Boolean
    ''' <summary>
    ''' Long is 64-bit in VB.NET, so WSid holds values beyond the Integer range.
    ''' </summary>
    Private lWSid As Long
    Private hMetadata As Hashtable
    Private strConnection As String
    ''' <summary>
    ''' The getter returns the stored Hashtable reference itself, so a caller's changes to the
    ''' returned table change the map held here.
    ''' </summary>
    Public Property MetadataHash() As Hashtable
        Get
            Return hMetadata
        End Get
        Set(ByVal Value As Hashtable)
            hMetadata = Value
        End Set
    End Property

    Public Property WSid() As Long
        Get
            Return lWSid
        End Get
        Set(ByVal Value As Long)
            lWSid = Value
        End Set
    End Property

    Public Property Connection() As String
        Get
            Return strConnection
        End Get
        Set(ByVal Value As String)
            strConnection = Value
        End Set
    End Property

    Public Property User() As String
        Get
            Return strUser
        End Get
        Set(ByVal Value As String)
            strUser = Value
        End Set
    End Property

    Public Property EncyName() As String
        Get
            Return strEncyName
        End Get
        Set(ByVal Value As String)
            strEncyName = Value
        End Set
    End Property

    Public Property ServerName() As String
        Get
            Return strServerName
        End Get
        Set(ByVal Value As String)
            strServerName = Value
        End Set
    End Property

    ''' <summary>
    ''' False until set, because that is the Boolean default.
    ''' </summary>
    Public Property IsSalibnet() As Boolean
        Get
            Return bIsSalibnet
        End Get
        Set(ByVal Value As Boolean)
            bIsSalibnet = Value
        End Set
    End Property
End Class
