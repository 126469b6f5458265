Namespace SAXT
Public Class AssemblyInfo
        
        Dim myType As Type
        
Public Sub New()
    Me.myType = GetType(AssemblyInfo)
End Sub 'New
        
Public ReadOnly Property AsmName() As String
    Get
        Return Me.myType.Assembly.GetName().Name.ToString
    End Get
End Property
        
Public ReadOnly Property AsmFQName() As String
    Get
        Return Me.myType.Assembly.GetName().FullName.ToString
    End Get
End Property
        
Public ReadOnly Property CodeBase() As String
    Get
        Return Me.myType.Assembly.CodeBase
    End Get
End Property
        
Public ReadOnly Property Copyright() As String
    Get
        Dim attrType As Type = GetType(System.Reflection.AssemblyCopyrightAttribute)
        Dim c As System.Reflection.AssemblyCopyrightAttribute
        
        Dim attribs() As Object = Me.myType.Assembly.GetCustomAttributes(attrType, False)
        c = CType(attribs(0), System.Reflection.AssemblyCopyrightAttribute)
        
        Return c.Copyright
    End Get
End Property
        
Public ReadOnly Property Company() As String
    Get
        Dim attrType As Type = GetType(System.Reflection.AssemblyCompanyAttribute)
        Dim c As System.Reflection.AssemblyCompanyAttribute
        
        Dim attribs() As Object = Me.myType.Assembly.GetCustomAttributes(attrType, False)
        c = CType(attribs(0), System.Reflection.AssemblyCompanyAttribute)
        
        Return c.Company
    End Get
End Property
        
Public ReadOnly Property Description() As String
    Get
        Dim attrType As Type = GetType(System.Reflection.AssemblyDescriptionAttribute)
        Dim attribs() As Object = Me.myType.Assembly.GetCustomAttributes(attrType, False)
        Dim a As System.Reflection.AssemblyDescriptionAttribute = CType(attribs(0), System.Reflection.AssemblyDescriptionAttribute)
        
        Return a.Description
    End Get
End Property
        
Public ReadOnly Property Product() As String
    Get
        Dim attrType As Type = GetType(System.Reflection.AssemblyProductAttribute)
        Dim attribs() As Object = Me.myType.Assembly.GetCustomAttributes(attrType, False)
        Dim a As System.Reflection.AssemblyProductAttribute = CType(attribs(0), System.Reflection.AssemblyProductAttribute)
        
        Return a.Product
    End Get
End Property
        
Public ReadOnly Property Title() As String
    Get
        Dim attrType As Type = GetType(System.Reflection.AssemblyTitleAttribute)
        Dim attribs() As Object = Me.myType.Assembly.GetCustomAttributes(attrType, False)
        Dim a As System.Reflection.AssemblyTitleAttribute = CType(attribs(0), System.Reflection.AssemblyTitleAttribute)
        
        Return a.Title
    End Get
End Property
        
Public ReadOnly Property Version() As String
    Get
        Return Me.myType.Assembly.GetName().Version.ToString
    End Get
End Property
    End Class
End Namespace
