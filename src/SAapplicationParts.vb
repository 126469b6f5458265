Option Strict Off
Option Explicit On

Imports System.Xml
Imports SA2001

' The parts of SAapplication and its inner classes that SAapplication.vb calls but does not hold.
Partial Public Class SAapplication

    ' Can items of this class and type be edited? The last answer is kept until another class or type is asked.
    Friend Function CanBeEdited(ByVal lClass As Long, ByVal lType As Long) As Boolean
        If lClass <> m_lngLastClassThatCanBeEdited Or lType <> m_lngLastTypeThatCanBeEdited Then
            Dim objSAImf As SA2001.ISAImf = SAApp.Lexus_Interface("isaimf")
            m_lngLastCanBeEditedResult = objSAImf.SACanBeEdited(lClass, lType) <> IMFERR_DEFNOACCESS
            m_lngLastClassThatCanBeEdited = lClass
            m_lngLastTypeThatCanBeEdited = lType
        End If
        Return m_lngLastCanBeEditedResult
    End Function

    ' Can items of this class and type be created? The last answer is kept until another class or type is asked.
    Friend Function CanBeNewedInDiagram(ByVal lClass As Long, ByVal lType As Long) As Boolean
        If lClass <> m_lngLastClassThatCanBeNewed Or lType <> m_lngLastTypeThatCanBeNewed Then
            Dim objSAImf As SA2001.ISAImf = SAApp.Lexus_Interface("isaimf")
            m_lngLastCanBeNewedResult = objSAImf.SACanBeNewed(lClass, lType) <> IMFERR_DEFNOACCESS
            m_lngLastClassThatCanBeNewed = lClass
            m_lngLastTypeThatCanBeNewed = lType
        End If
        Return m_lngLastCanBeNewedResult
    End Function

    Partial Private Class SAObject
        ' Opens the definition; a locked one holds an edit session until ReleaseObject.
        Public Sub New(ByVal ddId As Integer, ByVal bLock As Boolean, ByVal SA As Lexus, ByVal enumCalledFrom As InvocationCall)
            SAApp = SA
            m_ddid = ddId
            objSAEntity = SAApp.Lexus_Encyclopedia.GetDefinitionById(ddId)
            If bLock Then
                Dim params As String = ""
                SAApp.Lexus_GetSAEditSession(ddId, False, params, 1000, m_SAEditHandle)
            End If
        End Sub
    End Class

    Partial Private Class SADiagramObject
        ' Opens the diagram with an edit session, which ReleaseSAEditHandle gives back.
        Public Sub New(ByVal ddId As Integer, ByVal SA As Lexus, ByVal enumCalledFrom As InvocationCall)
            SAApp = SA
            m_ddid = ddId
            objSAEntity = SAApp.Lexus_Encyclopedia.GetDiagramById(ddId)
            SASymbolColl = New Collection
            SASymEditHandleColl = New Collection
            Dim params As String = ""
            SAApp.Lexus_GetSAEditSession(ddId, False, params, 1000, m_SAEditHandle)
        End Sub
    End Class

    Partial Private Class SAEncyObject

        Public Function GetAllDiagramXML() As String
            Return GetFilteredDiagramXML(STR_WILDCARD, 0)
        End Function

        Public Function GetFilteredDiagramXML(ByVal strWildCardName As String, ByVal minorType As Integer) As String
            Return GenerateXMLForDiagram(SAApp.Lexus_Encyclopedia.GetFilteredObjects(CLASS_DIAGRAM, strWildCardName, minorType))
        End Function

        Public Function GetFilteredDefinitionXML(ByVal strKeyedName As String, ByVal minorType As Integer) As String
            Return GenerateXMLForDefinition(SAApp.Lexus_Encyclopedia.GetFilteredObjects(CLASS_DEFINITION, strKeyedName, minorType))
        End Function

        ' The ddid of the definition of that name and type, 0 when there is none
        Public Function FindDefinition(ByVal strKeyedName As String, ByVal minorType As Integer) As Integer
            Dim definitions As SA2001.SAObjects = SAApp.Lexus_Encyclopedia.GetFilteredObjects(CLASS_DEFINITION, strKeyedName, minorType)
            Dim ddId As Integer = 0
            For Each objDefinition As Definition In definitions
                If ddId = 0 Then
                    ddId = objDefinition.ddId
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(objDefinition)
            Next
            System.Runtime.InteropServices.Marshal.ReleaseComObject(definitions)
            Return ddId
        End Function

        Public Function CheckDefinitionAlreadyExists(ByVal strDefinitionName As String, ByVal definitionType As Integer) As Boolean
            Return FindDefinition(strDefinitionName, definitionType) <> 0
        End Function

        Public Function CheckDiagramAlreadyExists(ByVal strDiagramName As String, ByVal diagramType As Integer) As Boolean
            Dim diagrams As SA2001.SAObjects = SAApp.Lexus_Encyclopedia.GetFilteredObjects(CLASS_DIAGRAM, strDiagramName, diagramType)
            Dim bExists As Boolean = diagrams.Count > 0
            System.Runtime.InteropServices.Marshal.ReleaseComObject(diagrams)
            Return bExists
        End Function

        ' The diagram types that may be created, as <DiagramTypes><DiagramType TypeName="" TypeNumber=""/></DiagramTypes>
        Public Function DiagramsThatCanBeNewed() As String
            Dim xmlDocument As New XmlDocument
            Dim typesElement As XmlElement = xmlDocument.AppendChild(xmlDocument.CreateElement("DiagramTypes"))
            For Each diagramMetaItem As MetaItem In SAApp.Lexus_Encyclopedia.GetMetaItems(CLASS_DIAGRAM, 0)
                If application.CanBeNewedInDiagram(CLASS_DIAGRAM, diagramMetaItem.TypeNumber) Then
                    Dim typeElement As XmlElement = typesElement.AppendChild(xmlDocument.CreateElement("DiagramType"))
                    typeElement.SetAttribute("TypeName", diagramMetaItem.TypeName)
                    typeElement.SetAttribute("TypeNumber", diagramMetaItem.TypeNumber.ToString())
                End If
            Next
            Return xmlDocument.OuterXml
        End Function

        Public Function GetDefinitionTypeForSymbol(ByVal symbolType As Integer) As Integer
            Return SAApp.Lexus_Encyclopedia.GetMetaItem(CLASS_SYMBOL, symbolType).DefinitionType
        End Function

        ' The name of the property whose choices carry the symbol type's images, "" when none does
        Public Function GetDisplayMetaProperty(ByVal symbolType As Integer) As String
            Dim displayMetaProperty As MetaProperty = GetDisplayMetaProperty(SAApp.Lexus_Encyclopedia.GetMetaItem(CLASS_SYMBOL, symbolType))
            If displayMetaProperty Is Nothing Then
                Return String.Empty
            End If
            Return displayMetaProperty.name
        End Function

        ' One MetaItem element for each symbol type of the diagram type that is on the canvas
        Private Sub UpdateDisplayedMetaItemXML(ByVal metaItemsElement As XmlElement, ByVal diagramMinorType As Integer, ByVal temporaryFolder As String, ByVal symbolTypesOnCanvas As ArrayList, ByVal neededProperties As ArrayList)
            For Each symbolMetaItem As MetaItem In SAApp.Lexus_Encyclopedia.GetMetaItems(CLASS_SYMBOL, diagramMinorType)
                If symbolTypesOnCanvas.Contains(symbolMetaItem.TypeNumber) Then
                    Dim metaItemElement As XmlElement = metaItemsElement.AppendChild(metaItemsElement.OwnerDocument.CreateElement("MetaItem"))
                    AppendAttributesToSymbolMeta(metaItemElement, symbolMetaItem, diagramMinorType)
                    UpdateXMLWithImageList(metaItemElement, symbolMetaItem, temporaryFolder, neededProperties)
                End If
            Next
        End Sub

        ' One MetaItem element for each symbol type of the diagram type that is not on the canvas
        Private Sub UpdateNonDisplayedMetaItemXML(ByVal metaItemsElement As XmlElement, ByVal diagramMinorType As Integer, ByVal temporaryFolder As String, ByVal symbolTypesOnCanvas As ArrayList, ByVal neededProperties As ArrayList)
            For Each symbolMetaItem As MetaItem In SAApp.Lexus_Encyclopedia.GetMetaItems(CLASS_SYMBOL, diagramMinorType)
                If Not symbolTypesOnCanvas.Contains(symbolMetaItem.TypeNumber) Then
                    Dim metaItemElement As XmlElement = metaItemsElement.AppendChild(metaItemsElement.OwnerDocument.CreateElement("MetaItem"))
                    AppendAttributesToSymbolMeta(metaItemElement, symbolMetaItem, diagramMinorType)
                    UpdateMetaItemWithImage(metaItemElement, symbolMetaItem, temporaryFolder)
                End If
            Next
        End Sub
    End Class

End Class
