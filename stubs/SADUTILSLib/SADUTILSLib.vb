' Stand-in for the SADUTILSLib utilities library: reads a setting from an INI file. Not the real library.
Namespace SADUTILSLib

    Public Class Utils

        ' The key's value in the INI file's section (names without case); sDefault when the file,
        ' section or key is missing. A bare file name is looked up in the application's base folder.
        Public Function get_ReadSetting(ByVal sIniFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
            Dim sPath As String = sIniFile.Replace("\"c, Path.DirectorySeparatorChar)
            If Path.GetFileName(sPath) = sPath Then
                sPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sPath)
            End If
            If Not File.Exists(sPath) Then
                Return sDefault
            End If

            Dim bInSection As Boolean = False
            For Each sLine As String In File.ReadAllLines(sPath)
                sLine = sLine.Trim()
                If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                    bInSection = String.Equals(sLine.Substring(1, sLine.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
                ElseIf bInSection AndAlso sLine.Contains("=") AndAlso Not sLine.StartsWith(";") Then
                    Dim iEq As Integer = sLine.IndexOf("="c)
                    If String.Equals(sLine.Substring(0, iEq).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                        Return sLine.Substring(iEq + 1).Trim()
                    End If
                End If
            Next
            Return sDefault
        End Function

    End Class

End Namespace
