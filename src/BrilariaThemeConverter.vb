' Lets designers and property grids show the theme as an expandable property and convert it to and
' from text. Conversion to text always yields the same word. Conversion from text only checks that
' the string has six comma-separated parts and then returns the shared BrilariaTheme.Instance,
' without applying any colour from the text.
Imports System.ComponentModel
Imports System.Globalization

Public Class BrilariaThemeConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function CanConvertTo(context As System.ComponentModel.ITypeDescriptorContext, destinationType As System.Type) As Boolean
        If destinationType Is GetType(String) Then
            Return True
        End If

        Return MyBase.CanConvertTo(context, destinationType)

    End Function

    Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object
        If destinationType Is GetType(String) Then
            Return ConvertToString(value)
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Function ConvertToString(value As Object) As String
        ' DirectCast throws InvalidCastException when value is not a BrilariaTheme; the cast
        ' result is not used.
        Dim theme As BrilariaTheme = DirectCast(value, BrilariaTheme)

        Return "Black"
    End Function

    Public Overrides Function CanConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, sourceType As System.Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If

        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
        If TypeOf value Is String Then
            Return ConvertFromString(value)
        End If

        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Function ConvertFromString(value As Object) As BrilariaTheme
        Dim str() As String = CStr(value).Split(","c)

        ' Only the count is checked: "a,b,c,d,e,f" passes, while a single word throws.
        If str.Length <> 6 Then
            Throw New ArgumentException("Exactly six (6) colors are needed")
        End If
        Try
            Return BrilariaTheme.Instance
        Catch ex As Exception
            ' Any failure creating the singleton surfaces as this ArgumentException, without the
            ' original message.
            Throw New ArgumentException("Could not convert the value")
        End Try
    End Function

    Public Overrides Function GetCreateInstanceSupported(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' propertyValues is ignored, so every designer edit yields the same singleton.
    ''' </summary>
    Public Overrides Function CreateInstance(context As System.ComponentModel.ITypeDescriptorContext, propertyValues As System.Collections.IDictionary) As Object
        Return BrilariaTheme.Instance
    End Function


End Class
