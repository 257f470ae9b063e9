Imports System.Text.RegularExpressions
Imports System.Text

''' <summary>
''' Obscures Credit Card numbers within logs and screens. This 
''' is required for PCI compliance.
''' </summary>
Friend Class PCICardMasker

#Region " Fields "

    ' The closing non-digit is only looked at, not taken, so it can open the next card number.
    Private Shared _cardMatchRegex As New Regex("\D[3|4|5|6](?:\d[ -]*?){13,18}(?=\D)")

#End Region

#Region " Public Shared Methods "

    ''' <summary>
    ''' Caters for all cards required in 6.4 of the PCI
    ''' Compliance pack (regex).
    ''' </summary>
    Public Shared Function CleanString(ByVal input As String) As String

        If String.IsNullOrEmpty(input) Then
            Return input
        End If

        ' We add a padding to do the starting case
        input = " " & input & " "

        ' We also remove the padding before return
        Dim masked As String = _cardMatchRegex.Replace(input, AddressOf SixDotFourReplacement)
        Return masked.Substring(1, masked.Length - 2)

    End Function

    ''' <summary>
    ''' Returns the input value with all credit card numbers obscured.
    ''' </summary>
    ''' <remarks>This implementation is to comply with PCI section 6.4</remarks>
    Friend Shared Function SixDotFourReplacement(ByVal match As Match) As String

        Dim currentMatchString As String = match.ToString
        Dim ccNumberOnly As Char() = currentMatchString.ToCharArray
        Dim stringBuffer As New StringBuilder
        Dim i, matchCount, matchDown, matchUp As Integer

        matchDown = -1

        ' Get the first position where 6 numbers appear from the start
        matchCount = 0
        For i = 0 To ccNumberOnly.GetUpperBound(0)
            If IsNumeric(ccNumberOnly(i)) Then
                matchCount += 1
            End If
            If matchCount > 6 Then
                matchDown = i
                Exit For
            End If
        Next

        matchUp = -1

        ' Get the first position where 4 numbers appear from the reverse
        matchCount = 0
        For i = ccNumberOnly.GetUpperBound(0) To 0 Step -1
            If IsNumeric(ccNumberOnly(i)) Then
                matchCount += 1
            End If
            If matchCount > 4 Then
                matchUp = i
                Exit For
            End If
        Next

        ' No match has been found thus far.
        If (matchDown < 0) Or (matchUp < 0) Then
            ' We return the original value.
            Return currentMatchString
        End If

        ' Loop through the down matchers and replacing everything 
        ' in between with 'x' :-)
        For i = matchDown To matchUp
            If IsNumeric(ccNumberOnly(i)) Then
                ccNumberOnly(i) = "x"c
            End If
        Next

        ' Build the buffer string for output
        For i = 0 To ccNumberOnly.GetUpperBound(0)
            stringBuffer.Append(ccNumberOnly(i))
        Next

        Return stringBuffer.ToString

    End Function

#End Region

End Class
