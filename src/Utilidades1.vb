' Reads licence data for one installation from a database through a ConexionBD connection. The
' rows are keyed by the disk number and procedure values given to the constructor. Each query
' joins fixed text from StringConstants with disco_num and Procedure after passing them through
' DecodeCharCodes. Date columns read back go through EncodeCharIndices and then ParseCompactDate.
' ObtenerFechaInicioLicencia and ObtenerFechaCaducidad call ObtenerTipoLic first, so the licence
' type picks which column they read. The constructor must run before any query method, because
' every query depends on _connection and the key fields it sets.
Imports System.Management
Imports System.Text
Imports Decryption

Partial Public Class Utilidades1
    Private Const LicenseTokenPrefix As String = "ZWTNMABCKL"
    Private Const LicenseTokenSuffix As String = "NQPADSMT2B"
    ''' <summary>
    ''' Assigned only in the constructor; every query method calls ConsultaBD_DataTableReader on it
    ''' and closes the returned reader itself.
    ''' </summary>
    Private _connection As ConexionBD
    Private _numId As String
    Private _extraSetting As String
#Region "Propiedades"
    Public Property disco_num As String = ""
    Public Property Procedure As String = ""
    Public Property procAzure As String = ""
    Public Property cod_tipo_programa As Integer = NumericConstants.ReadInt32(10056)
    Public Property tipo_programa As String = ""
    Public Property EstadoAz As Integer = NumericConstants.ReadInt32(10060)
    Public Property TipoLicAz As Integer
    Public Property ExpiryDateAz As Date
    ''' <summary>
    ''' Plain get/set over _numId with no validation and no link to the database fields.
    ''' </summary>
    Public Property NumId As String
        Get
            Return _numId
        End Get
        Set(value As String)
            _numId = value
        End Set
    End Property
#End Region
#Region "Studium Aplicación"
    ''' <summary>
    ''' Positional mapping: param1 goes to disco_num, param2 to Procedure, param3 to tipo_programa
    ''' and param4 to _extraSetting. No query runs here, so a bad connection only fails on the first
    ''' method call.
    ''' </summary>
    Public Sub New(ByVal _bd As ConexionBD, ByVal param1 As String, ByVal param2 As String, ByVal param3 As String, ByVal param4 As String)

        disco_num = param1
        Procedure = param2
        tipo_programa = param3
        _connection = _bd
        _extraSetting = param4

    End Sub

    ''' <summary>
    ''' Returns Now when the query finds no row, so callers cannot tell a missing record from an
    ''' installation made at this moment.
    ''' </summary>
    Public Function obtenerF_Instalacion() As Date
        Dim f_ult As Date = Now

        Dim reader As DataTableReader = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(8106) &
                                                                              DecodeCharCodes(disco_num, StringConstants.GetString(8193)) &
                                                                              StringConstants.GetString(8206) &
                                                                              DecodeCharCodes(Procedure, StringConstants.GetString(8193)) &
                                                                              StringConstants.GetString(516))

        ' Only the first row is used; any further rows are ignored.
        If reader.Read Then
            f_ult = ParseCompactDate(EncodeCharIndices(CStr(reader(StringConstants.GetString(8193))), StringConstants.GetString(8241)))
        End If
        reader.Close()
        Return f_ult
    End Function


    ''' <summary>
    ''' Issues two queries: one inside ObtenerTipoLic, and then one for the date column that the
    ''' returned type selects.
    ''' </summary>
    Public Function ObtenerFechaInicioLicencia() As Date
        Dim ret As Date = Now
        Dim campo As String = ""
        ' The integer licence type is turned into text so it can be compared with the string
        ' constants in the Case labels.
        Select Case CStr(ObtenerTipoLic())
            Case StringConstants.GetString(3305), StringConstants.GetString(4257)
                campo = StringConstants.GetString(8254)
            Case Else
                campo = StringConstants.GetString(8193)
        End Select

        Dim reader As DataTableReader = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(7183) &
                                                                              campo &
                                                                              StringConstants.GetString(8267) &
                                                                              DecodeCharCodes(disco_num, StringConstants.GetString(8193)) &
                                                                              StringConstants.GetString(8206) &
                                                                              DecodeCharCodes(Procedure, StringConstants.GetString(8193)) &
                                                                              StringConstants.GetString(516))

        ' Every row overwrites ret, so the last row wins. With no rows the result stays Now.
        While reader.Read
            Dim f_ult As String = CStr(reader(campo))
            f_ult = EncodeCharIndices(f_ult, StringConstants.GetString(8241))
            ' The parsed date is turned into text and back with CStr and CDate, so it passes
            ' through the current culture's date format on the way.
            f_ult = CStr(ParseCompactDate(f_ult))
            ret = CDate(f_ult)
        End While
        reader.Close()
        Return ret
    End Function

    Public Function ObtenerFechaCaducidad() As Date
        Dim ret As Date = Now
        Dim campo As String = ""
        Select Case CStr(ObtenerTipoLic())
            Case StringConstants.GetString(3305)
                campo = StringConstants.GetString(8328)
            Case StringConstants.GetString(4257)
                campo = StringConstants.GetString(8341)
            Case StringConstants.GetString(4260)
                campo = StringConstants.GetString(8354)
            Case Else
                campo = StringConstants.GetString(8193)
        End Select

        ' The fallback below runs only when the column name chosen by the Select is empty. Every
        ' branch assigns a StringConstants value.
        If campo <> "" Then
            Dim reader As DataTableReader = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(7183) &
                                                                                  campo &
                                                                                  StringConstants.GetString(8267) &
                                                                                  DecodeCharCodes(disco_num, StringConstants.GetString(8193)) &
                                                                                  StringConstants.GetString(8206) &
                                                                                  DecodeCharCodes(Procedure, StringConstants.GetString(8193)) &
                                                                                  StringConstants.GetString(516))

            While reader.Read
                Dim f_ult As String = CStr(reader(campo))
                f_ult = EncodeCharIndices(f_ult, StringConstants.GetString(8241))
                f_ult = CStr(ParseCompactDate(f_ult))
                ret = CDate(f_ult)
            End While
            reader.Close()
        Else
            ' This calls ObtenerTipoLic a second time through ObtenerFechaInicioLicencia. The
            ' expiry becomes the start date plus a fixed number of days.
            ret = ObtenerFechaInicioLicencia().AddDays(NumericConstants.ReadDouble(5980))
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the ReadInt32(5988) default when there is no row or when the stored value is too
    ''' short to contain a type.
    ''' </summary>
    Public Function ObtenerTipoLic() As Integer
        Dim ret As Integer = NumericConstants.ReadInt32(5988)
        Dim tipLic As String = ""
        Dim disco As String = DecodeCharCodes(disco_num, StringConstants.GetString(8193))
        Dim Proc As String = DecodeCharCodes(Procedure, StringConstants.GetString(8193))

        Dim TipoLic As DataTableReader = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(8367) &
                                                                               disco &
                                                                               StringConstants.GetString(8450) &
                                                                               Proc &
                                                                               StringConstants.GetString(516))

        If TipoLic.Read() Then
            ' IIf evaluates both of its branches before choosing. A DBNull column is replaced by a
            ' numeric default, which CStr then turns into text.
            tipLic = CStr(IIf(IsDBNull(TipoLic.Item(StringConstants.GetString(8481))), NumericConstants.ReadInt32(6016), TipoLic.Item(StringConstants.GetString(8481))))
        End If
        TipoLic.Close()
        ' The type is cut from a fixed offset and length inside the stored text, then mapped
        ' through EncodeCharIndices. CInt throws if the mapped text is not numeric.
        If tipLic.Length > NumericConstants.ReadInt32(6020) Then
            ret = CInt(EncodeCharIndices(tipLic.Substring(NumericConstants.ReadInt32(6024), NumericConstants.ReadInt32(6028)), StringConstants.GetString(8193)))
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The result depends only on whether the query returns at least one row. Unlike the other
    ''' queries, it concatenates disco_num and Procedure raw, without DecodeCharCodes.
    ''' </summary>
    Public Function ObtenerEmpeceComo() As Boolean
        Dim ret As Boolean = NumericConstants.ReadInt32(6032) <> 0
        Dim Nombre As String = disco_num & Procedure
        Dim reader As DataTableReader = _connection.ConsultaBD_DataTableReader(String.Concat(StringConstants.GetString(8494), Nombre, StringConstants.GetString(516)))
        While reader.Read()
            ret = NumericConstants.ReadInt32(6036) <> 0
        End While
        reader.Close()
        Return ret
    End Function

    ''' <summary>
    ''' tabla is upper-cased only for matching. If neither case matches, disco stays empty and the
    ''' query is built with empty segments. Here tabla, not the fixed constant, is passed as the
    ''' second argument to DecodeCharCodes.
    ''' </summary>
    Public Function numeroActual(ByVal tabla As String) As Integer
        Dim cadena As String = StringConstants.GetString(3305)
        Dim disco As String = ""
        Select Case UCase(tabla)
            Case StringConstants.GetString(8241)
                disco = StringConstants.GetString(8683)
            Case StringConstants.GetString(8666)
                disco = StringConstants.GetString(8694)
        End Select

        Dim reader As DataTableReader = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(7183) &
                                                                              disco &
                                                                              StringConstants.GetString(8713) &
                                                                              tabla &
                                                                              StringConstants.GetString(5477) &
                                                                              disco &
                                                                              StringConstants.GetString(8730) &
                                                                              DecodeCharCodes(disco_num, tabla) &
                                                                              StringConstants.GetString(8743) &
                                                                              disco &
                                                                              StringConstants.GetString(8756) &
                                                                              DecodeCharCodes(Procedure, tabla) &
                                                                              StringConstants.GetString(516))
        While reader.Read()
            ' The value is read by column ordinal rather than by name. The last row wins; with no
            ' rows cadena keeps its initial constant.
            cadena = CStr(reader.Item(NumericConstants.ReadInt32(6104)))
        End While
        reader.Close()
        ' Val reads only the leading numeric part and returns 0 when there is none. For example,
        ' "12abc" gives 12 and "abc" gives 0. CInt then rounds any fraction.
        Return CInt(Val(cadena))
    End Function
    ''' <summary>
    ''' Builds the key as day, then month, then the last ReadInt32(6108) characters of the year. Day
    ''' and month are prefixed with a constant when their length equals the ReadInt32 thresholds,
    ''' which keeps the segments at a fixed width.
    ''' </summary>
    Private Function BuildDateKey(ByVal f As Date) As String
        Dim Dia As String = CStr(f.Day)
        Dim Mes As String = CStr(f.Month)
        Dim agno As String = Right(CStr(Year(f)), NumericConstants.ReadInt32(6108))

        Dia = CStr(IIf(Len(Dia) = NumericConstants.ReadInt32(6112), StringConstants.GetString(3305) & Dia, Dia))
        Mes = CStr(IIf(Len(Mes) = NumericConstants.ReadInt32(6116), StringConstants.GetString(3305) & Mes, Mes))
        Return Dia & Mes & agno
    End Function


#End Region

End Class
