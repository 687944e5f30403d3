Imports System.Globalization
Imports System.Threading
Imports System.IO
Imports Microsoft.Win32
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Net.NetworkInformation
Imports System.Security.Principal

''' <summary>
''' Shared helpers for a desktop client: they read and rewrite delimited parameter strings, read INI
''' settings and install paths from the machine registry, and register ODBC data sources. They also
''' localize text and images through two module-level resource managers, drive a VNC viewer and
''' service, and offer small conversion, encoding and input-filter routines. The path getters each
''' read one registry value, and callers append file names to the result directly, so the stored
''' paths are expected to end with a separator. GetString, GetImage and GetIcon depend on
''' loadIdiomResources having set the resource managers first. The parameter readers all go through
''' getParameterByPosition, and SetInnerParameter nests semicolon, pipe and comma levels by calling
''' SetParameter.
''' </summary>
Module vbLib
    ''' <summary>
    ''' Per-character offsets for encryptPwd and decryptPwd. Character i uses weightsPwd(i Mod 10),
    ''' so the pattern repeats every ten characters. Changing any entry makes values stored earlier
    ''' decrypt to different text.
    ''' </summary>
    Public weightsPwd() As Integer = {4, 8, 3, 1, 5, 2, 9, 7, 6, 10}
    ''' <summary>
    ''' Offsets for encryptSQLPwd and decryptSQLPwd, indexed by i Mod 14 in the same way. Both
    ''' functions must use the same array for a value to round-trip.
    ''' </summary>
    Public weightsSQLPwd() As Integer = {5, 3, 6, 4, 1, 9, 2, 8, 7, 5, 4, 5, 6, 7}
    Public UseThisIcon As Icon
    Public UseWANConnection As Boolean = False

    '#############################################################
    '##### TO READ DATA FROM INI FILES
    Public Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' ANSI entry point that writes key=value under a section of the named INI file. ConnectToVNC
    ''' uses it to build the viewer's configuration file.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileStringA" (ByVal AppName As String, ByVal KeyName _
    As String, ByVal keydefault As String, ByVal FileName As String) As Long

    Public Declare Function Beep Lib "Kernel32" (ByVal dwFreq As Short, ByVal dwDuration As Short) As Boolean
    ''' <summary>
    ''' Blocks the calling thread. FilteredTextBoxEventHandler uses it to keep its highlight colour
    ''' on screen for a moment.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Public Declare Function WinExec Lib "Kernel32" (ByVal lpCmdLine As String, ByVal nCmdShow As Long) As Long

    '#############################################################
    '##### USED TO GET COMPUTER ID
    Public ComputerID As String = ""

    '##### NETWORK INFORMATION
    Public m_sPublicIP As String = ""
    Public m_iPublicPort As Integer = 0
    Public m_iPublicWebPort As Integer = 0

    ''' <summary>
    ''' Counts occurrences of the delimiter, not fields: "a;b;c" with ";" returns 2, because each
    ''' match moves the search start one character past it. The Short index limits the searched text
    ''' to 32767 characters.
    ''' </summary>
    Public Function getNumberOfParameters(ByVal param As String, ByVal delimiter As String) As Short
        Dim i As Short = 0

        getNumberOfParameters = 0

        Do While param.IndexOf(delimiter, i) <> -1
            i = param.IndexOf(delimiter, i) + 1

            getNumberOfParameters = getNumberOfParameters + 1
        Loop
    End Function

    ''' <summary>
    ''' Walks down up to three nesting levels: the semicolon field first, then the pipe sub-field
    ''' and the comma sub-field when their positions are not -1. A missing level yields "", which is
    ''' then replaced by defaultValue. For "a;b|c,d", positions 2, 2, 2 give "d", while 3, -1, -1
    ''' gives defaultValue.
    ''' </summary>
    Public Function GetInnerParameter(param As String, positionSemicolon As Int32, positionPipe As Int32, positionComa As Int32, defaultValue As String) As String
        param = getParameter(param, positionSemicolon, "")

        If positionPipe <> -1 Then
            param = getParameterPipe(param, positionPipe, "")
        End If

        If positionComa <> -1 Then
            param = getParameterComa(param, positionComa, "")
        End If

        If param = "" Then
            param = defaultValue
        End If

        Return param
    End Function

    ''' <summary>
    ''' Same walk without a default, so a missing field comes back as the empty fallback passed to
    ''' each level.
    ''' </summary>
    Public Function GetInnerParameter(ByVal param As String, ByVal positionSemicolon As Int32, Optional ByVal positionPipe As Int32 = -1, Optional ByVal positionComa As Int32 = -1) As String
        param = getParameter(param, positionSemicolon, "")

        If positionPipe <> -1 Then
            param = getParameterPipe(param, positionPipe, "")
        End If

        If positionComa <> -1 Then
            param = getParameterComa(param, positionComa, "")
        End If

        Return param
    End Function

    ''' <summary>
    ''' Rebuilds the nested fields from the inside out. The comma sub-field is replaced inside its
    ''' pipe sub-field, that result replaces the pipe sub-field inside the semicolon field, and that
    ''' replaces the semicolon field of param. Example: "a;b|c,d;e" with "X" and positions 2, 2, 2
    ''' gives "a;b|c,X;e". A comma position is applied only when a pipe position is also given.
    ''' </summary>
    Public Function SetInnerParameter(param As String, insertParam As String, positionSemicolon As Int32, Optional positionPipe As Int32 = -1, Optional positionComa As Int32 = -1) As String
        If positionPipe <> -1 Then
            Dim paramSemicolon = getParameter(param, positionSemicolon)

            If positionComa <> -1 Then
                Dim paramComa = getParameterPipe(paramSemicolon, positionPipe)
                insertParam = SetParameter(paramComa, insertParam, positionComa, ",")
            End If

            insertParam = SetParameter(paramSemicolon, insertParam, positionPipe, "|")
        End If

        Return SetParameter(param, insertParam, positionSemicolon, ";")
    End Function

    ''' <summary>
    ''' Replaces the 1-based field at position, padding with empty fields when param has fewer.
    ''' "a;b;c" with "X", 2 and ";" gives "a;X;c", and "a;b" with "X" at position 5 gives "a;b;;;X".
    ''' A Nothing param is treated as "".
    ''' </summary>
    Public Function SetParameter(param As String, insertParam As String, position As Int32, delimiter As String) As String

        Dim posEndPrevDelimiter = 0
        Dim posDelimiter = 0
        Dim curDelimiter = 0
        Dim actualPosition = 0

        If (param = Nothing) Then
            param = ""
        End If

        ' Position 1 replaces everything before the first delimiter, or the whole string when
        ' there is none, so "a;b" becomes "X;b".
        If position = 1 Then
            If param <> "" Then
                posDelimiter = param.IndexOf(delimiter, 0)

                If posDelimiter <> -1 Then
                    param = insertParam + param.Substring(posDelimiter)
                Else
                    param = insertParam
                End If
            Else
                param = param & insertParam
            End If

            Return param
        Else
            ' Each pass advances one field. posEndPrevDelimiter marks where field curDelimiter
            ' starts, and posDelimiter marks where it ends (-1 for the last field). When the
            ' counter reaches position, the field is spliced and the loop ends.
            Do
                curDelimiter += 1
                posEndPrevDelimiter = actualPosition
                posDelimiter = param.IndexOf(delimiter, actualPosition)
                actualPosition = posDelimiter
                If curDelimiter = position Then
                    If posDelimiter <> -1 Then
                        param = param.Substring(0, posEndPrevDelimiter) + insertParam + param.Substring(posDelimiter)
                    Else
                        param = param.Substring(0, posEndPrevDelimiter) + insertParam
                    End If
                End If
                ' Steps past the delimiter just found. After a -1 this becomes 0, but the loop
                ' condition stops there.
                actualPosition += 1
            Loop While (posDelimiter <> -1) And (curDelimiter <> position)

            ' Fewer fields than requested: position - curDelimiter delimiters are appended before
            ' insertParam, so "a;b" at position 3 becomes "a;b;X".
            If curDelimiter < position Then
                For i As Integer = curDelimiter To position - 1
                    param += delimiter
                Next

                param += insertParam
            End If

            Return param
        End If
    End Function

    ''' <summary>
    ''' Semicolon level of the parameter readers. Although param is ByRef, this call does not change
    ''' it.
    ''' </summary>
    Public Function getParameter(ByRef param As String, ByVal position As Integer, Optional str As String = "") As String
        Return getParameterByPosition(param, position, ";", str)
    End Function

    Public Function getParameterPipe(ByVal param As String, ByVal position As Integer, Optional str As String = "") As String
        Return getParameterByPosition(param, position, "|", str)
    End Function

    Public Function getParameterComa(ByVal param As String, ByVal position As Integer, Optional str As String = "") As String
        Return getParameterByPosition(param, position, ",", str)
    End Function

    Public Function getParameterEqual(ByVal param As String, ByVal position As Integer, Optional str As String = "") As String
        Return getParameterByPosition(param, position, "=", str)
    End Function

    Public Function getParameterQuote(ByVal param As String, ByVal position As Integer, Optional str As String = "") As String
        Return getParameterByPosition(param, position, Chr(34), str)
    End Function

    Public Function getParameterSpace(ByVal param As String, ByVal position As Integer, Optional str As String = "") As String
        Return getParameterByPosition(param, position, " ", str)
    End Function

    Public Function getParameterUnderline(ByVal param As String, ByVal position As Integer, Optional str As String = "") As String
        Return getParameterByPosition(param, position, "_", str)
    End Function

    Public Function getParameterPoint(ByVal param As String, ByVal position As Integer, Optional str As String = "") As String
        Return getParameterByPosition(param, position, ".", str)
    End Function

    ''' <summary>
    ''' Returns the 1-based field of param between delimiter occurrences. "a;b;c" with ";" gives "b"
    ''' at position 2 and "c" at 3; at 4 it gives str, the fallback. A position of 0 or less returns
    ''' "". A field holding exactly "?" comes back as "-1". Any exception, such as one from a
    ''' Nothing param, returns "".
    ''' </summary>
    Public Function getParameterByPosition(ByVal param As String, ByVal position As Integer, ByVal delimiter As String, Optional str As String = "") As String
        Try
            Dim res As String = ""
            Dim pos0 As Integer = 0
            Dim pos As Integer = 0
            ' pos0 is the start index of field i. Each pass takes the text up to the next
            ' delimiter; when none remains, it takes the tail only if this is the wanted field.
            For i = 1 To position
                pos = param.IndexOf(delimiter, pos0)

                If pos >= 0 Then
                    res = Mid(param, pos0 + 1, pos - pos0)
                Else
                    If i = position Then
                        res = Mid(param, pos0 + 1)
                    Else
                        res = str
                        ' Pushing i past position ends the For loop at its next step, so the
                        ' fallback is kept.
                        i = position + 1
                    End If
                End If

                pos0 = pos + 1
            Next

            If res = "?" Then
                res = "-1"
            End If

            getParameterByPosition = res
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Counts fields rather than delimiters by searching from one past the previous match: "a;b;c"
    ''' gives 3, "abc" gives 1 and "" gives 0. The first search starts at index 1, so a separator in
    ''' the first character is not counted.
    ''' </summary>
    Public Function countParameters(ByVal param As String, ByVal separator As Char) As Integer
        Dim res As Integer = 0
        Dim ini = 1
        Dim pos = 1

        Do While pos > 0 And ini <= param.Length
            pos = param.IndexOf(separator, ini)
            ini = pos + 2
            res += 1
        Loop

        Return res
    End Function

    ''' <summary>
    ''' Rewrites one key=value line of daview.ini in the CRA view folder and saves the file in the
    ''' given encoding. The key must be present and its line must end with CR LF. The old line text
    ''' is swapped with Replace, so every identical line in the file changes.
    ''' </summary>
    Public Sub WriteOnIniWithEncoding(section As String, value As String, encoding As System.Text.Encoding)
        Dim text As String = My.Computer.FileSystem.ReadAllText(getCRAViewPath() + "daview.ini")
        Dim startPos As Integer = text.IndexOf(section + "=")
        ' The line length runs from the key's start to the next CR LF. Both are added back so the
        ' replacement keeps the line break.
        Dim length As Integer = text.IndexOf(Chr(13) + Chr(10), startPos) - startPos
        Dim sectionStr As String = text.Substring(startPos, length) + Chr(13) + Chr(10)
        Dim finalStr As String = section + "=" + value + Chr(13) + Chr(10)

        text = text.Replace(sectionStr, finalStr)
        System.IO.File.WriteAllText(getCRAViewPath() + "daview.ini", text, encoding)
    End Sub

    Function getClientPath() As String
        Return getXXXDavPath("DavIniClientPath")
    End Function

    Function getServerPath() As String
        Return getXXXDavPath("DavIniServerPath")
    End Function

    Function getATestPath() As String
        Return getXXXDavPath("DavIniATestPath")
    End Function

    Function getCRAServerPath() As String
        Return getXXXDavPath("DavIniCRAServerPath")
    End Function

    Function getCRACLientPath() As String
        Return getXXXDavPath("DavIniCRAClientPath")
    End Function

    Function getCRAViewPath() As String
        Return getXXXDavPath("DavIniClientCRAPath")
    End Function

    Function getCommonPath() As String
        Return getXXXDavPath("DavIniCommonPath")
    End Function

    Function getSiteManagerPath() As String
        Return getXXXDavPath("DavIniSiteManagerPath")
    End Function

    Function getVToolsPath() As String
        Return getXXXDavPath("DavIniVToolsPath")
    End Function

    Function getTallerelERPPath() As String
        Return getXXXDavPath("DavIniTallerelERPPath")
    End Function

    Function getRecoverPath() As String
        Return getXXXDavPath("DavIniRecoverPath")
    End Function

    Function getUpdatePath() As String
        Return getXXXDavPath("DavIniUpdatePath")
    End Function

    Function getLicenseMgrPath() As String
        Return getXXXDavPath("DavIniCRMPath")
    End Function

    Function getAPPath() As String
        Return getXXXDavPath("DavIniAPPath")
    End Function

    Function getTmpPath() As String
        Return getXXXDavPath("DavIniTmpPath")
    End Function

    ''' <summary>
    ''' The nginx folder sits one level above the API path; for example, an API path ending in
    ''' "API\" becomes "API\..\nginx\".
    ''' </summary>
    Function getNginxPath() As String
        Return getXXXDavPath("DavIniAPIPath") + "..\nginx\"
    End Function

    ''' <summary>
    ''' Reads RootPath and appends the browser subfolder, so RootPath must end with a separator.
    ''' </summary>
    Function getDavBrowserPath() As String
        Return getXXXDavPath("RootPath") + "DavBrowser\"
    End Function

    ''' <summary>
    ''' Shared reader behind every path getter: it opens the vendor key under HKEY_LOCAL_MACHINE and
    ''' returns the named value as text. A missing key or any other error returns "", so callers get
    ''' an empty prefix instead of an exception.
    ''' </summary>
    Private Function getXXXDavPath(DavIniXXXPath As String) As String
        Try
            Dim key As RegistryKey

            key = Registry.LocalMachine.OpenSubKey("Software\Tallerel")
            Dim strPath As String = CStr(key.GetValue(DavIniXXXPath))
            key.Close()

            Return strPath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads ClientID from only the first of three keys that exists: two version-specific keys,
    ''' then their parent. The result is Nothing when no key exists or the value is absent. Once an
    ''' earlier key is found, later keys are not tried even if the value is missing there.
    ''' </summary>
    Function getTeamViewerUserCode() As String
        Dim key As RegistryKey
        Dim TVuserCode As String = Nothing

        key = Registry.LocalMachine.OpenSubKey("Software\TeamViewer\Version5.1")
        If IsNothing(key) Then
            key = Registry.LocalMachine.OpenSubKey("Software\TeamViewer\Version6")
        Else
            TVuserCode = CStr(key.GetValue("ClientID"))
        End If

        If Not IsNothing(TVuserCode) Then
            key.Close()
            Return TVuserCode
        End If

        If IsNothing(key) Then
            key = Registry.LocalMachine.OpenSubKey("Software\TeamViewer")
        Else
            TVuserCode = CStr(key.GetValue("ClientID"))
        End If

        If IsNothing(TVuserCode) And Not IsNothing(key) Then
            TVuserCode = CStr(key.GetValue("ClientID"))
        End If

        key?.Close()

        Return TVuserCode
    End Function

    ''' <summary>
    ''' Reads from HKEY_CURRENT_USER instead of the machine hive used by getXXXDavPath. A missing
    ''' key throws.
    ''' </summary>
    Function getCRAServerPathOLD() As String
        Dim key As RegistryKey

        key = Registry.CurrentUser.OpenSubKey("Software\Tallerel")
        Dim strPath As String = CStr(key.GetValue("DavIniCRAServerPath"))
        key.Close()

        Return strPath
    End Function

    Function getCRAViewPathOLD() As String
        Dim key As RegistryKey

        key = Registry.CurrentUser.OpenSubKey("Software\Tallerel")
        Dim strPath As String = CStr(key.GetValue("DavIniClientCRAPath"))
        key.Close()

        Return strPath
    End Function

    ''' <summary>
    ''' Creates the key if needed, reopens it writable and stores value as a REG_SZ named subKey.
    ''' Only "HKEY_CURRENT_USER" and "HKEY_LOCAL_MACHINE" are accepted; any other name, or a failed
    ''' write, returns False. The key is closed in Finally either way.
    ''' </summary>
    Function addKeyValue(ByVal keyType As String, ByVal key As String, ByVal subKey As String, ByVal value As String) As Boolean
        Dim regKey As RegistryKey

        If keyType = "HKEY_CURRENT_USER" Then
            Registry.CurrentUser.CreateSubKey(key).Close()
            regKey = Registry.CurrentUser.OpenSubKey(key, True)
        ElseIf keyType = "HKEY_LOCAL_MACHINE" Then
            Registry.LocalMachine.CreateSubKey(key).Close()
            regKey = Registry.LocalMachine.OpenSubKey(key, True)
        Else
            Return False
        End If

        Try
            regKey.SetValue(subKey, value, RegistryValueKind.String)
        Catch ex As Exception
            Return False
        Finally
            regKey.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same as addKeyValue, but the base hive is opened through the 64-bit registry view, so a
    ''' 32-bit process writes the 64-bit keys rather than the redirected ones.
    ''' </summary>
    Function addKeyValue64(ByVal keyType As String, ByVal key As String, ByVal subKey As String, ByVal value As String) As Boolean
        Dim regKey64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)

        If keyType = "HKEY_CURRENT_USER" Then
            regKey64 = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64).CreateSubKey(key)
        ElseIf keyType = "HKEY_LOCAL_MACHINE" Then
            regKey64 = regKey64.CreateSubKey(key)
        Else
            Return False
        End If

        Try
            regKey64.SetValue(subKey, value, RegistryValueKind.String)
        Catch ex As Exception
            Return False
        Finally
            regKey64.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Like addKeyValue, but the value is written only when it is missing or overwrite is True. Or
    ''' evaluates both sides.
    ''' </summary>
    Function addKeyValueEx(keyType As String, key As String, subKey As String, value As String, overwrite As Boolean) As Boolean
        Dim regKey As RegistryKey

        If keyType = "HKEY_CURRENT_USER" Then
            Registry.CurrentUser.CreateSubKey(key).Close()
            regKey = Registry.CurrentUser.OpenSubKey(key, True)
        ElseIf keyType = "HKEY_LOCAL_MACHINE" Then
            Registry.LocalMachine.CreateSubKey(key).Close()
            regKey = Registry.LocalMachine.OpenSubKey(key, True)
        Else
            Return False
        End If

        Try
            If regKey.GetValue(subKey) = Nothing Or overwrite Then
                regKey.SetValue(subKey, value, RegistryValueKind.String)
            End If
        Catch ex As Exception
            Return False
        Finally
            regKey.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' 64-bit-view counterpart of addKeyValueEx.
    ''' </summary>
    Function addKeyValueEx64(keyType As String, key As String, subKey As String, value As String, overwrite As Boolean) As Boolean
        Dim regKey64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)

        If keyType = "HKEY_CURRENT_USER" Then
            regKey64 = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64).CreateSubKey(key)
        ElseIf keyType = "HKEY_LOCAL_MACHINE" Then
            regKey64 = regKey64.CreateSubKey(key)
        Else
            Return False
        End If

        Try
            If regKey64.GetValue(subKey) = Nothing Or overwrite Then
                regKey64.SetValue(subKey, value, RegistryValueKind.String)
            End If
        Catch ex As Exception
            Return False
        Finally
            regKey64.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' DeleteSubKey throws when the key is missing or still has subkeys. An unrecognised hive name
    ''' deletes nothing. True is returned whenever no exception escapes.
    ''' </summary>
    Function delRegistryKey(ByVal keyType As String, ByVal keyName As String) As Boolean
        If keyType = "HKEY_CURRENT_USER" Then
            Registry.CurrentUser.DeleteSubKey(keyName)
        ElseIf keyType = "HKEY_LOCAL_MACHINE" Then
            Registry.LocalMachine.DeleteSubKey(keyName)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Registers a DSN. osVersion "Win8" selects the newer client driver DLL, and any other value
    ''' selects the older one. Only the Driver write decides the returned value; the later writes
    ''' ignore their results. Server is host plus the named instance, so "srv01" gives
    ''' "srv01\SQLEXPRESS".
    ''' </summary>
    Function createOdbc(dsn As String, databaseName As String, osVersion As String, Optional host As String = "127.0.0.1") As Boolean
        Dim res As Boolean = True

        If osVersion = "Win8" Then
            res = addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Driver", "%windir%\system32\sqlncli11.dll")
        Else
            res = addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Driver", "%windir%\system32\sqlncli.dll")
        End If

        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Server", host + "\SQLEXPRESS")
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Database", databaseName)
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "LastUser", "Daview")
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "UID", "Daview")

            ' Server, database and user entries are also written through the 64-bit registry view.
            addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Server", host + "\SQLEXPRESS")
            addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Database", databaseName)
            addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "LastUser", "Daview")
            addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "UID", "Daview")

            ' The DSN is also listed under ODBC Data Sources with its driver name. "WinXP" gets
            ' the older name in the default view only; every other value lists the newer name in
            ' both views.
            If osVersion = "WinXP" Then
                addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\ODBC Data Sources", dsn, "SQL Native Client")
            Else
                addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\ODBC Data Sources", dsn, "SQL Server Native Client 11.0")

                addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Server", host + "\SQLEXPRESS")
                addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Database", databaseName)
                addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "LastUser", "Daview")
                addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "UID", "Daview")

                addKeyValue64("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\ODBC Data Sources", dsn, "SQL Server Native Client 11.0")
            End If
        End If

        Return res
    End Function

    ''' <summary>
    ''' Writes a DSN for the older driver regardless of osVersion. res is set once by the Driver
    ''' write, so each later If only repeats that first outcome.
    ''' </summary>
    Function createOdbc2005(dsn As String, databaseName As String, osVersion As String, Optional host As String = "127.0.0.1") As Boolean
        Dim res As Boolean = True

        res = addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Driver", "%windir%\system32\sqlncli.dll")
        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Server", host + "\SQLEXPRESS")
        End If
        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Database", databaseName)
        End If
        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "LastUser", "Daview")
        End If
        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "UID", "Daview")
        End If

        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\ODBC Data Sources", dsn, "SQL Native Client")
        End If

        Return res
    End Function

    ''' <summary>
    ''' Same as createOdbc2005, with the newer driver DLL and data-source name.
    ''' </summary>
    Function createOdbc2012(dsn As String, databaseName As String, osVersion As String, Optional host As String = "127.0.0.1") As Boolean
        Dim res As Boolean = True

        res = addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Driver", "%windir%\system32\sqlncli11.dll")
        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Server", host + "\SQLEXPRESS")
        End If
        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "Database", databaseName)
        End If
        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "LastUser", "Daview")
        End If
        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\" + dsn, "UID", "Daview")
        End If

        If res Then
            addKeyValue("HKEY_LOCAL_MACHINE", "Software\ODBC\ODBC.INI\ODBC Data Sources", dsn, "SQL Server Native Client 11.0")
        End If

        Return res
    End Function

    ''' <summary>
    ''' Removes the DSN key, then its entry in the ODBC Data Sources list. Any exception returns
    ''' False; if the key delete fails, the list entry is left in place.
    ''' </summary>
    Function deleteOdbc(dsn As String) As Boolean
        Try
            Registry.LocalMachine.DeleteSubKey("Software\ODBC\ODBC.INI\" + dsn)

            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI\ODBC Data Sources", True)

            key.DeleteValue(dsn)
            key.Close()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Reads into a 128-character space buffer that the API fills. Only the first character is
    ''' checked, so "1" or "10" gives True and anything else gives False.
    ''' </summary>
    Function getBoolFromIni(ByVal section As String, ByVal key As String, ByVal defValue As String, ByVal path As String, Optional ByVal iniName As String = "daview.ini") As Boolean
        Dim str As String = Space(128)
        Dim strSize As Integer = str.Length

        GetPrivateProfileString(section, key, defValue, str, strSize, path + iniName)
        ' The buffer is always 128 characters long, so this step always keeps just the first
        ' character.
        If str.Length > 1 Then
            str = Mid$(str, 1, 1)
        End If
        If str = "1" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The buffer holds the value, a terminating null character and the untouched trailing spaces.
    ''' Trim drops the spaces and Left removes the null, so a stored "EN" comes back as "EN". The
    ''' buffer size limits values to 127 characters.
    ''' </summary>
    Function getStringFromIni(ByVal section As String, ByVal key As String, ByVal defValue As String, ByVal path As String, Optional ByVal IniFile As String = "daview.ini") As String
        Dim str As String = Space(128)
        Dim strSize As Integer = str.Length

        GetPrivateProfileString(section, key, defValue, str, strSize, path + IniFile)
        str = Trim(str)
        str = Left$(str, str.Length - 1)
        Return str
    End Function

    ''' <summary>
    ''' Reads from OEM.ini in the OEM subfolder of the client path, not from daview.ini.
    ''' </summary>
    Function getOEMProductName(ByVal key As String, ByVal defValue As String) As String
        Return getStringFromIni("PRODUCTNAME", key, defValue, getClientPath() + "OEM\", "OEM.ini")
    End Function

    Function getOEMViewClientName(ByVal key As String, ByVal defValue As String) As String
        Return getStringFromIni("VIEWCLIENT", key, defValue, getClientPath() + "OEM\", "OEM.ini")
    End Function

    ''' <summary>
    ''' Same buffer handling as getStringFromIni. An empty result returns 0, and text that CInt
    ''' cannot convert throws.
    ''' </summary>
    Function getIntFromIni(ByVal section As String, ByVal key As String, ByVal defValue As String, ByVal path As String, Optional ByVal IniFile As String = "daview.ini") As Integer
        Dim str As String = Space(128)
        Dim strSize As Integer = str.Length

        GetPrivateProfileString(section, key, defValue, str, strSize, path + IniFile)
        str = str.Trim
        If str.Length > 1 Then
            str = Mid$(str, 1, str.Length - 1)
        End If
        If str <> "" Then
            Return CInt(str)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Points the fixed DSN at address plus the named instance, creating the key if needed. Other
    ''' DSN values stay as they are.
    ''' </summary>
    Sub SetODBC(ByVal address As String)
        Dim regKey As RegistryKey

        regKey = Registry.LocalMachine.CreateSubKey("Software\ODBC\ODBC.INI\daview")
        regKey.SetValue("Server", address + "\SQLEXPRESS")
        regKey.Close()
    End Sub

    ''' <summary>
    ''' Grants FullControl on the machine key subKey to each group of the current Windows identity.
    ''' InheritOnly combined with ContainerInherit makes each rule apply to child subkeys rather
    ''' than to the key itself. The security descriptor is written back after every rule is added. A
    ''' group that cannot be translated to an account name throws and ends the loop.
    ''' </summary>
    Sub AddRegistryPermisions(ByVal subKey As String)
        Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()

        Dim groups As IdentityReferenceCollection = identity.Groups

        ' Obtiene el objeto RegistryKey:
        Dim rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(subKey, RegistryKeyPermissionCheck.ReadWriteSubTree)

        ' Obtiene el objeto RegistrySecurity: 
        Dim rs As RegistrySecurity = rKey.GetAccessControl()

        For Each group As IdentityReference In groups

            Dim sid As IdentityReference = group.Translate(GetType(NTAccount))

            Dim rar As RegistryAccessRule = New RegistryAccessRule(sid, RegistryRights.FullControl, InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)

            rs.AddAccessRule(rar)

            rKey.SetAccessControl(rs)

        Next group
    End Sub

    ''' <summary>
    ''' Returns the token handle of the current process identity; no logon takes place.
    ''' </summary>
    Private Function LogonUser() As IntPtr
        Dim winPrincipal As IPrincipal = WindowsIdentity.GetCurrent()
        Dim newTok As WindowsIdentity = CType(winPrincipal.Identity, WindowsIdentity)

        Return newTok.Token
    End Function

    ''' <summary>
    ''' Maps platform and version numbers to a display name. Any combination not listed stays
    ''' "Unknown". The result depends on the version the runtime reports for this process.
    ''' </summary>
    Function getOSvers() As String
        Dim res As String = "Unknown"

        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                res = "Windows 3.1"
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0 : res = "Windows 95"
                    Case 10
                        If Environment.OSVersion.Version.Revision.ToString() = "2222A" Then
                            res = "Windows 98 Second Edition"
                        Else
                            res = "Windows 98"
                        End If
                    Case 90 : res = "Windows ME"
                End Select
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3 : res = "Windows NT 3.51"
                    Case 4 : res = "Windows NT 4.0"
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0 : res = "Windows 2000"
                            Case 1 : res = "Windows XP"
                            Case 2 : res = "Windows 2003"
                        End Select
                    Case 6
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0 : res = "Windows Vista"
                            Case 1 : res = "Windows 7"
                            Case 2 : res = "Windows 8"
                            Case 3 : res = "Windows 8.1"
                        End Select
                    Case 10
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0 : res = "Windows 10"
                        End Select
                End Select
            Case PlatformID.WinCE
                res = "Windows CE"
            Case PlatformID.Unix
                res = "Unix"
        End Select

        Return res
    End Function

    ''' <summary>
    ''' On Win32NT with major version 6 or above, reads ProductName through the 64-bit registry
    ''' view. The answer therefore comes from the installed product text rather than the reported
    ''' version numbers, and it is True only when that text contains "Windows 10".
    ''' </summary>
    Public Function IsWin10orHigher() As Boolean
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then

            If (Environment.OSVersion.Version.Major >= 6) Then
                Dim localKey As RegistryKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry64)
                Dim subkey As RegistryKey = localKey.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")

                Dim productName As String = CStr(subkey.GetValue("ProductName"))

                If productName.Contains("Windows 10") Then
                    Return True
                End If

                Return False
            ElseIf Environment.OSVersion.Version.Major = 10 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Uses getOsVersion's grouping, so the result is True only for major 5 with minor 1 or above.
    ''' </summary>
    Function IsWinXP() As Boolean
        Dim os As String = Nothing

        getOsVersion(os)

        Return os = "WinXP"
    End Function

    ''' <summary>
    ''' Sets osVersion to "WinXP" for 5.1 and above, "Win7" for 6.1, and "Win8" for 6.2 and above
    ''' and for major 10. Other versions leave the ByRef value as passed. The return value tells
    ''' whether osVersion now holds one of the three names, so a recognised name passed in also
    ''' yields True.
    ''' </summary>
    Function getOsVersion(ByRef osVersion As String) As Boolean
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Select Case Environment.OSVersion.Version.Major
                Case 5
                    If Environment.OSVersion.Version.Minor >= 1 Then
                        osVersion = "WinXP"
                    End If

                Case 6
                    If Environment.OSVersion.Version.Minor >= 2 Then
                        osVersion = "Win8"
                    ElseIf Environment.OSVersion.Version.Minor >= 1 Then
                        osVersion = "Win7"
                    End If
                Case 10
                    osVersion = "Win8"
            End Select
        End If

        If osVersion = "WinXP" Or osVersion = "Win7" Or osVersion = "Win8" Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads the machine-wide PROCESSOR_ARCHITECTURE. Only "AMD64" returns True; "x86", any other
    ''' architecture and a missing value all give False.
    ''' </summary>
    Function check64Bits() As Boolean
        Dim local As RegistryKey = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Session Manager\Environment")
        Dim processorArchitecture As String = CStr(local.GetValue("PROCESSOR_ARCHITECTURE"))

        If processorArchitecture = "x86" Then
            Return False
        ElseIf processorArchitecture = "AMD64" Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' A Date whose CStr form is exactly "00:00:00" becomes DBNull. Any other Date becomes
    ''' "yyyy-MM-dd HH:mm:ss" text, and the quoted separators stay literal whatever the culture.
    ''' </summary>
    Function getDBDateTime(dt As Date) As Object
        If IsNothing(dt) Or CStr(dt) = "00:00:00" Then
            Return DBNull.Value
        Else
            Return Format(dt, "yyyy'-'MM'-'dd HH':'mm':'ss")
        End If
    End Function

    ''' <summary>
    ''' DBNull.Value.ToString gives an empty string, so a Date treated as empty yields "".
    ''' </summary>
    Function getDBDateTimeString(dt As Date) As String
        Return getDBDateTime(dt).ToString
    End Function

    ''' <summary>
    ''' Unpacks a 0xRRGGBB value into "R;G;B": 1193046 (hex 123456) gives "18;52;86".
    ''' </summary>
    Function RGBToCadena(colorvb As Long) As String
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer
        red = (colorvb And 16711680) \ 65536
        green = (colorvb And 65280) \ 256
        blue = (colorvb And 255)
        Return red.ToString + ";" + green.ToString + ";" + blue.ToString
    End Function

    ''' <summary>
    ''' Inverse of RGBToCadena: "18;52;86" gives {18, 52, 86}. Fewer than three parts, or
    ''' non-numeric text, throws.
    ''' </summary>
    Function CadenaToRGB(cadenacolor As String) As Integer()
        Dim cc() As String = Split(cadenacolor, ";")
        Dim rgbVal(2) As Integer

        rgbVal(0) = Convert.ToInt32(cc(0))
        rgbVal(1) = Convert.ToInt32(cc(1))
        rgbVal(2) = Convert.ToInt32(cc(2))

        Return rgbVal
    End Function

    ''' <summary>
    ''' For each character: apply AvoidBadNumbersCode, add the position weight, then apply the
    ''' mapping again. Because the mapping swaps pairs, decryptPwd undoes it by mapping, subtracting
    ''' and mapping. Example: "A" (65) at index 0 becomes 69, "E".
    ''' </summary>
    Function encryptPwd(pwdClear As String) As String
        Dim pwdEncript As String = ""
        Dim c As Char
        Dim num As Integer

        For i = 0 To pwdClear.Length - 1
            c = pwdClear.Substring(i, 1)
            num = AscW(c)

            num = AvoidBadNumbersCode(num)

            'ENCRIPTAMOS UTILIZANDO LOS YA CALCULADOS WEIGHTS
            num += weightsPwd(i Mod weightsPwd.Length)

            num = AvoidBadNumbersCode(num)

            pwdEncript = pwdEncript + ChrW(num)
        Next

        Return pwdEncript
    End Function

    ''' <summary>
    ''' Exact reverse of encryptPwd: "E" at index 0 gives 69, minus 4 is 65, which is "A".
    ''' </summary>
    Function decryptPwd(pwdEncript As String) As String
        Dim pwdClear As String = ""
        Dim num As Integer
        Dim c As Char

        For i = 0 To pwdEncript.Length - 1
            c = pwdEncript.Substring(i, 1)
            num = AscW(c)

            num = AvoidBadNumbersCode(num)

            'DESENCRIPTAMOS CON WEIGHTS
            num -= weightsPwd(i Mod weightsPwd.Length)

            num = AvoidBadNumbersCode(num)

            pwdClear = pwdClear + ChrW(num)
        Next

        Return pwdClear
    End Function

    ''' <summary>
    ''' Reverse of encryptSQLPwd: map first, then add the weight. Example: "&lt;" (60) at index 0
    ''' plus 5 gives 65, "A".
    ''' </summary>
    Function decryptSQLPwd(pwdEncript As String) As String
        Dim pwdClear As String = ""
        Dim num As Integer
        Dim c As Char

        For i = 0 To pwdEncript.Length - 1
            c = pwdEncript.Substring(i, 1)
            num = AscW(c)

            num = AvoidBadNumbersCode(num)

            'DESENCRIPTAMOS CON WEIGHTS
            num += weightsSQLPwd(i Mod weightsSQLPwd.Length)

            pwdClear = pwdClear + ChrW(num)
        Next

        Return pwdClear
    End Function

    ''' <summary>
    ''' Subtracts the weight and then maps, the mirror order of decryptSQLPwd. Example: "A" at index
    ''' 0 gives 65 minus 5, which is 60, "&lt;".
    ''' </summary>
    Function encryptSQLPwd(clearPwd As String) As String
        Dim pwdEncript As String = ""
        Dim c As Char
        Dim num As Integer

        For i = 0 To clearPwd.Length - 1
            c = clearPwd.Substring(i, 1)
            num = AscW(c)

            'ENCRIPTAMOS UTILIZANDO LOS YA CALCULADOS WEIGHTS
            num -= weightsSQLPwd(i Mod weightsSQLPwd.Length)

            num = AvoidBadNumbersCode(num)

            pwdEncript = pwdEncript + ChrW(num)
        Next

        Return pwdEncript
    End Function

    ''' <summary>
    ''' Swaps seven fixed pairs of character codes in both directions and leaves every other code
    ''' unchanged. Applying it twice returns the original number, which is what lets each
    ''' encrypt/decrypt pair invert.
    ''' </summary>
    Private Function AvoidBadNumbersCode(num As Int32) As Int32
        If num = 33 Then
            Return 124
        ElseIf num = 35 Then
            Return 127
        ElseIf num = 36 Then
            Return 128
        ElseIf num = 37 Then
            Return 129
        ElseIf num = 38 Then
            Return 130
        ElseIf num = 40 Then
            Return 132
        ElseIf num = 42 Then
            Return 131
        ElseIf num = 124 Then
            Return 33
        ElseIf num = 127 Then
            Return 35
        ElseIf num = 128 Then
            Return 36
        ElseIf num = 129 Then
            Return 37
        ElseIf num = 130 Then
            Return 38
        ElseIf num = 132 Then
            Return 40
        ElseIf num = 131 Then
            Return 42
        End If

        Return num
    End Function

    ''' <summary>
    ''' Builds a 32-character bit string from a dotted four-part address, with each part padded to 8
    ''' bits by Compute.IntToBinary. A missing or non-numeric part reaches CInt as text it cannot
    ''' convert, and CInt throws.
    ''' </summary>
    Function ConvertIpToBits(ByVal IP As String) As String

        Dim parte1, parte2, parte3, parte4 As Integer
        Dim cadenaBits As String

        parte1 = CInt(getParameterByPosition(IP, 1, ".", ""))
        cadenaBits = Compute.IntToBinary(parte1, 8)

        parte2 = CInt(getParameterByPosition(IP, 2, ".", ""))
        cadenaBits += Compute.IntToBinary(parte2, 8)

        parte3 = CInt(getParameterByPosition(IP, 3, ".", ""))
        cadenaBits += Compute.IntToBinary(parte3, 8)

        parte4 = CInt(getParameterByPosition(IP, 4, ".", ""))
        cadenaBits += Compute.IntToBinary(parte4, 8)

        Return cadenaBits
    End Function

    ''' <summary>
    ''' Date is a value type, so IsNothing is False here and the check rests on the string form. A
    ''' Date that prints as only a midnight time, in one of the listed culture formats, counts as
    ''' invalid; anything else counts as valid.
    ''' </summary>
    Function IsValid(dt As Date) As Boolean
        If IsNothing(dt) Then
            Return False
        Else
            Dim str As String

            str = CStr(dt).ToUpper

            If str = "0:00:00" OrElse str = "0.00.00" Then
                Return False
            ElseIf str = "00:00:00" OrElse str = "00.00.00" Then
                Return False
            ElseIf str = "12:00:00" OrElse str = "12.00.00" Then
                Return False
            ElseIf str = "00:00:00 AM" OrElse str = "00.00.00 AM" Then
                Return False
            ElseIf str = "AM 00:00:00" OrElse str = "AM 00.00.00" Then
                Return False
            ElseIf str = "12:00:00 AM" OrElse str = "12.00.00 AM" Then
                Return False
            ElseIf str = "AM 12:00:00" OrElse str = "AM 12.00.00" Then
                Return False
            ElseIf str = "0:0:0" OrElse str = "0.0.0" Then
                Return False
            End If
        End If

        Return True
    End Function

    Function BooleanToInt(b As Boolean) As Integer
        If b Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Function BooleanToYNChar(b As Boolean) As String
        If b Then
            Return "Y"
        Else
            Return "N"
        End If
    End Function

    Function YNCharToBoolean(b As String) As Boolean
        Return (b = "Y")
    End Function

    ''' <summary>
    ''' Turns each character into two hex digits of its ANSI code from Asc, so "AB" gives "4142".
    ''' </summary>
    Function StringToHex(ByVal inString As String) As String
        Dim res As String = ""

        Dim Chars() As Char = inString.ToCharArray
        For i As Integer = 0 To inString.Length - 1
            res += Hex(Asc(Chars(i))).PadLeft(2, "0"c)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Reads two hex digits at a time, so "4142" gives "AB". An odd length makes the final
    ''' Substring throw. ASCII text round-trips with StringToHex.
    ''' </summary>
    Function HexToString(ByVal inString As String) As String
        Dim res As String = ""

        For i As Integer = 0 To inString.Length - 1 Step 2
            Dim a As String = inString.Substring(i, 2)
            res += ChrW(CInt("&H" & a))
        Next

        Return res
    End Function

    Function max(x As Integer, y As Integer) As Integer
        If x > y Then
            Return x
        End If

        Return y
    End Function

    Function min(x As Integer, y As Integer) As Integer
        If x > y Then
            Return y
        End If

        Return x
    End Function

    ''' <summary>
    ''' Heap sort over an index array, so the input collection is never reordered. Items are
    ''' compared with &lt; and &gt;=, so they must be comparable with each other. Returns a new
    ''' collection in ascending order without the original keys; {3, 1, 2} gives {1, 2, 3}. An empty
    ''' input returns a new empty collection.
    ''' </summary>
    Function SortCollection(C As Collection) As Collection
        Dim Index() As Long
        Dim I As Long

        ' Size the array to match the number of objects
        'in the collection:
        Dim count As Long = C.Count
        If count = 0 Then
            Return New Collection()
        End If

        ' Index holds 1-based collection positions, while the heap itself uses the 0-based slots
        ' of Index.
        ReDim Index(count - 1)

        ' Initialise the Index array:
        For I = 0 To count - 1
            Index(I) = I + 1
        Next

        ' Construct the heap:
        For I = count \ 2 - 1 To 0 Step -1
            ' Heapifies parents from the last one (count \ 2 - 1) down to the root to build a
            ' max-heap.
            Heapify(C, Index, I, count)
        Next

        ' Start the sorting:
        For I = count To 2 Step -1
            ' Moves the current maximum to the end of the unsorted range, then restores the heap
            ' over the remaining I - 1 slots.
            Exchange(Index, 0, I - 1)
            Heapify(C, Index, 0, I - 1)
        Next

        ' Return the new collection:
        Dim res As New Collection
        For I = 0 To count - 1
            res.Add(C.Item(Index(I)))
        Next

        Return res
    End Function

    ' Private implementation details:
    Private Sub Heapify(C As Collection, Index() As Long, i1 As Long, n As Long)
        ' Sift-down of slot i1 in a heap of n slots. Slots below n \ 2 have at least one child
        ' (2j+1 < n). The larger child is chosen, and the loop stops once the parent is not
        ' smaller.
        Dim I As Long, j As Long
        I = n \ 2
        j = i1
        Do While j < I
            Dim k As Long
            k = 2 * j + 1
            If (k + 1 < n) Then
                If C.Item(Index(k)) < C.Item(Index(k + 1)) Then
                    k = k + 1
                End If
            End If
            If C.Item(Index(j)) >= C.Item(Index(k)) Then
                Exit Do
            End If
            Exchange(Index, j, k)
            j = k
        Loop

    End Sub
    ''' <summary>
    ''' Swaps two index entries; the collection items themselves never move.
    ''' </summary>
    Private Sub Exchange(Index() As Long, i As Long, j As Long)
        Dim T As Long
        T = Index(i)
        Index(i) = Index(j)
        Index(j) = T
    End Sub

    ''' <summary>
    ''' Returns "" when the dialog is cancelled, because FileName then stays empty.
    ''' </summary>
    Function ChooseCSVFileToSave() As String
        Dim DestFile As New SaveFileDialog

        DestFile.Filter = "Archivos de texto formateado (*.csv)|*.csv"
        DestFile.ShowDialog()
        If DestFile.FileName <> "" Then
            Return DestFile.FileName
        End If

        Return ""
    End Function

    '#############################################################
    '##### GENERIC GET STRING
    Function GetLangCodeFromIni(iniPath As String) As String
        ' Takes the first two characters of VIEWCLIENT/LANG, which defaults to "EN". A stored
        ' value shorter than two characters throws.
        Return getStringFromIni("VIEWCLIENT", "LANG", "EN", iniPath).Substring(0, 2)
    End Function

    Public Sub LoadIdiomResourcesFromIni(ByVal path As String)
        Dim lang As String = GetLangCodeFromIni(path)

        loadIdiomResources(lang)
    End Sub

    ''' <summary>
    ''' Language-specific resource set. Both managers are Nothing until loadIdiomResources runs, and
    ''' GetString, GetImage and GetIcon rely on them.
    ''' </summary>
    Private RM_SpecificLang As Resources.ResourceManager = Nothing
    ''' <summary>
    ''' Resource set shared by all languages; it is searched after the specific one.
    ''' </summary>
    Private RM_CommonLang As Resources.ResourceManager = Nothing

    ''' <summary>
    ''' Releases the previous resources, then tries base names in order: the executing assembly's
    ''' name, then two fixed names. The first that resolves keys wins and sets the UI culture. If
    ''' none works, the fields keep the managers from the last attempt.
    ''' </summary>
    Sub loadIdiomResources(lang As String)

        freeResources()
        'FOR ZH FOLDER "zh-Hans"
        If lang = "zh" Then
            lang = "zh-Hans"
        End If

        Dim applicationName = System.Reflection.Assembly.GetExecutingAssembly().GetName.Name
        ' The branches are empty; the ElseIf chain only serves to stop at the first TryLoad that
        ' returns True.
        If TryLoad(lang, applicationName) Then
        ElseIf TryLoad(lang, "AlarmControl") Then

        ElseIf TryLoad(lang, "Tallerel") Then

        End If
    End Sub

    ''' <summary>
    ''' Creates "&lt;base&gt;.Res" and "&lt;base&gt;.Res-&lt;lang&gt;" managers over this assembly
    ''' and probes them with the "wait" key. GetString returns "ERROR" when the lookup throws, which
    ''' marks the attempt as failed. A culture name that CultureInfo rejects also ends in False.
    ''' </summary>
    Private Function TryLoad(lang As String, baseName As String) As Boolean
        Try
            RM_CommonLang = New Resources.ResourceManager(baseName & ".Res", System.Reflection.Assembly.GetExecutingAssembly)
            RM_SpecificLang = New Resources.ResourceManager(baseName & ".Res-" & lang, System.Reflection.Assembly.GetExecutingAssembly)
            If GetString("wait", False).Contains("ERROR") Then
                Return False
            End If

            Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(lang, False)
            Return True
        Catch ex As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Errors while releasing are ignored. The fields stay set until the next TryLoad replaces
    ''' them.
    ''' </summary>
    Sub freeResources()
        Try
            If Not IsNothing(RM_CommonLang) Then
                RM_CommonLang.ReleaseAllResources()
            End If

            If Not IsNothing(RM_SpecificLang) Then
                RM_SpecificLang.ReleaseAllResources()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Takes "Key#arg1#arg2…", looks up Key and fills $1, $2… with the non-blank arguments in
    ''' order, replacing only the first occurrence of each. For example, a resource "Copied $1 of
    ''' $2" with "Files.Copied#3#10" gives "Copied 3 of 10". A key found in neither manager returns
    ''' str unchanged.
    ''' </summary>
    Public Function GetString(ByVal str As String, Optional ByVal showMsgBoxIfError As Boolean = True) As String
        If IsNothing(str) Then
            Return Nothing
        End If

        Dim strFinal As String = ""

        Try
            Dim num As Short = 1
            Dim delimiterChar As Char = "#"
            Dim split() As String = str.Split({delimiterChar})

            Try
                ' When Compute's OEM check is True, an OEM-specific variant of the key is tried
                ' first.
                If Compute.IsAlvezoOEM() Then
                    strFinal = RM_SpecificLang.GetString(split(0) + ".Text.Alvezo")
                End If

                ' Lookup order is the specific language, then the common set. An empty string from
                ' the specific set moves on to the common set, but only Nothing from the common
                ' set counts as missing.
                If IsNothing(strFinal) OrElse strFinal = "" Then
                    strFinal = RM_SpecificLang.GetString(split(0))
                    If IsNothing(strFinal) OrElse strFinal = "" Then
                        strFinal = RM_CommonLang.GetString(split(0))
                        If IsNothing(strFinal) Then
                            Return str
                        End If
                    End If
                End If
            Catch ex As InvalidOperationException
                ' An InvalidOperationException from a lookup also returns the raw input.
                Return str
            End Try

            Dim replaceStr As String

            ' Arguments that are blank or equal to the key are skipped without using up a $
            ' number.
            For Each tmpStr As String In split
                If tmpStr.Trim <> "" And tmpStr <> split(0) Then
                    replaceStr = "$" + num.ToString
                    strFinal = Replace(strFinal, replaceStr, tmpStr, 1, 1)
                    num = num + 1
                End If
            Next
        Catch ex As Exception
            ' Lookup failures, such as managers still being Nothing, end here. These fixed texts
            ' also stop the recursion below, because GetString("Error.NotDefined") fails the same
            ' way and returns its fixed text.
            If str = "Error.NotDefined" Then
                Return "ERROR. RESOURCES NOT LOADED"
            ElseIf str = "Error.DetallesYes" Then
                Return "Details"
            ElseIf str = "Error.DetallesNo" Then
                Return "Details"
            Else
                If showMsgBoxIfError Then
                    ' After the message box, strFinal is returned as built so far, usually "".
                    MsgBox(GetString("Error.NotDefined") + vbCrLf + vbCrLf + ex.ToString)
                Else
                    Return "ERROR"
                End If
            End If
        End Try

        Return strFinal
    End Function

    ''' <summary>
    ''' Returns the first file in Folder named Filename with any extension, using Dir's pattern
    ''' search. Folder must end with a separator because the parts are joined directly. Returns
    ''' Nothing when either argument is Nothing or nothing matches.
    ''' </summary>
    Function GetFullFileName(Folder As String, Filename As String) As String
        If IsNothing(Folder) Or IsNothing(Filename) Then
            Return Nothing
        End If

        Dim found As String = Dir(Folder & Filename & ".*")

        If IsNothing(found) Or found = "" Then
            Return Nothing
        Else
            Return Folder & found
        End If
    End Function

    ''' <summary>
    ''' A file on disk takes precedence: Folder is searched for Tag with any extension, then the
    ''' specific and common resource sets. A Nothing Folder skips straight to the resources. Any
    ''' failure, including unloaded resources, returns Nothing.
    ''' </summary>
    Public Function GetImage(ByRef Tag As String, Optional Folder As String = Nothing) As Image
        Try
            Dim res As Image = Nothing

            ' search in physical path.
            Dim fullName = GetFullFileName(Folder, Tag)
            If Not IsNothing(fullName) Then
                res = Image.FromFile(fullName)
            End If

            ' if not found, search in resources
            If IsNothing(res) Then
                res = RM_SpecificLang.GetObject(Tag)

                If IsNothing(res) Then
                    res = RM_CommonLang.GetObject(Tag)
                End If
            End If

            Return res
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetImage, a failure shows an error box before returning Nothing.
    ''' </summary>
    Public Function GetIcon(ByVal str As String) As Icon
        Try
            Dim res As Icon = RM_SpecificLang.GetObject(str)

            If IsNothing(res) Then
                res = RM_CommonLang.GetObject(str)
            End If

            GetIcon = res
        Catch ex As Exception
            UseDavMsgBox.ShowDavError(Nothing, GetString("Error.NotDefined") + vbCrLf + vbCrLf + ex.ToString)
            GetIcon = Nothing
        End Try
    End Function

    '#############################################################
    '##### GENERIC GET FILENAME
    Function GetFilenameTermsOfUse() As String
        Dim CurrentLang As String
        Dim ContractName As String
        Dim ContractNameEN As String

        ' Candidates in order: the OEM folder for the current language, the OEM English folder,
        ' then the same two folders outside OEM. The last candidate is returned even if that file
        ' does not exist.
        CurrentLang = GetLangCodeFromIni(getClientPath)

        ContractName = getClientPath() + "OEM\" + CurrentLang + "\CONTRACT.pdf"
        If My.Computer.FileSystem.FileExists(ContractName) = False Then
            ContractNameEN = getClientPath() + "OEM\en\CONTRACT.pdf"
            ContractName = ContractNameEN
            If My.Computer.FileSystem.FileExists(ContractName) = False Then
                ContractName = getClientPath() + CurrentLang + "\CONTRACT.pdf"
                If My.Computer.FileSystem.FileExists(ContractName) = False Then
                    ContractName = getClientPath() + "en\CONTRACT.pdf"
                End If
            End If
        End If

        GetFilenameTermsOfUse = ContractName
    End Function

    '#############################################################
    '##### VNC FUNCTIONS
    Function GetProperVNCConfigPath(Generate As Boolean) As String
        ' VB does not treat backslash as an escape, so "\\" puts two separators into the path,
        ' which Windows path handling accepts. The private server folder is used when it exists.
        ' Otherwise Generate True picks the tools files folder, and False falls back to the server
        ' install path.
        Dim privVNCPath As String = getServerPath() + "UltraVNC\\ServerConf\\"
        'ELEGIMOS UNA U OTRA SEGUN SEA INSTALACION O REPARACION SI EXISTE EL DIRECTORIO DE VNC PRIVADO LO USAMOS
        If Directory.Exists(privVNCPath) Then
            Return privVNCPath
        Else
            If Generate Then
                Return getVToolsPath + "\\files\\"
            Else
                'SI NO SE PUEDE GENERAR LA PASSWORD DE VNC SE DEVUELVE EL DIRECTORIO DE INSTALACION. DE ESTA FORMA TODAS LAS CRAS DE UN MISMO SERVIDOR LA HEREDAN
                Return getServerPath()
            End If
        End If
    End Function

    ''' <summary>
    ''' True when the VNC folder exists under any of three program-files locations. Two of them come
    ''' from environment variables and the x86 one from the special-folder API.
    ''' </summary>
    Function IsVNCServerInstalled() As Boolean
        Dim programW6432 As String
        Dim programFiles As String
        Dim programFilesX86 As String

        programW6432 = Environment.GetEnvironmentVariable("ProgramW6432")
        programFiles = Environment.GetEnvironmentVariable("ProgramFiles")
        programFilesX86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)

        If Directory.Exists(programW6432 + "\UltraVNC") Or Directory.Exists(programFiles + "\UltraVNC") Or Directory.Exists(programFilesX86 + "\UltraVNC") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Looks for the viewer under the server path or in the tools files folder.
    ''' </summary>
    Function IsVNCViewerInstalled() As Boolean
        If Directory.Exists(getServerPath() + "\\UltraVNC\\Viewer") Or Directory.Exists(getVToolsPath() + "\\files\\UltraVNCViewer") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds GenericRemoteAccess.vnc in path through the INI API, with host, port, the password
    ''' encoded by EncryptVNCPwd and a colour option. It then launches vncviewer.exe with -config
    ''' pointing at that file; wait makes Shell block until the viewer exits. The launch is tried
    ''' twice before the error message appears.
    ''' </summary>
    Sub ConnectToVNC(ByRef caller As Form, ip As String, port As String, pwd As String, path As String, siteName As String, Optional wait As Boolean = False)
        ' Output files left by earlier runs in path are deleted first.
        If File.Exists(path + "tmp.txt") Then
            My.Computer.FileSystem.DeleteFile(path + "tmp.txt")
        End If
        If File.Exists(path + "pwd.txt") Then
            My.Computer.FileSystem.DeleteFile(path + "pwd.txt")
        End If

        Try
            WritePrivateProfileString("connection", "host", ip, path + "GenericRemoteAccess.vnc")
            WritePrivateProfileString("connection", "port", port, path + "GenericRemoteAccess.vnc")
            WritePrivateProfileString("connection", "password", EncryptVNCPwd(pwd), path + "GenericRemoteAccess.vnc")
        Catch ex As Exception
            ' If writing the settings throws, a warning is shown and a fixed password entry is
            ' written so the file still holds one.
            UseDavMsgBox.ShowDavWarning(caller, "VNC_Couldnt_Connect")
            WritePrivateProfileString("connection", "password", "<VNC_DEFAULT_PASSWORD>", path + "GenericRemoteAccess.vnc")
        End Try

        WritePrivateProfileString("options", "8bit", "4", path + "GenericRemoteAccess.vnc") 'AJUSTAR NUMERO DE BITS DE COLOR ENVIADO

        Dim command As String
        Try
            command = Chr(34) + path + "vncviewer.exe" + Chr(34) + " -config " + Chr(34) + path + "GenericRemoteAccess.vnc" + Chr(34)
            Microsoft.VisualBasic.Shell(command, AppWinStyle.NormalFocus, wait)
        Catch ex As Exception
            Try
                command = Chr(34) + path + "vncviewer.exe" + Chr(34) + " -config " + Chr(34) + path + "GenericRemoteAccess.vnc" + Chr(34)
                Microsoft.VisualBasic.Shell(command, AppWinStyle.NormalFocus, wait)
            Catch
                UseDavMsgBox.ShowDavError(caller, "UltraVNC.NO")
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs only on an OS that getOsVersion recognises. XP imports a bundled .reg file silently.
    ''' Win7 copies the bundled ini into the 64-bit or 32-bit program-files folder, as chosen by
    ''' check64Bits. Win8, which also covers major version 10, does neither. All three then restart
    ''' the winvnc service.
    ''' </summary>
    Sub ResetVNC(ByRef caller As Form)
        Dim osVersion As String = ""
        Dim programFiles As String
        Dim path As String
        Dim resultCode As Integer = 0
        If getOsVersion(osVersion) Then
            path = getVToolsPath()
            If IsNothing(path) Then
                UseDavMsgBox.ShowDavError(caller, "Error.RegisterKey.NotFound")
                UseDavMsgBox.ShowDavError(caller, "ResetVNC.Error")
                Exit Sub
            End If
            If osVersion = "WinXP" Then
                resultCode = Microsoft.VisualBasic.Shell("regedit /s " + Chr(34) + path + "files\UltraVNCViewer\RegUltraVNC.reg" + Chr(34), AppWinStyle.Hide, True, 10000)
            ElseIf osVersion = "Win7" Then
                If check64Bits() Then
                    programFiles = Environment.GetEnvironmentVariable("ProgramW6432")
                Else
                    programFiles = Environment.GetEnvironmentVariable("ProgramFiles")
                End If

                If Not File.Exists(path + "files\UltraVNCViewer\ultraVnc.ini") Then
                    UseDavMsgBox.ShowDavError(caller, "ResetVNC.Error")
                    Exit Sub
                End If

                My.Computer.FileSystem.CopyFile(path + "files\UltraVNCViewer\ultraVnc.ini", programFiles + "\UltraVNC\ultraVnc.ini", True)
            End If
            ' With Wait set, Shell returns 0 when the command finishes within the 10-second
            ' timeout and the process ID otherwise. resultCode therefore stays 0 unless some step
            ' ran past its timeout; the commands' own exit codes are never seen. The one-second
            ' pause separates stop from start.
            resultCode = max(resultCode, Microsoft.VisualBasic.Shell("sc stop winvnc", AppWinStyle.Hide, True, 10000))
            Thread.Sleep(1000)
            resultCode = max(resultCode, Microsoft.VisualBasic.Shell("sc start winvnc", AppWinStyle.Hide, True, 10000))
            If resultCode > 0 Then
                UseDavMsgBox.ShowDavError(caller, "ChangeVNC.Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs GeneratePwdVNC.bat in the chosen folder, passing the folder and the caret-escaped
    ''' password, and waits up to 30 seconds. It then reads the first line of pwd.txt and keeps the
    ''' text from two characters past the first colon, so "key: value" gives "value". Any failure
    ''' returns "".
    ''' </summary>
    Function EncryptVNCPwd(pwd As String, Optional isCRA As Boolean = False) As String
        Dim command As String = ""
        Dim path As String
        If isCRA Then
            path = getCRAViewPath()
        Else
            path = GetProperVNCConfigPath(True)
        End If
        Dim osVersion As String = Nothing

        command = Chr(34) + path + "GeneratePwdVNC.bat" + Chr(34) + " " + Chr(34) + path + Chr(34) + " " + EscapeCmdArgument(pwd)
        Try
            Microsoft.VisualBasic.Shell(command, AppWinStyle.Hide, True, 30000)
            Using tmp As StreamReader = My.Computer.FileSystem.OpenTextFileReader(path + "pwd.txt")
                If Not tmp.EndOfStream Then
                    pwd = tmp.ReadLine
                    Dim pos As Short

                    ' With no colon, IndexOf gives -1 and pos becomes 1, so only the first
                    ' character is dropped.
                    pos = CShort(pwd.IndexOf(":") + 2)
                    pwd = pwd.Substring(pos)
                End If
            End Using
        Catch ex As Exception
            Return ""
        End Try

        If getOsVersion(osVersion) Then
            ' "Win8" also covers major version 10. Both it and "Win7" get "00" appended to the
            ' encoded value.
            If osVersion = "Win8" Or osVersion = "Win7" Then
                pwd = pwd + "00"
            End If
        End If

        Return pwd
    End Function

    ''' <summary>
    ''' Puts a caret before each cmd.exe metacharacter so cmd does not act on it; "a&amp;b" becomes
    ''' "a^&amp;b". The doubled quote in the literal adds the double-quote character to the set.
    ''' </summary>
    Private Function EscapeCmdArgument(value As String) As String
        Dim sb As New StringBuilder()
        For Each ch As Char In value
            If "^&|<>()%!""".IndexOf(ch) >= 0 Then
                sb.Append("^"c)
            End If
            sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The DEBUG/CAPTURESNAPSHOT setting is read only on the first call, and the Static flags keep
    ''' that decision for the rest of the process. When the setting is "Y", the form's screen area
    ''' plus a 5-pixel margin on each side is saved as a PNG. The file goes under
    ''' ScreenCapture\&lt;UI culture in upper case&gt;\ and is named after the form plus suffix.
    ''' </summary>
    Sub captureWindow(frm As Form, Optional suffix As String = "")
        Static doCapture As Boolean = True
        Static deleteCapture As Boolean = False

        If doCapture Then
            If getStringFromIni("DEBUG", "CAPTURESNAPSHOT", "", getCRAViewPath, "daview.ini") = "Y" Then
                deleteCapture = True
            End If

            doCapture = False
        End If

        If deleteCapture Then
            Dim offset As Integer = 10
            Dim pathCapture As String = getCRAViewPath() + "ScreenCapture//" + Threading.Thread.CurrentThread.CurrentUICulture.Name.ToUpper + "//"

            If Not Directory.Exists(pathCapture) Then
                My.Computer.FileSystem.CreateDirectory(pathCapture)
            End If

            Dim size As Size = New Size(frm.Bounds.Width + offset, frm.Bounds.Height + offset)
            Dim screenPixel As New Bitmap(frm.Bounds.Width + offset, frm.Bounds.Height + offset)
            ' For example, a 400×300 form at (100, 50) is captured as 410×310 pixels starting at
            ' (95, 45).
            Dim from As Point = New Point(CInt(frm.Bounds.Left - offset / 2), CInt(frm.Bounds.Top - offset / 2))
            Dim g As Graphics = Graphics.FromImage(screenPixel)

            g.CopyFromScreen(from, New Point(0, 0), size)

            screenPixel.Save(pathCapture + frm.Name + suffix + ".png", System.Drawing.Imaging.ImageFormat.Png)
            g.Dispose()
            screenPixel.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Opens link through the shell in a maximised window. If that fails, the link is passed to
    ''' iexplore.exe instead.
    ''' </summary>
    Sub OpenLinkInBrowser(ByRef link As String)
        Dim StartInfo As New ProcessStartInfo(link)
        StartInfo.WindowStyle = ProcessWindowStyle.Maximized

        Try
            Process.Start(StartInfo)
        Catch ex As Exception
            Process.Start("iexplore.exe", StartInfo.FileName)
        End Try
    End Sub

    ''' <summary>
    ''' Adds every file matching "*.&lt;extension&gt;" under rootDir, with subfolders before the
    ''' folder's own files. A missing rootDir sets the ByRef collection to Nothing. An exception,
    ''' such as one from a denied folder, is swallowed; it ends the search of that folder but keeps
    ''' the files already added.
    ''' </summary>
    Sub DirSearch(ByRef AddHere As Collection, ByVal rootDir As String, ByVal [extension] As String)
        Try
            If System.IO.Directory.Exists(rootDir) Then
                For Each d In System.IO.Directory.GetDirectories(rootDir)
                    DirSearch(AddHere, d, [extension])

                Next

                For Each f In System.IO.Directory.GetFiles(rootDir, "*." + [extension])
                    AddHere.Add(f)
                Next
            Else
                AddHere = Nothing
            End If
        Catch ex As System.Exception
            ' do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads four bytes as an unsigned little-endian number and advances pos by 4, so {1, 2, 0, 0}
    ''' gives 513. CLng on the top byte keeps that product 64-bit, since 255 × 16777216 exceeds
    ''' Int32.
    ''' </summary>
    Function GetNextLongFromBytePos(bytMsg() As Byte, ByRef pos As Int32) As Int64
        Dim numero As Int64

        numero = bytMsg(pos) + bytMsg(pos + 1) * 256 + bytMsg(pos + 2) * 65536 + CLng(bytMsg(pos + 3)) * 16777216
        pos = pos + 4

        Return numero
    End Function

    ''' <summary>
    ''' Reads a 64-bit count of seconds as low then high 32-bit halves and advances pos by 8; halves
    ''' 5 and 1 give 4294967301 seconds. The count starts at the Unix epoch in UTC, and the result
    ''' is returned in local time.
    ''' </summary>
    Function GetNextDateTimeFromBytePos(bytMsg() As Byte, ByRef pos As Int32) As DateTime
        Dim sec As Int64
        Dim tmp As Int64
        Dim dt As DateTime

        'GET SECONDS
        sec = GetNextLongFromBytePos(bytMsg, pos)
        tmp = GetNextLongFromBytePos(bytMsg, pos)
        sec = sec + tmp * 4294967296

        'CONVERT TO DATE
        dt = New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
        dt = dt.AddSeconds(sec).ToLocalTime

        Return dt
    End Function

    ''' <summary>
    ''' Reads a four-byte length, then that many bytes as ASCII, and leaves pos after both. {3, 0,
    ''' 0, 0, 97, 98, 99} gives "abc".
    ''' </summary>
    Function GetNextStringFromBytePos(bytMsg() As Byte, ByRef pos As Int32) As String
        Dim length As Int64
        Dim res As String

        length = GetNextLongFromBytePos(bytMsg, pos)
        res = Encoding.ASCII.GetString(bytMsg, pos, length)
        pos = pos + length


        Return res
    End Function

    ''' <summary>
    ''' Sets the current user's DisableTaskMgr policy to 1 for any mode except "DEMO".
    ''' DisableKioskMode writes 0 back.
    ''' </summary>
    Public Sub EnableKioskMode(mode As String)
        If mode <> "DEMO" Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Policies\System", "DisableTaskMgr", 1)
        End If
    End Sub

    Public Sub DisableKioskMode()
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Policies\System", "DisableTaskMgr", 0)
    End Sub

    '#############################################################
    '##### COUNT NUMBER OF TIMES CHARS APPEARS
    Public Function CharCount(OrigString As String, Chars As String, Optional ByVal CaseSensitive As Boolean = False) As Long
        Dim I As Long 'Our loop stuff
        Dim lngResetCounter As Long
        Dim lngOriginalLen As Long
        Dim lngNewLen As Long
        Dim strCompareChar As String
        Dim vbCompareType As CompareMethod

        ' Counts occurrences of Chars by sliding one character at a time, so overlapping matches
        ' count: "aaa" with "aa" gives 2. The comparison ignores case unless CaseSensitive is
        ' True. The function value starts at 0 and accumulates.
        If OrigString = "" Then
            Return 0
        End If

        '=== Get the lengths
        lngOriginalLen = Len(OrigString)
        lngNewLen = Len(Chars)

        '=== Determine the loop counter
        lngResetCounter = lngOriginalLen - lngNewLen + 1

        '=== Determine compare type
        If CaseSensitive = True Then 'If case sensitive
            vbCompareType = vbBinaryCompare
        Else 'If NOT case sensitive
            vbCompareType = vbTextCompare
        End If

        '=== Reset loop and loop through the string
        For I = 1 To lngResetCounter
            '=== Check each char
            strCompareChar = Mid(OrigString, I, lngNewLen)
            If StrComp(strCompareChar, Chars, vbCompareType) = 0 Then _
            CharCount = CharCount + 1
        Next I

    End Function

    '#############################################################
    '##### VERIFY THAT IS A VALID EMAIL
    Function validateEMail(EMail As String) As Boolean
        Dim result As Boolean = True

        If EMail = "" Then
            Return False
        End If
        If EMail.Contains("@") = False Then
            Return False
        End If
        If EMail.Contains(".") = False Then
            Return False
        End If
        If EMail.IndexOf("@") = 0 Then
            Return False
        End If
        If EMail.IndexOf("@") = EMail.Length - 1 Then
            Return False
        End If
        If CharCount(EMail, "@") = CharCount(EMail, ",") Then
            Return False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Marks the listed punctuation keystrokes as handled so the text box drops them. Letters,
    ''' digits, spaces and unlisted symbols pass through.
    ''' </summary>
    Sub AvoidNonAlfaNumeric(ByRef e As System.Windows.Forms.KeyPressEventArgs)
        If CStr(e.KeyChar) = ";" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = ":" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "," Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "." Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "|" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "_" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "*" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "+" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "%" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "#" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "-" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "'" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = Chr(34) Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "$" Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Differs from AvoidNonAlfaNumeric by letting "_" and "-" through and by blocking the space.
    ''' </summary>
    Sub AvoidWindowsNotPermited(ByRef e As System.Windows.Forms.KeyPressEventArgs)
        If CStr(e.KeyChar) = ";" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = ":" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "," Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "." Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "|" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "*" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "+" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "%" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "#" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "'" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = Chr(34) Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = "$" Then
            e.Handled = True
        End If
        If CStr(e.KeyChar) = " " Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Re-encodes the text into the iso-8859-8 code page and back. Characters that code page cannot
    ''' hold are replaced by the encoder's fallback.
    ''' </summary>
    Function RemoveAccents(s As String) As String
        Dim intlEncoding As Encoding = Encoding.GetEncoding("iso-8859-8")
        Return intlEncoding.GetString(Encoding.Convert(Encoding.UTF8, intlEncoding, Encoding.UTF8.GetBytes(s)))
    End Function

    ''' <summary>
    ''' Runs procExe hidden with its output redirected and returns its standard output. When
    ''' standard error is redirected and not empty, its text is thrown as an Exception. Because both
    ''' streams are read to their end, the call returns only after the process closes them.
    ''' </summary>
    Function ExecuteAndWaitProcess(procExe As String, args As String, Optional RedirectStandardError As Boolean = True) As String
        Dim proc As New Process
        Dim StartInfo As New ProcessStartInfo(procExe, args)

        StartInfo.UseShellExecute = False
        StartInfo.CreateNoWindow = True
        StartInfo.RedirectStandardOutput = True
        StartInfo.RedirectStandardError = RedirectStandardError

        proc.StartInfo = StartInfo
        proc.Start()
        ' Standard output is read while standard error is, so a full output pipe cannot stop the
        ' process before it closes standard error.
        Dim output As Task(Of String) = proc.StandardOutput.ReadToEndAsync()

        If RedirectStandardError Then
            Using reader As StreamReader = proc.StandardError
                Dim standardError As String = reader.ReadToEnd()
                If standardError <> "" Then
                    Throw New Exception(standardError)
                End If
            End Using
        End If

        Using reader As StreamReader = proc.StandardOutput
            Return output.Result
        End Using
    End Function

#Region "Not Supported Characters Management"
    ''' <summary>
    ''' For each banned item present, the box is tinted, the item is removed, the UI thread sleeps
    ''' 300 ms and the colours are restored. Parent.Update forces a repaint before the sleep so the
    ''' tint is actually seen. Setting Text raises TextChanged; if this handler is attached there,
    ''' the nested call finds nothing left to remove.
    ''' </summary>
    Public Sub FilteredTextBoxEventHandler(sender As Object, e As EventArgs)
        Dim control As TextBox = CType(sender, TextBox)
        Dim originalColor = control.BackColor
        Dim originalFontColor = control.ForeColor

        For Each itemNotAllowed In m_NotSupportedItems
            If control.Text.Contains(itemNotAllowed) Then
                control.BackColor = Color.LightCoral
                control.ForeColor = Color.FromArgb(38, 38, 38)
                control.Parent.Update()

                control.Text = control.Text.Replace(itemNotAllowed, "")
                Sleep(300)

                control.BackColor = originalColor
                control.ForeColor = originalFontColor
                control.Parent.Update()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Substrings that FilteredTextBoxEventHandler strips from text boxes. "|" is also one of the
    ''' delimiters the parameter helpers split on.
    ''' </summary>
    Private m_NotSupportedItems As String() = {"|"}

#End Region

End Module
