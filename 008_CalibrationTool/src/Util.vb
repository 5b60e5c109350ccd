' Converts between raw ADC counts and Mvv values with a fixed scale of 2^30 counts per 1000 Mvv.
' Also parses short strings: a trailing digit in a name and a dotted version number.
Imports System.Text.RegularExpressions
Module Util

    Private MVV_NUM_DIGITS_AFTER_DEC As Integer = 6
    Private K_CONV_ADC_MV As Double = (2 ^ 30) / 1000

    Public Function GetIndexFromName(ByVal Name As String) As Integer
        ' Only the last character is read, so "Channel12" yields 2; a non-digit ending makes CType
        ' throw.
        Return CType(Name.Substring(Name.Length - 1), Integer)
    End Function

    Public Function GetMvvFromAdc(ByVal AdcValue As Integer) As Double
        Return AdcValue / K_CONV_ADC_MV
    End Function

    Public Function GetMvvFromAdcAsString(ByVal AdcValue As Integer) As String
        Return FormatNumber(AdcValue / K_CONV_ADC_MV, MVV_NUM_DIGITS_AFTER_DEC)
    End Function

    Public Function GetAdcFromMvv(ByVal Mvv As Double) As Integer
        ' CInt rounds, so 1.0 gives 1073741.824 and then 1073742; results outside Integer range
        ' throw.
        Return CInt(Mvv * K_CONV_ADC_MV)
    End Function

    Public Function GetAdcFromMvvAsString(ByVal Mvv As Double) As String
        Return CInt(Mvv * K_CONV_ADC_MV)
    End Function

    Public Function IsDigitsOnly(ByVal text As String) As Boolean

        ' Spaces are accepted among digits, and an empty string fails.
        Return Regex.IsMatch(text, "^[0-9 ]+$")

    End Function

    Public Function GetVersionAsInt(ByVal Version As String) As Integer
        ' "1.10" and "11.0" both become 110.
        Version = Version.Replace(".", "")
        Return CInt(Version)
    End Function

End Module
