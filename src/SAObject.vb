''' -----------------------------------------------------------------------------
''' Project	 : SAWrapper
''' Class	 : SAObject
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Represents a Streams/Teams/Catia Object.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class SAObject
    ''' <summary>
    ''' Backs the DDID property, so the ID has a different public name than its field.
    ''' </summary>
    Private intID As Integer
    Private strName As String
    Private iCls_Num As Integer
    ''' <summary>
    ''' Stored as a String, unlike the Integer fields Cls_Num and Strm_Type, so numeric comparisons
    ''' need a conversion.
    ''' </summary>
    Private sType_Num As String
    Private iStrm_Type As Integer
    ''' <summary>
    ''' Starts as False until a caller sets OpenedByTool.
    ''' </summary>
    Private bOpenedByTool As Boolean
    ''' <summary>
    ''' Exposes intID under the name DDID, with no check on the value.
    ''' </summary>
    Public Property DDID() As Integer
        Get
            Return intID
        End Get
        Set(ByVal Value As Integer)
            intID = Value
        End Set
    End Property

    Public Property ObjName() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

    Public Property Cls_Num() As Integer
        Get
            Return iCls_Num
        End Get
        Set(ByVal Value As Integer)
            iCls_Num = Value
        End Set
    End Property

    Public Property Type_Num() As String
        Get
            Return sType_Num
        End Get
        Set(ByVal Value As String)
            sType_Num = Value
        End Set
    End Property

    Public Property Strm_Type() As Integer
        Get
            Return iStrm_Type
        End Get
        Set(ByVal Value As Integer)
            iStrm_Type = Value
        End Set
    End Property

    Public Property OpenedByTool() As Boolean
        Get
            Return bOpenedByTool
        End Get
        Set(ByVal Value As Boolean)
            bOpenedByTool = Value
        End Set
    End Property

End Class
