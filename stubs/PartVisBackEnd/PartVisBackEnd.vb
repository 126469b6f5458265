' Stand-in for the PartVisBackEnd visualisation back end: draws the populated objects as a plain SVG. Not the real library.
Namespace PartVisBackEnd

    Public Class clsPartVis

        ' Srvr_Err values.
        Public Const ERR_NONE As Integer = 0
        Public Const ERR_NO_SAVE_TARGET As Integer = 1
        Public Const ERR_SAVE_FAILED As Integer = 2

        ' Separates the names in sDNames and the opacities in sDOpacity.
        Public Const SEPARATOR As String = ";"

        Private Const ROW_HEIGHT As Integer = 40

        Private ReadOnly m_ency As SA2001.Encyclopedia
        Private ReadOnly m_imf As SA2001.ISAImf
        Private m_colObjs As New Collection
        Private m_iCmpFlag As Integer
        Private m_iErr As Integer
        Private m_sSVG As String = ""

        Public Property InterSave As Boolean
        Public Property XTTmpPath As String = ""
        Public Property XTSavePath As String = ""
        Public Property XTSessionID As String = ""
        Public Property SaveFileName As String = ""
        Public Property TimeEnabled As String = ""
        Public Property TmpPropName As String = ""

        Public Sub New(ByVal ency As SA2001.Encyclopedia, ByVal imf As SA2001.ISAImf)
            m_ency = ency
            m_imf = imf
        End Sub

        ' The last error, ERR_NONE when none.
        Public Function Srvr_Err() As Integer
            Return m_iErr
        End Function

        ' The compare flag is only kept.
        Public Sub SetCmpFlag(ByVal iFl As Integer)
            m_iCmpFlag = iFl
        End Sub

        ' Replaces the objects to draw; each is read late-bound for DDID and ObjName.
        Public Sub PopulateClctns(ByVal colObjs As Collection)
            m_colObjs = New Collection
            For Each obj As Object In colObjs
                m_colObjs.Add(obj)
            Next
        End Sub

        ' Draws the populated objects, one row each, and returns their names and opacities joined by
        ' SEPARATOR. Saves the SVG to XTSavePath/SaveFileName when InterSave is set. Returns Srvr_Err.
        Public Function Visualize(ByRef sDNames As String, ByRef sDOpacity As String, ByRef sTimeProp As String, ByRef sTmeEnbled As String) As Integer
            Dim names As New List(Of String)
            Dim opacities As New List(Of String)
            Dim svg As New System.Text.StringBuilder
            Dim y As Integer = 10

            m_iErr = ERR_NONE
            svg.AppendFormat("<svg xmlns=""http://www.w3.org/2000/svg"" width=""300"" height=""{0}"">", m_colObjs.Count * ROW_HEIGHT + 10)
            For Each obj As Object In m_colObjs
                Dim sName As String = CStr(obj.ObjName)
                svg.AppendFormat("<g id=""DDID{0}"" opacity=""1""><rect x=""10"" y=""{1}"" width=""280"" height=""30"" fill=""white"" stroke=""black""/><text x=""20"" y=""{2}"">{3}</text></g>", obj.DDID, y, y + 20, System.Security.SecurityElement.Escape(sName))
                names.Add(sName)
                opacities.Add("1")
                y += ROW_HEIGHT
            Next
            svg.Append("</svg>")
            m_sSVG = svg.ToString()

            sDNames = String.Join(SEPARATOR, names)
            sDOpacity = String.Join(SEPARATOR, opacities)
            sTimeProp = TmpPropName
            sTmeEnbled = TimeEnabled

            If InterSave Then
                If String.IsNullOrEmpty(XTSavePath) OrElse String.IsNullOrEmpty(SaveFileName) Then
                    m_iErr = ERR_NO_SAVE_TARGET
                Else
                    Try
                        File.WriteAllText(Path.Combine(XTSavePath, SaveFileName).Replace("\"c, Path.DirectorySeparatorChar), m_sSVG)
                    Catch ex As IOException
                        m_iErr = ERR_SAVE_FAILED
                    End Try
                End If
            End If
            Return m_iErr
        End Function

        ' The SVG of the last Visualize.
        Public Function GetSVGContent() As String
            Return m_sSVG
        End Function

    End Class

End Namespace
