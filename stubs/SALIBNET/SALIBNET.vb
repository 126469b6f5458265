' Stand-in for SALIBNET, the modelling program's LibNet report runner (part of the host program; not the
' real library): runs a report on an encyclopedia through SA2001 and writes the result into the temporary folder.
Namespace SALIBNET

    Public Class SAReportRunner
        Public Property encyc_str_access As String
        Public Property server_str_access As String
        Public Property reportname_access As String
        Public Property reportfile_access As String
        Public Property rptText_access As String
        Public Property swgstr_access As String
        Public Property tempfolder_access As String
        Public Property user_access As String
        Public Property xslfile_access As String
        Public Property LogFolder_access As String
        Public Property fileCache_access As String
        Public Property Debug_access As Boolean
        Public Property StrConn_access As String
        Public Property wsID_access As Long

        ' Runs rptText_access with the defines of swgstr_access, or else the report reportname_access of reportfile_access
        ' for the item that swgstr_access names (SWGDDID|n), on the encyclopedia encyc_str_access (in workspace wsID_access
        ' when set). The result, XML or HTML through xslfile_access when that stylesheet exists, goes into tempfolder_access
        ' and resultFile gives its path; on failure the answer is False and errorText says why.
        Public Function RunReport(ByRef resultFile As String, ByRef errorText As String, ByVal metadata As Hashtable) As Boolean
            Try
                Dim program As New SA2001.Lexus()
                Dim connection As String = StrConn_access & ";Initial Catalog=" & encyc_str_access
                If wsID_access > 0 Then
                    program.Lexus_OpenEncyclopediaUsingConnectionStringAndWorkspace(connection, CInt(wsID_access))
                Else
                    program.Lexus_OpenEncyclopediaString(connection)
                End If
                Dim baseName As String = Path.Combine(tempfolder_access.Replace("\"c, Path.DirectorySeparatorChar), "libnet" & Guid.NewGuid().ToString("N"))
                Dim html As Boolean = Not String.IsNullOrEmpty(xslfile_access) AndAlso File.Exists(xslfile_access.Replace("\"c, Path.DirectorySeparatorChar))
                If Not String.IsNullOrEmpty(rptText_access) Then
                    Dim data As String = Nothing
                    program.Lexus_Encyclopedia.ExecuteReportStringEx(data, rptText_access, swgstr_access, xslfile_access)
                    File.WriteAllText(baseName & If(html, ".htm", ".xml"), data)
                Else
                    program.Lexus_Encyclopedia.ExecuteReport(baseName & ".htm", reportname_access, True, reportfile_access, swgstr_access, xslfile_access)
                End If
                resultFile = baseName & If(html, ".htm", ".xml")
                Return True
            Catch exc As Exception
                errorText = exc.Message
                Return False
            End Try
        End Function
    End Class

End Namespace
