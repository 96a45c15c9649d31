' Encodes a string one character at a time. Each character's code is added to the code of a key
' character taken at a moving position, the sum is clamped and the matching character is appended
' to the result.
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Management
Imports Microsoft.VisualBasic.ControlChars
Partial Public Class Utilidades1

#Region " METODOS CIFRADO "


    Public Function Crypt(ByVal Inpu As String, ByVal CKey As String) As String
        Crypt = ""
        Dim Exponent As Int32 = 2
        ' Key positions start at 4 and are 1-based for Mid. CKey must be long enough for every
        ' position reached, since Asc of an empty Mid result fails.
        Dim KeyPosition As Double = 2 ^ Exponent

        For y As Int32 = 1 To Len(Inpu)
            ' When ContainsUnicode returns True, the input becomes the literal "utf8", while the
            ' loop bound stays at the original length.
            If ContainsUnicode(Inpu) = True Then
                Inpu = "utf8"
            End If
            Dim ResVar As Double = Asc(Mid(Inpu, y, 1)) + Asc(Mid(CKey, CInt(KeyPosition), 1))
            ' Sums under 128 become 128 and sums over 256 lose 256; for example, 65 + 66 = 131
            ' stays 131.
            If ResVar < 128 Then
                ResVar = 128
            End If
            If ResVar > 256 Then
                ResVar -= 256
            End If
            Crypt &= Chr(ResVar)
            KeyPosition += 4
            ' With Exponent 2 the position runs 4, 8 … 256. At 260 it passes 256, so Exponent
            ' becomes 3 and the position restarts at 8. Exponent stops rising at 9.
            If KeyPosition > 2 ^ (Exponent + 6) Then
                If Exponent = 2 Then
                    Exponent = 3
                ElseIf Exponent = 3 Then
                    Exponent = 4
                ElseIf Exponent = 4 Then
                    Exponent = 5
                ElseIf Exponent = 5 Then
                    Exponent = 6
                ElseIf Exponent = 6 Then
                    Exponent = 7
                ElseIf Exponent = 7 Then
                    Exponent = 8
                ElseIf Exponent = 8 Then
                    Exponent = 9
                End If
                KeyPosition = 2 ^ Exponent
            End If
        Next
    End Function

#End Region

End Class
