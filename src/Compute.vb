''' <summary>
''' Converts between bit strings and a 64-symbol text code at six bits per character. BinaryToCode
''' cuts the bits into 6-bit groups, BinaryToInt turns each group into a value from 0 to 63, and
''' Code1 maps that value to one character. CodeToBinary runs the reverse path through Decode1 and
''' IntToBinary, which keeps the leading zeros. IsAlvezoOEM reads a title from OEM.ini under the
''' client path and compares it with a fixed name.
''' </summary>
Module Compute
    ' ----------------------------------------
    '
    '  translate binary string to netCode
    '
    ' ----------------------------------------

    Function BinaryToCode(ByVal lic As String, ByVal numCharsToTranslate As Int16) As String

        Dim netCode As String
        Dim i As Int32

        netCode = ""

        For i = 1 To numCharsToTranslate
            ' Each pass reads the leading six bits as a value from 0 to 63 and then drops them, so
            ' lic needs at least 6 × numCharsToTranslate characters or Substring throws; e.g.
            ' "000101" gives 5, which Code1 maps to "5".
            netCode = netCode + Code1(BinaryToInt(lic.Substring(0, 6)))
            lic = lic.Substring(6, lic.Length - 6)
        Next
        BinaryToCode = netCode
    End Function

    ' -------------------------------------
    ' reverse for Code -> Binary 
    ' -------------------------------------
    Function CodeToBinary(ByVal code As String, ByVal numCharsToTranslate As Int16) As String

        Dim bin As String
        Dim i As Int32

        bin = ""
        For i = 1 To numCharsToTranslate
            ' Each character expands to exactly six bits with leading zeros kept, so the result is
            ' 6 × numCharsToTranslate long and feeds back into BinaryToCode unchanged.
            bin = bin + IntToBinary(Decode1(code.Substring(0, 1)), 6)
            code = code.Substring(1, code.Length - 1)
        Next
        CodeToBinary = bin
    End Function

    ' -------------------------------------
    ' convert integer onto code char
    ' -------------------------------------
    Function Code1(ByVal int As Integer) As Char

        ' Maps 0–9 to the digits, 10 and 11 to character codes 40 and 41, 12–37 to 'A'–'Z' and
        ' 38–63 to 'a'–'z'.
        If int < 10 Then
            int = int + 48
        ElseIf int < 12 Then
            int = int + 30
        ElseIf int < 38 Then
            int = int + 53
        Else
            int = int + 59
        End If

        Code1 = Chr(int)
    End Function

    ' ---------------------------------------------------------------
    ' reverse for Code1
    '---------------------------------------------------------------
    Function Decode1(ByVal c As Char) As Integer
        Dim int As Integer

        int = Asc(c)
        ' Ranges are tested by character code in rising order, so codes 40 and 41 are caught
        ' before the digit range; e.g. 'B' (66) gives 13.
        If int < 42 Then
            int = int - 30
        ElseIf int < 58 Then
            int = int - 48
        ElseIf int < 91 Then
            int = int - 53
        Else
            int = int - 59
        End If

        Decode1 = int
    End Function

    ' ------------------------------------------
    ' convert binary onto integer
    ' ------------------------------------------
    Function BinaryToInt(ByVal str As String) As Integer
        Dim int As Integer
        int = 0

        While str.Length <> 0
            ' Reads the most significant bit first; any character other than "1" counts as 0, and
            ' an empty string gives 0.
            int = int * 2
            If str.Substring(0, 1) = "1" Then int = int + 1
            str = str.Substring(1, str.Length - 1)
        End While
        Return int
    End Function

    ' ------------------------------------------
    ' convert integer onto binary
    ' ------------------------------------------
    Function IntToBinary(ByVal num As Integer, ByVal length As Integer) As String

        Dim str As String
        Dim i As Integer

        str = ""
        ' Builds the low bits first and then reverses them, and bits above length are dropped;
        ' e.g. num 5 with length 6 builds "101000" and returns "000101".
        For i = length To 1 Step -1
            If num Mod 2 = 1 Then
                str = str + "1"
            Else
                str = str + "0"
            End If
            num = num \ 2
        Next
        Return Reverse(str)
    End Function


    ' ------------------------------------------
    ' reverse a string
    ' ------------------------------------------
    Function Reverse(ByVal a As String) As String

        Dim str As String
        Dim i As Int32

        str = ""
        For i = a.Length - 1 To 0 Step -1
            str = str + a.Substring(i, 1)
        Next

        Reverse = str
    End Function


    Public Function IsAlvezoOEM() As Boolean
        Dim companyName As String

        companyName = getStringFromIni("LICENSE", "TITLE", "TALLEREL", getClientPath() + "OEM\", "OEM.ini")
        ' The default TALLEREL applies when the key is missing, so the result is then False. The
        ' comparison ignores case.
        Return (companyName.ToUpper() = "SELVILIX")
    End Function

End Module
