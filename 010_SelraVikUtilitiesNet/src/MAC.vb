' Normalizes MAC address text into six uppercase hex pairs separated by colons, then checks the
' result with an anchored regex. The input length picks the rewrite: 12 characters (bare hex), 14
' (three groups of four with two separators) or 17 (pairs separated by colons or dashes).
' ConvertMAC rewrites the caller's variable and returns whether it is valid. FormatMAC leaves its
' argument alone and returns the normalized text, or an empty string when invalid. Both write
' trace and debug output to one shared class logger.
Imports NLog
Imports System.Text.RegularExpressions

Public Class MAC
    Private Shared logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' This function converts string MAC Address to a unified format
    ''' and returns true, if the MAC Address is valid, else it returns false.
    ''' </summary>
    ''' <param name="MACAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertMAC(ByRef MACAddress As String) As Boolean
        ' Takes its argument ByRef, so the caller's variable keeps the rewritten text even when
        ' validation then fails. A Nothing argument raises NullReferenceException at the Length
        ' check.
        logger.Trace("entering method")

        Dim MACRegex As Regex
        Dim pattern As String
        Dim isValid As Boolean = False
        Dim sb As String = String.Empty

        logger.Debug("Checking string ""{0}""", MACAddress)

        ' Any length other than 12, 14 or 17 skips every branch and reaches the regex unchanged,
        ' where it cannot match because the pattern needs exactly 17 characters.
        Select Case (MACAddress.Length - 12)
            Case 0 ' Could be pure hex string without colon format
                logger.Debug("Length is 12. Could be a pure hex string. Add colons for further verification")

                ' Index runs 0, 2, 4, 6, 8, giving five pairs with trailing colons; the sixth pair
                ' comes from index 10. Example: "001a2b3c4d5e" becomes "00:1A:2B:3C:4D:5E".
                For index As Integer = 0 To 8 Step 2
                    sb = sb + MACAddress.Substring(index, 2) + ":"
                Next

                sb &= MACAddress.Substring(10, 2)
                MACAddress = sb.ToUpper
                logger.Debug("Converted to {0}", MACAddress)
            Case 2 ' Could be typical CISCO Format
                logger.Debug("Length is 14. Could be typical Cisco formatting. Convert to default format for further verification")
                ' The characters at positions 4 and 9 are dropped whatever they are. Example:
                ' "001a.2b3c.4d5e" becomes "00:1A:2B:3C:4D:5E".
                sb = MACAddress.Substring(0, 2) + ":"
                sb = sb + MACAddress.Substring(2, 2) + ":"
                sb = sb + MACAddress.Substring(5, 2) + ":"
                sb = sb + MACAddress.Substring(7, 2) + ":"
                sb = sb + MACAddress.Substring(10, 2) + ":"
                sb &= MACAddress.Substring(12, 2)
                MACAddress = sb.ToUpper
                logger.Debug("Converted to {0}", MACAddress)
            Case 5 ' Could be default format
                logger.Debug("Length is 17. Could be default MAC Address format")

                MACAddress = MACAddress.Replace("-", ":")
                ' Uppercasing happens only if a colon is present. Text without colons stays as it
                ' is and fails the regex in any case.
                If MACAddress.Contains(":") Then
                    MACAddress = MACAddress.ToUpper
                    logger.Debug("Converted to {0}", MACAddress)
                End If
        End Select

        ' Validate string and return result
        pattern = "^([0-9A-F][0-9A-F]:){5}([0-9A-F][0-9A-F])$"
        MACRegex = New Regex(pattern)

        logger.Debug("Using RegEx ""{0}"" for verification", MACRegex.ToString)

        If MACRegex.IsMatch(MACAddress) Then
            logger.Debug("MAC Address is valid")
            isValid = True
        Else
            logger.Debug("MAC Address is not valid")
            isValid = False
        End If

        logger.Trace("leaving method")
        Return isValid
    End Function

    ''' <summary>
    ''' This function converts string MAC Address to a unified format
    ''' and returns an empty string, if the input was invalid.
    ''' </summary>
    ''' <param name="MacAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatMAC(MacAddress As String) As String
        ' Works like ConvertMAC, but takes its argument by value and reports failure as
        ' String.Empty instead of False.
        logger.Trace("entering method")
        Dim isValid As Boolean
        Dim pattern As String
        Dim sb As String = String.Empty
        Dim result As String

        logger.Debug("Checking supplied string ""{0}""", MacAddress)

        Select Case (MacAddress.Length - 12)
            Case 0 ' Could be pure hex string without colon format
                logger.Debug("Length is 12. Could be a pure hex string. Add colons for further verification")

                For index As Integer = 0 To 8 Step 2
                    sb = sb + MacAddress.Substring(index, 2) + ":"
                Next

                sb &= MacAddress.Substring(10, 2)
                result = sb.ToUpper
                logger.Debug("Converted to {0}", result)
            Case 2 ' Could be typical CISCO Format
                logger.Debug("Length is 14. Could be typical Cisco formatting. Convert to default format for further verification")
                sb = MacAddress.Substring(0, 2) + ":"
                sb = sb + MacAddress.Substring(2, 2) + ":"
                sb = sb + MacAddress.Substring(5, 2) + ":"
                sb = sb + MacAddress.Substring(7, 2) + ":"
                sb = sb + MacAddress.Substring(10, 2) + ":"
                sb &= MacAddress.Substring(12, 2)
                result = sb.ToUpper
                logger.Debug("Converted to {0}", result)
            Case 5 ' Could be default format
                logger.Debug("Length is 17. Could be default MAC Address format")

                ' Unlike ConvertMAC, this branch uppercases without checking for colons. The regex
                ' then rejects any separator other than a colon.
                sb = MacAddress.Replace("-", ":")

                result = sb.ToUpper
                logger.Debug("Converted to {0}", MacAddress)
            ' Assigning result here gives it a value on every path before the IsMatch call.
            Case Else
                logger.Debug("Unable to interpret supplied string {0}. Returning empty string", MacAddress)
                result = String.Empty
        End Select

        ' Validate string and return result
        pattern = "^([0-9A-F][0-9A-F]:){5}([0-9A-F][0-9A-F])$"
        isValid = Regex.IsMatch(result, pattern)
        logger.Debug("Using RegEx pattern ""{0}"" for verification", pattern)

        If isValid Then
            logger.Debug("MAC Address is valid.")
        Else
            logger.Debug("MAC Address is not valid. Reset to empty string.")
            ' Text that was reformatted but is invalid, such as a 12-character string containing
            ' non-hex letters, is discarded rather than returned.
            result = String.Empty
        End If

        logger.Debug("Returning string ""{0}""", result)
        logger.Trace("leaving method")
        Return result
    End Function
End Class
