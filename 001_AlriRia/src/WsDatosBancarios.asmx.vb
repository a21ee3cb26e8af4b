Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Globalization

Public Class WsDatosBancarios

  Public Function IsValidSpanishIBAN(iban As String) As Boolean
    iban = iban.Replace(" ", "")
    If (iban.Length <> 24) Then
      Return False
    End If
    If (iban.StartsWith("ES") = False) Then
      Return False
    End If

    iban = iban.Substring(4) + iban.Substring(0, 4)
    ' Replace A = 10, B = 11, ... Z = 35
    For i As Integer = 0 To iban.Length - 1
      If Char.IsLetter(iban(i)) Then
        iban = iban.Remove(i, 1).Insert(i, (Asc(iban(i)) - 55).ToString())
      End If
    Next

    ' A 24-character IBAN becomes 26 digits here, which fits in a Decimal. Any other character
    ' left makes the IBAN invalid.
    Dim ibanValue As Decimal
    If Not Decimal.TryParse(iban, NumberStyles.None, CultureInfo.InvariantCulture, ibanValue) Then
      Return False
    End If
    If (ibanValue Mod 97) = 1 Then
      Return True
    End If

    Return False
  End Function

  Public Function GenerateSpanishIBAN(bankAccountNumber As String) As String
    bankAccountNumber = bankAccountNumber.Replace("-", "").Trim()
    If (bankAccountNumber.Length <> 20) Then
      Return "ERROR: La cuenta bancaria no tiene los 20 dígitos necesarios"
    End If
    ' "1428" is "ES" under the letter mapping A=10 … Z=35, appended with "00" in place of the
    ' check digits.
    Dim checkDigits As String = GetIbanCheckDigits("1428", bankAccountNumber)
    If checkDigits.StartsWith("ERROR") Then
      Return checkDigits
    End If
    Return "ES" & checkDigits & bankAccountNumber
  End Function

  Private Function GetIbanCheckDigits(countryCode As String, bankAccountNumber As String) As String
    ' Here, we calculate the checksum
    Try
      ' First we get an array of integers from the bankAccountNumber
      ' We have to append the country code and zeros to the end of the bank account number
      Dim bankAccountArray As Integer() = Array.ConvertAll(Of Char, Integer) _
        ((bankAccountNumber & countryCode & "00").ToCharArray(), _
         Function(c) Integer.Parse(c.ToString()))

      ' Now, we apply modulo 97 to the integer array
      ' reference: Modulo operation can be applied with successive partial data
      ' ((A * 10 + B) mod 97) * 10 + C) mod 97 == (A B C) mod 97
      Dim current As Integer = 0
      For i As Integer = 0 To bankAccountArray.Length - 1
        ' current stays below 97, so this never overflows Integer.
        current = ((current * 10) + bankAccountArray(i)) Mod 97
      Next

      ' current is 0 to 96, so the result is 2 to 98. For example, current 95 gives 3, returned as
      ' "03".
      Dim result As Integer = 98 - current
      If (result < 10) Then
        Return "0" & result.ToString()
      End If
      Return result.ToString()
    Catch ex As Exception
      Return "ERROR: La cuenta bancaria no es correcta"
    End Try
  End Function

End Class
