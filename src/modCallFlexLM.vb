' Wraps licensing calls to a native library behind a small set of tl_ routines. Each public
' routine seeds the random generator, resets the last error text where it does so, and hands off
' to a private Do_ routine. That routine builds a 1024-character random string, writes a
' "Func=...;ParmN=...;" request into it at a fixed offset and passes it to the library entry
' point. For checkout and checkin, the returned string is then parsed for "RetCode=",
' "ExpiredOn=", "ExpireDays=" and an "xyz"-prefixed message. Module fields hold the last request,
' the last reply and the error text that tl_GetErrorString reports.
Option Strict Off
Option Explicit On
Module modCallFlexLM
	
	'Given the name of a feature and the feature's
	'version, check out a license and return an error code
	'as long as the requested feature is supported.
	
	Private strParms As String
	Private strBlob As String
	''' <summary>
	''' Holds text until a later checkout or checkin fails or a routine resets it. tl_ExitLicense
	''' and tl_SetNoLicenseWizard leave it unchanged.
	''' </summary>
	Private strLastErrorString As String
	
	Private sCallFlexLM As String
	
	Public Const TL_OK As Integer = 0
	
	Public Const TL_NO_DUPLICATE As Integer = 0
	Public Const TL_UHD_DUPLICATE As Integer = 1
	Public Const TL_V_DUPLICATE As Integer = 2
	Public Const TL_UHDV_DUPLICATE As Integer = 3
	Public Const TL_UH_DUPLICATE As Integer = 4
	Public Const TL_SIZEFEATUREVECTOR As Integer = 125
	
    Private Declare Function MyEntryPoint Lib "SAKeca.dll" Alias "_MyEntryPoint@4" (ByVal szEncryptedBlob As String) As Long

    ''' <summary>
    ''' Randomize reseeds Rnd from the system timer, so each request is padded with fresh filler.
    ''' Nothing here enforces calling this before checkout.
    ''' </summary>
    Public Sub tl_InitLicense()
        Randomize()
        strLastErrorString = "The last api call did not generate an error string"
        Do_tl_InitLicense()
    End Sub

    Public Sub tl_ExitLicense()
        Randomize()
        Do_tl_ExitLicense()
    End Sub

    Public Sub tl_SetNoLicenseWizard()
        Randomize()
        Do_tl_SetNoLicenseWizard()
    End Sub

    ''' <summary>
    ''' Returns True on success and sets intExpireDays by reference. On failure it returns False,
    ''' leaves intExpireDays untouched and stores a message for tl_GetErrorString.
    ''' </summary>
    Public Function tl_CheckoutName(ByVal strFeatureName As String, ByVal strFeatureVersion As String, ByVal strKey As String, ByVal intDuplicateGroup As Integer, ByRef intExpireDays As Integer) As Boolean
        Randomize()
        strLastErrorString = "The last api call did not generate an error string"
        tl_CheckoutName = Do_tl_CheckoutName(strFeatureName, strFeatureVersion, strKey, intDuplicateGroup, intExpireDays)
    End Function

    Public Function tl_CheckinName(ByVal strFeatureName As String, ByVal strKey As String) As Boolean
        Randomize()
        strLastErrorString = "The last api call did not generate an error string"
        tl_CheckinName = Do_tl_CheckinName(strFeatureName, strKey)
    End Function

    Public Function tl_GetErrorString() As String
        tl_GetErrorString = strLastErrorString
    End Function

    Private Sub Do_tl_InitLicense()

        strBlob = RandomizeTheBlob()
        strParms = ""
        strParms = strParms & "Func=tl_InitLicense;"
        strParms = strParms & "Parm1=;"
        ' The Mid statement overwrites characters in place without growing the string, so the
        ' request sits inside random filler from position 10 on.
        Mid(strBlob, 10, Len(strParms)) = strParms
        strBlob = CallTheInterfaceDLL(strBlob)
    End Sub

    Private Sub Do_tl_ExitLicense()

        strBlob = RandomizeTheBlob()
        strParms = ""
        strParms = strParms & "Func=tl_ExitLicense;"
        Mid(strBlob, 10, Len(strParms)) = strParms
        strBlob = CallTheInterfaceDLL(strBlob)
    End Sub

    Private Sub Do_tl_SetNoLicenseWizard()

        strBlob = RandomizeTheBlob()
        strParms = ""
        strParms = strParms & "Func=tl_SetNoLicenseWizard;"
        Mid(strBlob, 10, Len(strParms)) = strParms
        strBlob = CallTheInterfaceDLL(strBlob)
    End Sub

    Private Function Do_tl_CheckoutName(ByVal strFeatureName As String, ByVal strFeatureVersion As String, ByVal strKey As String, ByVal intDuplicateGroup As Integer, ByRef intExpireDays As Integer) As Boolean
        Dim strExpiredOn As String

        strBlob = RandomizeTheBlob()
        strParms = ""
        strParms = strParms & "Func=tl_CheckoutName;"
        strParms = strParms & "Parm1=" & strFeatureName & ";"
        strParms = strParms & "Parm2=" & strFeatureVersion & ";"
        strParms = strParms & "Parm3=" & strKey & ";"
        strParms = strParms & "Parm4=" & CStr(intDuplicateGroup) & ";"
        ' Here the request starts at position 20. A request longer than the 1005 characters left
        ' after that point is cut off by Mid.
        Mid(strBlob, 20, Len(strParms)) = strParms
        strBlob = CallTheInterfaceDLL(strBlob)

        If ReturnCodeFromTheDLL(strBlob) <> 0 Then
            strExpiredOn = ""
            ' A reply carrying "ExpiredOn=" is reported as an expiry message in place of the
            ' generic error-code text.
            If TestForAlreadyExpired(strBlob, strExpiredOn) Then
                strLastErrorString = strExpiredOn
            Else
                strLastErrorString = ExtractErrorMsg(strBlob)
            End If
            Do_tl_CheckoutName = False
        Else
            ' Only reached when the return code is 0. A reply without an ExpireDays field yields
            ' 99 days.
            intExpireDays = ExtractExpireDays(strBlob)
            Do_tl_CheckoutName = True
        End If

    End Function

    Private Function Do_tl_CheckinName(ByVal strFeatureName As String, ByVal strKey As String) As Boolean

        strBlob = RandomizeTheBlob()
        strParms = ""
        strParms = strParms & "Func=tl_CheckinName;"
        strParms = strParms & "Parm1=" & strFeatureName & ";"
        strParms = strParms & "Parm2=" & strKey & ";"
        Mid(strBlob, 20, Len(strParms)) = strParms
        strBlob = CallTheInterfaceDLL(strBlob)

        If ReturnCodeFromTheDLL(strBlob) <> 0 Then
            strLastErrorString = ExtractErrorMsg(strBlob)
            Do_tl_CheckinName = False
        Else
            Do_tl_CheckinName = True
        End If

    End Function

    Private Function RandomizeTheBlob() As String
        Dim strTestBlob As String
        Dim lngCtr As Integer
        Dim strChar As String

        ' Each of the 1024 positions gets a character from 1 to 128, redrawn until it lies between
        ' space and "z" (codes 32 to 122). No control characters end up in the filler.
        strTestBlob = Space(1024)
        For lngCtr = 1 To 1024
            strChar = Chr(Int(128 * Rnd()) + 1)
            Do While strChar < " " Or strChar > "z"
                strChar = Chr(Int(128 * Rnd()) + 1)
            Loop
            Mid(strTestBlob, lngCtr, 1) = strChar
        Next lngCtr
        RandomizeTheBlob = strTestBlob

    End Function

    Private Function CallTheInterfaceDLL(ByVal strBlob As String) As String

        MyEntryPoint(strBlob)
        ' The same string variable handed to the entry point is returned, and the Extract
        ' functions below read their fields from it.
        CallTheInterfaceDLL = strBlob

    End Function

    Private Function ReturnCodeFromTheDLL(ByVal strBlob As String) As Integer
        Dim lngStart, lngEnd As Integer
        Dim strTemp As String

        ' Reads the digits between "RetCode=" and the next ";". For example, "RetCode=5;" gives 5.
        ' A missing marker or terminator gives -99, which callers treat as nonzero.
        lngStart = InStr(strBlob, "RetCode=")
        If lngStart <> 0 Then
            lngStart = lngStart + Len("RetCode=")
            lngEnd = InStr(lngStart, strBlob, ";")
        End If
        If lngStart = 0 Or lngEnd = 0 Then
            ReturnCodeFromTheDLL = -99
        Else
            strTemp = Mid(strBlob, lngStart, lngEnd - lngStart)
            ReturnCodeFromTheDLL = CInt(Val(strTemp))
        End If

    End Function

    Private Function TestForAlreadyExpired(ByVal strBlob As String, ByRef strExpiredOnMsg As String) As Boolean
        Dim lngStart, lngEnd As Integer
        Dim strTemp As String

        ' The ";" search starts at the marker itself, which is safe because "ExpiredOn=" contains
        ' no semicolon.
        lngStart = InStr(strBlob, "ExpiredOn=")
        If lngStart <> 0 Then
            lngEnd = InStr(lngStart, strBlob, ";")
        End If
        If lngStart = 0 Or lngEnd = 0 Then
            TestForAlreadyExpired = False
        Else
            lngStart = lngStart + Len("ExpiredOn=")
            strTemp = Mid(strBlob, lngStart, lngEnd - lngStart)
            strTemp = ConvertMonthToUpperCase(strTemp)

            sCallFlexLM = "The evaluation period expired on" & strTemp
            strExpiredOnMsg = sCallFlexLM

            TestForAlreadyExpired = True
        End If
    End Function

    Private Function ConvertMonthToUpperCase(ByVal strExpiredOn As String) As String
        Dim lngStart, lngEnd As Integer
        Dim strTemp As String

        '        21-AUG-2007

        ConvertMonthToUpperCase = strExpiredOn

        ' Only the text between the first two hyphens is changed. For example, "21-aug-2007"
        ' becomes "21-Aug-2007". Any other spelling, or a value without two hyphens, is returned
        ' unchanged.
        lngStart = InStr(strExpiredOn, "-")
        lngEnd = InStr(lngStart + 1, strExpiredOn, "-")
        If lngStart = 0 Or lngEnd = 0 Then
            Exit Function
        End If

        strTemp = Mid(strExpiredOn, lngStart + 1, lngEnd - lngStart - 1)

        If strTemp = "jan" Then
            strTemp = "Jan"
        End If
        If strTemp = "feb" Then
            strTemp = "Feb"
        End If
        If strTemp = "mar" Then
            strTemp = "Mar"
        End If
        If strTemp = "apr" Then
            strTemp = "Apr"
        End If
        If strTemp = "may" Then
            strTemp = "May"
        End If
        If strTemp = "jun" Then
            strTemp = "Jun"
        End If
        If strTemp = "jul" Then
            strTemp = "Jul"
        End If
        If strTemp = "aug" Then
            strTemp = "Aug"
        End If
        If strTemp = "sep" Then
            strTemp = "Sep"
        End If
        If strTemp = "oct" Then
            strTemp = "Oct"
        End If
        If strTemp = "nov" Then
            strTemp = "Nov"
        End If
        If strTemp = "dec" Then
            strTemp = "Dec"
        End If

        ' The replacement always has the same length as the span it overwrites, so the string
        ' keeps its length.
        Mid(strExpiredOn, lngStart + 1, lngEnd - lngStart - 1) = strTemp
        ConvertMonthToUpperCase = strExpiredOn

    End Function

    Private Function ExtractErrorMsg(ByVal strBlob As String) As String

        Dim strTemp As String
        Dim lngReturnCode As Integer

        strTemp = GetReturnDataString(strBlob)
        If Right(strTemp, 1) = ";" Then
            strTemp = Left(strTemp, Len(strTemp) - 1)
        End If
        lngReturnCode = ReturnCodeFromTheDLL(strBlob)
        ' A -99 code means no return code was found. It is reported as a busy server, not as a
        ' numbered error.
        If lngReturnCode = -99 Then
            ExtractErrorMsg = "The license server is temporarily busy please retry"
        Else
            sCallFlexLM = "The license server returned error code " & CStr(lngReturnCode) & " " & strTemp
            ExtractErrorMsg = sCallFlexLM
        End If

    End Function

    Private Function ExtractExpireDays(ByVal strBlob As String) As Integer
        Dim lngStart, lngEnd As Integer
        Dim lngExpireDays As Long

        lngStart = InStr(strBlob, "ExpireDays=")
        If lngStart <> 0 Then
            lngEnd = InStr(lngStart, strBlob, ";")
        End If
        If lngStart = 0 Or lngEnd = 0 Then
            ' If the field is missing, 99 days are reported.
            ExtractExpireDays = 99
        Else
            lngStart = lngStart + Len("ExpireDays=")
            lngExpireDays = Val(Mid(strBlob, lngStart, lngEnd - lngStart))

            ' Values outside 0 to 9999 are clamped to 9999, so "ExpireDays=-5;" gives 9999 while
            ' "ExpireDays=30;" gives 30.
            If lngExpireDays < 0 Or lngExpireDays > 9999 Then
                lngExpireDays = 9999
            End If

            ExtractExpireDays = CInt(lngExpireDays)
        End If

    End Function

    Private Function GetReturnDataString(ByVal strBlob As String) As String
        Dim lngStart, lngEnd As Integer
        Dim lngMessageLen As Integer
        Dim strTemp As String

        ' By default the message follows the first "xyz". When "xyzRetCode" is present, the search
        ' restarts 7 characters after it, so that marker is skipped and the next "xyz" is used.
        lngStart = InStr(strBlob, "xyz")
        lngEnd = InStr(strBlob, "xyzRetCode")
        If lngEnd <> 0 Then
            lngStart = InStr(lngEnd + 7, strBlob, "xyz")
        End If
        If lngStart = 0 Then
            GetReturnDataString = "<unknown error>"
        Else
            ' The three characters after "xyz" give the message length, and the message starts
            ' right after them. For example, "xyz012Bad feature;" reads 12 characters, "Bad
            ' feature;", which becomes "Bad feature" once the trailing ";" is dropped.
            lngMessageLen = Val(Mid(strBlob, lngStart + 3, 3))
            strTemp = Mid(strBlob, lngStart + 6, lngMessageLen)
            If Right(strTemp, 1) = ";" Then
                strTemp = Left(strTemp, Len(strTemp) - 1)
            End If
            GetReturnDataString = strTemp
        End If

    End Function

End Module
