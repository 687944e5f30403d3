''' <summary>
''' Reads and writes the current user's regional settings in the registry under
''' HKEY_CURRENT_USER\Control Panel, and switches the Windows language. The date and time getters
''' read International values through GetLanguageRegister and fall back to the defaults they pass.
''' The setters write string values through the setLanguageRegister overloads. ChangeWinLang maps a
''' two-letter code to a culture name and a locale code, installs that keyboard through PowerShell
''' when it is missing, makes it the current input language, and then stores the locale through
''' SetEnvLocale.
''' </summary>
Module EnvironmentChange

#Region "Registry access functions"
    'WARNING: Does not implemented all keys on Win7

#Region "Global Language Register funciton"
    ''' <summary>
    ''' Writes var under the International key; val is a String, so numeric settings are stored as
    ''' text such as "1".
    ''' </summary>
    Private Sub setLanguageRegister(ByVal var As String, ByVal val As String)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", var, val)
    End Sub
    Private Sub setLanguageRegister(ByVal keyName As String,
                         ByVal var As String,
                         ByVal val As String)
        ' Same as above but under any subkey of Control Panel; for example, keyName "Desktop"
        ' targets HKEY_CURRENT_USER\Control Panel\Desktop.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\" & keyName, var, val)
    End Sub
    Private Function GetLanguageRegister(ByVal var As String,
                         ByVal val As String) As Object
        ' Registry.GetValue returns val when the value name is absent, but Nothing when the
        ' International key itself does not exist.
        Return Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\International", var, val)
    End Function



#End Region

    Public Enum EnvDays As Integer
        mon = 0
        tue = 1
        wed = 2
        thu = 3
        fri = 4
        sat = 5
        sun = 6
    End Enum

    Public Function GetEnvFirstDayOfWeek() As EnvDays
        ' The registry text goes through CInt, so a stored "6" returns sun; a missing value gives
        ' the default 0, which is mon.
        Return CInt(GetLanguageRegister("iFirstDayOfWeek", 0))
    End Function

    Public Function GetEnvDateFormat() As String
        Return GetLanguageRegister("sShortDate", "dd/MM/yyyy")
    End Function

    Public Function GetEnvSeparatorDate() As String
        Return GetLanguageRegister("sDate", "/")
    End Function

    Public Sub SetEnvDate(ByVal firstDayOfWeek As EnvDays, ByVal sepChar As String, ByVal format As String)
        ' The enum converts to its number as text, so sun is written as "6".
        setLanguageRegister("iFirstDayOfWeek", firstDayOfWeek)
        setLanguageRegister("sDate", sepChar)
        setLanguageRegister("sShortDate", format)
    End Sub

    Public Function GetEnv24HTime() As Boolean
        ' A missing value yields the default "1", so the clock counts as 24-hour unless iTime
        ' holds another value such as "0".
        Return GetLanguageRegister("iTime", "1") = "1"
    End Function

    Public Function getEnvHourFormat() As String
        Return GetLanguageRegister("sTimeFormat", "HH:mm:ss")
    End Function

    Public Function GetEnvSeparatorTime() As String
        Return GetLanguageRegister("sTime", ":")
    End Function


    Public Enum EnvAMPM As Integer
        Before = 1
        After = 0
    End Enum

    Public Function GetEnvLocaleName() As String
        Return GetLanguageRegister("LocaleName", "en-US")
    End Function

    Public Sub SetEnvTime(ByVal t24H As Boolean,
                          ByVal sepChar As String,
                          ByVal format As String,
                          ByVal place As EnvAMPM,
                          ByVal always2digithour As Boolean)
        setLanguageRegister("iTime", BooleanToInt(t24H))
        ' The AM and PM designators are reset to these fixed strings whatever arguments are
        ' passed.
        setLanguageRegister("s1159", "AM")
        setLanguageRegister("s2359", "PM")
        ' place is written as its number: "1" for Before, "0" for After.
        setLanguageRegister("iTimePrefix", place)
        setLanguageRegister("iTLZero", BooleanToInt(always2digithour))
        setLanguageRegister("sTime", sepChar)
        setLanguageRegister("sTimeFormat", format)
    End Sub

    Public Sub ChangeWinLang(ByVal codeLang As String)
        Dim wln As String = ""
        Dim wlc As String = ""

        ' Codes outside this list leave wln and wlc empty, so the final locale write is skipped.
        Select Case (codeLang)
            Case "en" ' English
                wln = "en-US"
                wlc = "00000409"
            Case "ca" ' Catalan
                wln = "ca-ES"
                wlc = "00000403"
            Case "de" ' German
                wln = "de-DE"
                wlc = "00000407"
            Case "es" ' Spanish
                wln = "es-ES"
                wlc = "00000C0A"
            Case "fr" ' French
                wln = "fr-FR"
                wlc = "0000040C"
            Case "it" ' Italian
                wln = "it-IT"
                wlc = "00000410"
            Case "he" ' Hebrew
                wln = "he-IL"
                wlc = "0000040D"
            Case "pt" ' Portuguese
                wln = "pt-PT"
                wlc = "00000816"
        End Select

        InstallKeyboard(wln)
        ' Hebrew also gets the en-US keyboard installed, in addition to its own.
        If codeLang = "he" Then InstallKeyboard("en-US")

        ' Runs after InstallKeyboard so the culture's input language is already installed when
        ' FromCulture looks it up.
        System.Windows.Forms.InputLanguage.CurrentInputLanguage = System.Windows.Forms.InputLanguage.FromCulture(New System.Globalization.CultureInfo(wln))

        If wln <> "" And wlc <> "" Then SetEnvLocale(wln, wlc)
    End Sub

    Public Sub InstallKeyboard(ByVal wln As String)

        ' PowerShell is launched only when no installed input language matches the culture and the
        ' OS major version is 6 or higher.
        If Not System.Windows.Forms.InputLanguage.InstalledInputLanguages.Contains(System.Windows.Forms.InputLanguage.FromCulture(New System.Globalization.CultureInfo(wln))) And System.Environment.OSVersion.Version.Major >= 6 Then
            ' The script reads the user language list, appends wln and writes the list back, with
            ' -Force so no confirmation is asked.
            Dim PowerCmnd As String = "$OldList = Get-WinUserLanguageList" & vbNewLine & _
                                      "$OldList.Add(""""""" & wln & """"""")" & vbNewLine & _
                                      "Set-WinUserLanguageList -LanguageList $OldList -Force"
            Dim logFile As String = """C:\Windows\System32\WindowsPowerShell\v1.0\powershell.exe"" """ & PowerCmnd & """"
            ' Runs hidden and waits with no timeout, so the caller blocks until PowerShell exits.
            Shell(logFile, vbHide, True, -1)
        End If
    End Sub

    ''' <summary>
    ''' Writes the locale code and name under International, and sets the same name as the preferred
    ''' UI language under Desktop.
    ''' </summary>
    Public Sub SetEnvLocale(ByVal winLangName As String, ByVal winLangCode As String)
        setLanguageRegister("International", "Locale", winLangCode)
        setLanguageRegister("International", "LocaleName", winLangName)
        setLanguageRegister("Desktop", "PreferredUILanguages", winLangName)
    End Sub

    Private Sub DontUsedYet()
        setLanguageRegister("iCalendarType", "1")
        setLanguageRegister("iCountry", "34")
        setLanguageRegister("iCurrDigits", "2")
        setLanguageRegister("iCurrency", "3")
        setLanguageRegister("iDigits", "2")
        setLanguageRegister("iFirstWeekOfYear", "0")
        setLanguageRegister("iLZero", "1")
        setLanguageRegister("iMeasure", "0")
        setLanguageRegister("iNegCurr", "8")
        setLanguageRegister("iNegNumber", "1")
        setLanguageRegister("LocaleName", "ca-ES")
        setLanguageRegister("NumShape", "1")
        setLanguageRegister("sCountry", "España")
        setLanguageRegister("sCurrency", "€")
        setLanguageRegister("sDecimal", ",")
        setLanguageRegister("sGrouping", "3;0")
        setLanguageRegister("sLanguage", "CAT")
        setLanguageRegister("sList", ";")
        setLanguageRegister("sMonDecimalSep", ",")
        setLanguageRegister("sMonGrouping", "3;0")
        setLanguageRegister("sMonThousandSep", ".")
        setLanguageRegister("sNativeDigits", "0123456789")
        setLanguageRegister("sNegativeSign", "-")
        setLanguageRegister("sPositiveSign", "")
        setLanguageRegister("sThousand", ".")
    End Sub

#End Region

End Module
