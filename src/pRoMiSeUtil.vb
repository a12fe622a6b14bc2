Imports System.Globalization

Namespace Global.pRoMiSeUtil
    Public Class pRoMiSeUtil
        ''' <summary>
        ''' Characters that the voucher number's encryption shifts; any other character is kept as it is.
        ''' </summary>
        Private Const ENCRYPT_CHARACTERS As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Private Const LEN_SECURITYCODE As Integer = 5

        Public Shared Function FormatDateForMySQL(ByVal dateValue As Date) As String
            Return "'" & dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Shared Function FormatDateTimeForMySQL(ByVal dateTimeValue As DateTime) As String
            Return "'" & dateTimeValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Shared Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            Return Replace(Replace(text, "\", "\\"), "'", "''")
        End Function

        ''' <summary>
        ''' Five-digit security code of the upper-cased plain text, followed by the text with each letter and
        ''' digit shifted by its position.
        ''' </summary>
        Public Shared Function ReturnpRoMiSeEnCryptString(ByVal plainText As String) As String
            plainText = UCase(plainText)
            Return SecurityCode(plainText) & ShiftCharacters(plainText, 1)
        End Function

        ''' <summary>
        ''' True with the plain text in resultText when the security code fits the rest; else False with an
        ''' error text there.
        ''' </summary>
        Public Shared Function IsValidpRoMiSeEnCryptString(ByVal encryptText As String, ByRef resultText As String) As Boolean
            If Len(encryptText) <= LEN_SECURITYCODE Then
                resultText = "Encrypted text is too short."
                Return False
            End If
            Dim plainText As String = ShiftCharacters(Mid(encryptText, LEN_SECURITYCODE + 1), -1)
            If SecurityCode(plainText) <> Mid(encryptText, 1, LEN_SECURITYCODE) Then
                resultText = "Security code does not match."
                Return False
            End If
            resultText = plainText
            Return True
        End Function

        ''' <summary>
        ''' Position-weighted sum of the character codes modulo the prime 99991, so one changed character
        ''' always changes the code.
        ''' </summary>
        Private Shared Function SecurityCode(ByVal plainText As String) As String
            Dim sum As Long = 0
            For i As Integer = 0 To plainText.Length - 1
                sum = (sum + (i + 1) * AscW(plainText(i))) Mod 99991
            Next
            Return sum.ToString("00000", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ShiftCharacters(ByVal text As String, ByVal direction As Integer) As String
            Dim chars() As Char = text.ToCharArray()
            Dim n As Integer = ENCRYPT_CHARACTERS.Length
            For i As Integer = 0 To chars.Length - 1
                Dim k As Integer = ENCRYPT_CHARACTERS.IndexOf(chars(i))
                If k >= 0 Then
                    chars(i) = ENCRYPT_CHARACTERS((((k + direction * (i * 7 + 11)) Mod n) + n) Mod n)
                End If
            Next
            Return New String(chars)
        End Function
    End Class
End Namespace
