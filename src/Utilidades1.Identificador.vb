' Derives a short check code from the string member NumId and a key, and creates empty files.
' Cifras rearranges slices of NumId, may scale them by a matching multiplier, passes the result
' five times through Crypt with the key, then folds four characters of that into a zero-padded
' code chosen by nivel.
Imports System.Management

Partial Public Class Utilidades1

    Public Function Cifras(ByVal rec_aux As String, ByVal nivel As Integer) As String 'Retorna el Identificador completo a partir del Identificador Protegido
        Dim num1, num2, num3, num4, retorno As String
        Dim k1, k2, k3 As String

        ' For a 16-character NumId, num1 is characters 11-12 and num2 is characters 11-14, so
        ' retorno is 16 characters long.
        num1 = Left(Right(NumId, 6), 2)
        num2 = Right(Left(NumId, Len(NumId) - 2), Len(Left(NumId, Len(NumId) - 10)) - 2)
        k1 = Left(NumId, 4) & Left(num2, 2)
        k2 = Left(Right(NumId, 4), 2) & Right(num2, 2)
        k3 = Right(num1, 2)
        num3 = Right(NumId, 2) & Left(num1, 2)
        retorno = k1 & k2 & k3 & num3
        ' Only when the last four digits equal one of these eight values, each piece is multiplied
        ' by it and cut to its first two digits, giving 8 characters; for example, k3 "12" times
        ' 1071 is 12852, which keeps "12".
        If Val(Right(NumId, 4)) = 1071 Then
            retorno = Left((Val(k1) * 1071), 2) & Left((Val(k2) * 1071), 2) & Left((Val(k3) * 1071), 2) & Left((Val(num3) * 1071), 2)
        End If
        If Val(Right(NumId, 4)) = 3262 Then
            retorno = Left((Val(k1) * 3262), 2) & Left((Val(k2) * 3262), 2) & Left((Val(k3) * 3262), 2) & Left((Val(num3) * 3262), 2)
        End If
        If Val(Right(NumId, 4)) = 4042 Then
            retorno = Left((Val(k1) * 4042), 2) & Left((Val(k2) * 4042), 2) & Left((Val(k3) * 4042), 2) & Left((Val(num3) * 4042), 2)
        End If

        If Val(Right(NumId, 4)) = 5072 Then
            retorno = Left((Val(k1) * 5072), 2) & Left((Val(k2) * 5072), 2) & Left((Val(k3) * 5072), 2) & Left((Val(num3) * 5072), 2)
        End If
        If Val(Right(NumId, 4)) = 7192 Then
            retorno = Left((Val(k1) * 7192), 2) & Left((Val(k2) * 7192), 2) & Left((Val(k3) * 7192), 2) & Left((Val(num3) * 7192), 2)
        End If
        If Val(Right(NumId, 4)) = 8374 Then
            retorno = Left((Val(k1) * 8374), 2) & Left((Val(k2) * 8374), 2) & Left((Val(k3) * 8374), 2) & Left((Val(num3) * 8374), 2)
        End If
        If Val(Right(NumId, 4)) = 8976 Then
            retorno = Left((Val(k1) * 8976), 2) & Left((Val(k2) * 8976), 2) & Left((Val(k3) * 8976), 2) & Left((Val(num3) * 8976), 2)
        End If
        If Val(Right(NumId, 4)) = 2804 Then
            retorno = Left((Val(k1) * 2804), 2) & Left((Val(k2) * 2804), 2) & Left((Val(k3) * 2804), 2) & Left((Val(num3) * 2804), 2)
        End If
        Dim retorno1 As String
        Dim RecAux As String = ""

        RecAux = rec_aux
        ' With an empty key, retorno1 is never assigned here.
        If RecAux <> "" Then
            retorno1 = Crypt(Crypt(Crypt(Crypt(Crypt(retorno, RecAux), RecAux), RecAux), RecAux), RecAux)
        End If

        ' Each level pairs two characters' ASCII codes as digits; for example, "ABCD" at level 0
        ' gives 6566 + 6768 = 13334, which keeps "34". A nivel outside 0-3 leaves the Crypt output
        ' as is.
        Select Case nivel
            Case 0
                retorno1 = Val(Asc(Left(retorno1, 1)) & Asc(Mid(retorno1, 2, 1))) + Val(Asc(Mid(retorno1, 3, 1)) & Asc(Mid(retorno1, 4, 1)))
                retorno1 = Right(retorno1, 2)

            Case 1
                retorno1 = Val(Asc(Right(retorno1, 1)) & Asc(Mid(retorno1, 2, 1))) + Val(Asc(Mid(retorno1, 3, 1)) & Asc(Mid(retorno1, 4, 1)))
                retorno1 = Right(retorno1, 2)

            Case 2
                retorno1 = Val(Asc(Mid(retorno1, 3, 1)) & Asc(Left(retorno1, 1))) + Val(Asc(Right(retorno1, 1)) & Asc(Mid(retorno1, 2, 1)))
                retorno1 = Right(retorno1, 2)

            Case 3
                retorno1 = Val(Asc(Right(retorno1, 1)) & Asc(Left(retorno1, 1))) + Val(Asc(Mid(retorno1, 3, 1)) & Asc(Mid(retorno1, 2, 1)))
                retorno1 = Right(retorno1, 2)
        End Select

        ' A two-digit result such as "34" becomes "000034"; longer strings are not padded.
        If Len(retorno1) = 2 Then
            retorno1 = "0000" & retorno1
        ElseIf Len(retorno1) = 3 Then
            retorno1 = "000" & retorno1
        ElseIf Len(retorno1) = 4 Then
            retorno1 = "00" & retorno1
        End If

        Return retorno1
    End Function

    ''' <summary>
    ''' Returns False when the file was created and closed, and True when Create threw, so True
    ''' signals failure.
    ''' </summary>
    Function crearArchivo(ByVal nombre As String) As Boolean

        crearArchivo = False
        Try
            Dim file As IO.FileStream
            file = IO.File.Create(nombre)
            file.Close()
            file.Dispose()
        Catch ex As Exception
            crearArchivo = True
        End Try

    End Function

End Class
