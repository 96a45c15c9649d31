' Converts coded strings into dates and numbers, and maps text to and from index codes.
' ObtenerFecha is the only public date entry point: it hands its input to ParseDateValue. That
' method cuts the input into slices and sends each through NormalizeNumericParts.
' NormalizeNumericParts reads the slice from its right end into unit and tens slots, maps each
' slot through ResolveTokenValue, and combines the first two. DecodeCharCodes and
' EncodeCharIndices work in opposite directions over the same two lookup tables, which are chosen
' by the format argument. No state is shared between methods: everything passes through parameters
' and the NumericConstants and StringConstants stores.
Imports Microsoft.Win32
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Management
Imports Decryption
Partial Public Class Utilidades1
    ''' <summary>
    ''' Inserts one separator and then a second into the compact string by splicing its Left and
    ''' Right parts. It then splits on the first separator three times, taking a different element
    ''' each time for day, month and year. Because Right counts from the end, where the separators
    ''' land depends on the input length.
    ''' </summary>
    Private Function ParseCompactDate(ByVal fecha As String) As Date
        fecha = Left(fecha, NumericConstants.ReadInt32(6120)) & StringConstants.GetString(8765) & Right(fecha, NumericConstants.ReadInt32(6124))
        fecha = Left(fecha, NumericConstants.ReadInt32(6128)) & StringConstants.GetString(8768) & Right(fecha, NumericConstants.ReadInt32(6132))
        'Obtenemos el día, mes y año de la cadena para reconstruir la fecha
        Dim diaMsg As Integer = Split(fecha, StringConstants.GetString(8765), NumericConstants.ReadInt32(6136), CType(NumericConstants.ReadInt32(6140), CompareMethod))(NumericConstants.ReadInt32(6144))
        Dim mesMsg As Integer = Split(fecha, StringConstants.GetString(8765), NumericConstants.ReadInt32(6148), CType(NumericConstants.ReadInt32(6152), CompareMethod))(NumericConstants.ReadInt32(6156))
        Dim anyoMsg As Integer = Split(fecha, StringConstants.GetString(8765), NumericConstants.ReadInt32(6160), CType(NumericConstants.ReadInt32(6164), CompareMethod))(NumericConstants.ReadInt32(6168))
        ' The Date constructor throws ArgumentOutOfRangeException for an impossible combination,
        ' for example day 31 with month 4.
        Dim fechaMsg As Date = New Date(anyoMsg, mesMsg, diaMsg)
        Return fechaMsg
    End Function
    ''' <summary>
    ''' Returns an empty string when the text is not longer than the threshold or when the
    ''' upper-cased format matches neither case label. Otherwise it walks the text in fixed steps,
    ''' turns each chunk into a table position, and appends the character at that position.
    ''' </summary>
    Private Function DecodeCharCodes(ByVal texto As String, ByVal formato As String) As String
        Dim ret As String = ""
        Dim ch, i As Integer
        If Len(texto) > NumericConstants.ReadInt32(6172) Then
            Select Case UCase(formato)
                Case StringConstants.GetString(8241)
                    'Primer formato
                    For i = NumericConstants.ReadInt32(6188) To Len(texto) - NumericConstants.ReadInt32(6184) Step NumericConstants.ReadInt32(6212)
                        ' Val reads only the leading numeric part of the chunk and gives 0 for
                        ' non-numeric text. The offset is added as a Double, and CInt rounds to
                        ' the nearest even value on a tie. Mid throws ArgumentException if ch is
                        ' below 1, and returns an empty string if ch is past the end of the table.
                        ch = CInt(Val(Mid(texto, i + NumericConstants.ReadInt32(6192), NumericConstants.ReadInt32(6196))) + NumericConstants.ReadDouble(6200))
                        ret = ret & Mid(StringConstants.GetString(8775), ch, NumericConstants.ReadInt32(6208))
                    Next
                Case StringConstants.GetString(8666)
                    'Segundo formato
                    For i = NumericConstants.ReadInt32(6220) To Len(texto) - NumericConstants.ReadInt32(6216) Step NumericConstants.ReadInt32(6244)
                        ' Same steps as the first format, but against the second table with its
                        ' own offsets and step.
                        ch = CInt(Val(Mid(texto, i + NumericConstants.ReadInt32(6224), NumericConstants.ReadInt32(6228))) + NumericConstants.ReadDouble(6232))
                        ret = ret & Mid(StringConstants.GetString(8796), ch, NumericConstants.ReadInt32(6240))
                    Next
            End Select
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Maps each chunk of the text to its position in the lookup table chosen by the format, less
    ''' an offset. The numbers are concatenated with no separator between them.
    ''' </summary>
    Private Function EncodeCharIndices(ByVal texto As String, ByVal formato As String) As String
        Dim ret As String = ""
        Dim ch As String
        Dim i As Integer
        If Len(texto) > NumericConstants.ReadInt32(6248) Then
            Select Case UCase(formato)
                Case StringConstants.GetString(8241)
                    'Primer formato
                    For i = NumericConstants.ReadInt32(6264) To Len(texto) - NumericConstants.ReadInt32(6260) Step NumericConstants.ReadInt32(6288)
                        ch = Mid(texto, i + NumericConstants.ReadInt32(6268), NumericConstants.ReadInt32(6272))
                        ' InStr returns 0 when the chunk is not in the table, so an unknown
                        ' character yields 0 minus the offset rather than an error. The
                        ' CompareMethod cast selects binary or text comparison.
                        ret = ret & CStr(InStr(NumericConstants.ReadInt32(6276), StringConstants.GetString(8775), ch, CType(NumericConstants.ReadInt32(6280), CompareMethod)) - NumericConstants.ReadInt32(6284))
                    Next
                Case StringConstants.GetString(8666)
                    'Segundo formato
                    For i = NumericConstants.ReadInt32(6296) To Len(texto) - NumericConstants.ReadInt32(6292) Step NumericConstants.ReadInt32(6320)
                        ch = Mid(texto, i + NumericConstants.ReadInt32(6300), NumericConstants.ReadInt32(6304))
                        ret = ret & CStr(InStr(NumericConstants.ReadInt32(6308), StringConstants.GetString(8796), ch, CType(NumericConstants.ReadInt32(6312), CompareMethod)) - NumericConstants.ReadInt32(6316))
                    Next
            End Select
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Starts from a default string, which is what CDate parses whenever the input length does not
    ''' match. The first part is built from two slices and the second from one, each passed through
    ''' NormalizeNumericParts. The parts are joined with the same separators that ParseCompactDate
    ''' uses.
    ''' </summary>
    Private Function ParseDateValue(ByVal valor) As Date
        Dim fecha As String = StringConstants.GetString(8817)
        If Len(valor) = NumericConstants.ReadInt32(6324) Then
            fecha = NormalizeNumericParts(Mid(CStr(valor), NumericConstants.ReadInt32(6328), NumericConstants.ReadInt32(6332)) & Mid(CStr(valor), NumericConstants.ReadInt32(6336), NumericConstants.ReadInt32(6340)))
            fecha = fecha & StringConstants.GetString(8765) & NormalizeNumericParts(Mid(CStr(valor), NumericConstants.ReadInt32(6344), NumericConstants.ReadInt32(6348)))
            Dim dd As String = NormalizeNumericParts(Mid(CStr(valor), NumericConstants.ReadInt32(6352), NumericConstants.ReadInt32(6356)) & Mid(CStr(valor), NumericConstants.ReadInt32(6360), NumericConstants.ReadInt32(6364)))
            ' Pads the third part on the left when it is shorter than the required length.
            If Len(dd) < NumericConstants.ReadInt32(6368) Then dd = StringConstants.GetString(3305) & dd
            fecha = fecha & StringConstants.GetString(8768) & dd
        End If
        ' CDate parses according to the current culture and throws InvalidCastException when the
        ' string is not a valid date.
        Return CDate(fecha)
    End Function
    ''' <summary>
    ''' Callers receive the same exceptions as ParseDateValue.
    ''' </summary>
    Public Function ObtenerFecha(ByVal cadena) As Date
        Return ParseDateValue(cadena)
    End Function
    ''' <summary>
    ''' Each slot starts at a default digit string. The slots are then filled from the right end of
    ''' the trimmed, upper-cased text: unit 1, tens 1, unit 2 and so on, up to eight characters.
    ''' </summary>
    Private Function NormalizeNumericParts(ByVal texto As String) As String
        Dim dec1 As String = CStr(NumericConstants.ReadInt32(6376))
        Dim uni1 As String = CStr(NumericConstants.ReadInt32(6372))
        Dim dec2 As String = CStr(NumericConstants.ReadInt32(6384))
        Dim uni2 As String = CStr(NumericConstants.ReadInt32(6380))
        Dim dec3 As String = CStr(NumericConstants.ReadInt32(6392))
        Dim uni3 As String = CStr(NumericConstants.ReadInt32(6388))
        Dim dec4 As String = CStr(NumericConstants.ReadInt32(6400))
        Dim uni4 As String = CStr(NumericConstants.ReadInt32(6396))

        Dim txt As Object
        txt = UCase(Trim(texto))
        ' An empty or blank input makes i equal 0, and Mid then throws ArgumentException.
        Dim i As Integer = Len(txt)
        uni1 = Mid(txt, i, NumericConstants.ReadInt32(6404))
        i = i - NumericConstants.ReadInt32(6408)
        ' The empty Then branches end the walk as soon as the index reaches the stop value, so the
        ' remaining slots keep their defaults.
        If i = NumericConstants.ReadInt32(6412) Then
        Else
            dec1 = Mid(txt, i, NumericConstants.ReadInt32(6416))
            i = i - NumericConstants.ReadInt32(6420)
            If i = NumericConstants.ReadInt32(6424) Then
            Else
                uni2 = Mid(txt, i, NumericConstants.ReadInt32(6428))
                i = i - NumericConstants.ReadInt32(6432)
                If i = NumericConstants.ReadInt32(6436) Then
                Else
                    dec2 = Mid(txt, i, NumericConstants.ReadInt32(6440))
                    i = i - NumericConstants.ReadInt32(6444)
                    If i = NumericConstants.ReadInt32(6448) Then
                    Else
                        uni3 = Mid(txt, i, NumericConstants.ReadInt32(6452))
                        i = i - NumericConstants.ReadInt32(6456)
                        If i = NumericConstants.ReadInt32(6460) Then
                        Else
                            dec3 = Mid(txt, i, NumericConstants.ReadInt32(6464))
                            i = i - NumericConstants.ReadInt32(6468)
                            If i = NumericConstants.ReadInt32(6472) Then
                            Else
                                uni4 = Mid(txt, i, NumericConstants.ReadInt32(6476))
                                i = i - NumericConstants.ReadInt32(6480)
                                If i = NumericConstants.ReadInt32(6484) Then
                                Else
                                    dec4 = Mid(txt, i, NumericConstants.ReadInt32(6488))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Defaults go through the token map as well, so every slot ends up as a digit or as a
        ' token passed through unchanged.
        uni1 = ResolveTokenValue(uni1)
        dec1 = ResolveTokenValue(dec1)
        uni2 = ResolveTokenValue(uni2)
        dec2 = ResolveTokenValue(dec2)
        uni3 = ResolveTokenValue(uni3)
        dec3 = ResolveTokenValue(dec3)
        uni4 = ResolveTokenValue(uni4)
        dec4 = ResolveTokenValue(dec4)


        ' Only the first unit and tens slots make up the result. CDbl throws InvalidCastException
        ' if either slot still holds non-numeric text, and CStr formats the sum with the current
        ' culture.
        Return CStr(CDbl(uni1) + (CDbl(dec1) * NumericConstants.ReadDouble(6492)))
    End Function
    ''' <summary>
    ''' Select Case takes the first matching case, so the six named tokens are checked before the
    ''' range test. A token outside the two numeric bounds is returned unchanged, the padding string
    ''' maps to itself, and anything else becomes a fixed constant.
    ''' </summary>
    Private Function ResolveTokenValue(ByVal token As String) As String
        Dim s
        Select Case token
            Case StringConstants.GetString(4254)
                s = NumericConstants.ReadInt32(6508)
            Case StringConstants.GetString(8834)
                s = NumericConstants.ReadInt32(6520)
            Case StringConstants.GetString(8837)
                s = NumericConstants.ReadInt32(6532)
            Case StringConstants.GetString(8840)
                s = NumericConstants.ReadInt32(6544)
            Case StringConstants.GetString(8843)
                s = NumericConstants.ReadInt32(6556)
            Case StringConstants.GetString(8846)
                s = NumericConstants.ReadInt32(6568)
            Case Is < NumericConstants.ReadInt32(6572), Is > NumericConstants.ReadInt32(6584)
                s = token
            Case StringConstants.GetString(3305)
                s = StringConstants.GetString(3305)
            Case Else
                s = NumericConstants.ReadInt32(6612)
        End Select

        Return s

    End Function
    ''' <summary>
    ''' Returns True at the first character with a code above 255. For example, "Café" (é is 233)
    ''' gives False, while "€" (8364) gives True. An empty string gives False, and Nothing throws
    ''' NullReferenceException from ToCharArray.
    ''' </summary>
    Public Function ContainsUnicode(ByVal inputstr As String) As Boolean
        For Each ch As Char In inputstr.ToCharArray
            If Convert.ToInt32(ch) > 255 Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
