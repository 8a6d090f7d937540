Imports Microsoft.VisualBasic
''' <summary>
''' Converts between byte counts and short text such as "1.50 MB", using powers of 1024 for every
''' unit.
''' </summary>
Public Class clsFileSize

    Private Const ONE_KB As Double = 1024
    Private Const ONE_MB As Double = 1024 * 1024
    Private Const ONE_GB As Double = 1024 * 1024 * 1024
    ''' <summary>
    ''' 1024 to the fourth power is 1,099,511,627,776, beyond Integer range, so one factor is made
    ''' Double before multiplying.
    ''' </summary>
    Private Const ONE_TB As Double = 1024 * 1024 * 1024 * CDbl(1024)
    Private Const ONE_PB As Double = ONE_TB * 1024
    Private Const ONE_EB As Double = ONE_PB * 1024
    Private Const ONE_ZB As Double = ONE_EB * 1024
    Private Const ONE_YB As Double = ONE_ZB * 1024
    Private Const ONE_BYTE_S As String = "bytes"
    Private Const ONE_KB_S As String = "KB"
    Private Const ONE_MB_S As String = "MB"
    Private Const ONE_GB_S As String = "GB"
    Private Const ONE_TB_S As String = "TB"
    Private Const ONE_PB_S As String = "PB"
    Private Const ONE_EB_S As String = "EB"
    Private Const ONE_ZB_S As String = "ZB"
    Private Const ONE_YB_S As String = "YB"

    ''' <summary>
    ''' Reads text such as "1.5 MB" as a number, a space and a unit, giving 1.5 * 1048576 = 1572864.
    ''' Returns -1 when the first part is not numeric, which includes an empty string.
    ''' </summary>
    Public Shared Function FormatBytesToNumber(ByVal strFileSize As String) As Double
        Dim strPart() As String
        Dim iReturn As Double = -1

        strPart = Split(strFileSize, " ")

        If IsNumeric(strPart(0)) Then
            iReturn = CDbl(strPart(0))
        End If

        If IsNumeric(strPart(0)) And strPart.Length > 1 Then
            ' Units are matched as case-insensitive substrings of the second part, in this order.
            ' An unknown or missing unit leaves the number unscaled, and two spaces before the
            ' unit leave part 1 empty, so nothing matches.
            If InStr(strPart(1), ONE_BYTE_S, CompareMethod.Text) > 0 Then
                iReturn *= 1
            ElseIf InStr(strPart(1), ONE_KB_S, CompareMethod.Text) > 0 Then
                iReturn *= ONE_KB
            ElseIf InStr(strPart(1), ONE_MB_S, CompareMethod.Text) > 0 Then
                iReturn *= ONE_MB
            ElseIf InStr(strPart(1), ONE_GB_S, CompareMethod.Text) > 0 Then
                iReturn *= ONE_GB
            ElseIf InStr(strPart(1), ONE_TB_S, CompareMethod.Text) > 0 Then
                iReturn *= ONE_TB
            ElseIf InStr(strPart(1), ONE_PB_S, CompareMethod.Text) > 0 Then
                iReturn *= ONE_PB
            ElseIf InStr(strPart(1), ONE_EB_S, CompareMethod.Text) > 0 Then
                iReturn *= ONE_EB
            ElseIf InStr(strPart(1), ONE_ZB_S, CompareMethod.Text) > 0 Then
                iReturn *= ONE_ZB
            ElseIf InStr(strPart(1), ONE_YB_S, CompareMethod.Text) > 0 Then
                iReturn *= ONE_YB
            End If
        End If

        Return iReturn

    End Function

    ' Return a nicely formatted string that tells
    ' how many bytes, KB, MB and so on a size is.
    Public Shared Function FormatBytes(ByVal num_bytes As Double) _
        As String
        Dim result As String

        ' Each unit is used up to 999 of it, so 1000 bytes already show as "0.98 KB" (1000 /
        ' 1024). Anything above 999 ZB is shown in YB.
        If num_bytes <= 999 Then
            ' Zero and negative sizes also land here, rounded to a whole number.
            result = Format(num_bytes, "0") & " bytes"
        ElseIf num_bytes <= 999 * ONE_KB Then
            result = ThreeNonZeroDigits( _
                num_bytes / ONE_KB) & " KB"
        ElseIf num_bytes <= 999 * ONE_MB Then
            result = ThreeNonZeroDigits( _
                num_bytes / ONE_MB) & " MB"
        ElseIf num_bytes <= 999 * ONE_GB Then
            result = ThreeNonZeroDigits( _
                num_bytes / ONE_GB) & " GB"

        ElseIf num_bytes <= 999 * ONE_TB Then
            result = ThreeNonZeroDigits( _
                num_bytes / ONE_TB) & " TB"
        ElseIf num_bytes <= 999 * ONE_PB Then
            result = ThreeNonZeroDigits( _
                num_bytes / ONE_PB) & " PB"

        ElseIf num_bytes <= 999 * ONE_EB Then
            result = ThreeNonZeroDigits( _
                num_bytes / ONE_EB) & " EB"
        ElseIf num_bytes <= 999 * ONE_ZB Then
            result = ThreeNonZeroDigits( _
                num_bytes / ONE_ZB) & " ZB"
        Else
            result = ThreeNonZeroDigits( _
                num_bytes / ONE_YB) & " YB"
        End If

        Return result
    End Function

    ' Display a number with three significant digits.
    Private Shared Function ThreeNonZeroDigits( _
        ByVal value As Double) As String
        ' Receives values from about 0.98 to 999 and keeps three significant digits in every band:
        ' 123.4 gives "123", 12.34 gives "12.3" and 1.234 gives "1.23"; CInt rounds halves to
        ' even.
        If value >= 100 Then
            ' No digits after the decimal.
            Return Format(CInt(value))
        ElseIf value >= 10 Then
            ' One digit after the decimal.
            Return Format(value, "0.0")
        Else
            ' Two digits after the decimal.
            Return Format(value, "0.00")
        End If
    End Function
End Class
