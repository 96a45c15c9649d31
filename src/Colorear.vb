' Turns colors stored as text in the form "Color_R_G_B" into System.Drawing.Color values, and
' keeps per-table settings in a "config" table reached over an OleDb connection. The constructor
' stores the connection, the disk and procedure names and the calling table name, and then checks
' or registers that table in config right away. Disk and procedure names are joined into the keys
' that several queries use. Each color property parses its raw text again on every read and
' returns a fixed color whenever parsing fails. ObtenerIndicecol and AumentarIndicecol read and
' raise a per-key coloring index, and the restriction methods match config rows on the table
' name's prefix.
Imports OleDb
Imports System.Drawing
Imports System.Text.RegularExpressions

Public Class Colorear
    ''' <summary>
    ''' Raw color texts, one per property below. In the shown code only ObtenerColoresListaCampos
    ''' assigns them, so until it runs each property returns its fallback color.
    ''' </summary>
    Dim ColorPadre, colorHijo, colorNieto, colorBisnieto, ColorFondoTextBox, ColorFondoBoton, ColorLetra, ColorZoom1, ColorZoom2 As String
    Dim ColorZoom3, ColorZoom4, ColorBarras, ColorFoco, ColorResaltado, ColorMarcoBoton, ColorLetraBoton, ColorFondoGrid As String
    Dim ColorCabeceraGrid, ColorFondoLista, ColorLetraBotonPanel, ColorFocoGrid As String
    ''' <summary>
    ''' Filled by VerificarLongitud. Entries are appended, so the same value can appear more than
    ''' once.
    ''' </summary>
    Dim ListaTodasTablas As New List(Of String)
    Dim Conexion As OleDb.OleDbConnection
    ''' <summary>
    ''' discobd and tablabd are always concatenated with no separator to build config keys. For
    ''' example, "C" and "ventas" give "Cventas", and ObtenerIndicecol then looks up
    ''' "Cventasindicepodercolorear".
    ''' </summary>
    Dim discobd, tablabd As String
    Dim indicecol As Long
    Dim colorcampo3, colorcampo4 As String
    ''' <summary>
    ''' The caller's table name. Queries use it whole in VeriAgregarListaTablasArbol, and elsewhere
    ''' only the part before the first underscore.
    ''' </summary>
    Dim NombreTablaOrigen As String

    ''' <summary>
    ''' The order matters: the fields must be set before VeriAgregarListaTablasArbol runs, because
    ''' it reads Conexion and NombreTablaOrigen. Building an instance therefore queries the database
    ''' and may insert a row.
    ''' </summary>
    Public Sub New(ByVal Conexion As OleDb.OleDbConnection, ByVal disco As String, ByVal proc As String, llamador As String)
        NombreTablaOrigen = llamador
        Me.Conexion = Conexion
        discobd = disco
        tablabd = proc
        Restriccionagregar = VeriAgregarListaTablasArbol()

    End Sub
    ''' <summary>
    ''' VB runs field initializers before the constructor body, so this False is replaced by the
    ''' result the constructor assigns.
    ''' </summary>
    Private Restriccionagregar As Boolean = False
    ''' <summary>
    ''' The text splits on "_" into a prefix and three parts. Parts 1 to 3 are red, green and blue,
    ''' so "Color_70_130_180" gives RGB 70,130,180. A Nothing field, a text with fewer parts, a
    ''' non-numeric part or a part outside 0..255 throws, and the catch returns the fallback color.
    ''' The other color properties work the same way and differ only in the field they read and
    ''' their fallback.
    ''' </summary>
    Public ReadOnly Property ObtenerColorPadre() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorPadre, "_", -1, CompareMethod.Binary)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.WhiteSmoke
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorHijo() As Color

        Get
            Try
                Dim coloresstring() As String
                ' The compare mode only matters for letter delimiters, so splitting on "_" with
                ' the default mode gives the same result as the Binary form used in
                ' ObtenerColorPadre.
                coloresstring = Split(colorHijo, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Gray
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorNieto() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(colorNieto, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.DarkGray
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorBisNieto() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(colorBisnieto, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.WhiteSmoke
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorTextBox() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorFondoTextBox, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.White
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorFondoBoton() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorFondoBoton, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.White
            End Try
        End Get
    End Property
    Public ReadOnly Property Obtenercolorletra() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorLetra, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Black
            End Try
        End Get
    End Property

    Public ReadOnly Property ObtenercolorZoom1() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorZoom1, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Gray
            End Try
        End Get
    End Property

    Public ReadOnly Property ObtenercolorZoom2() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorZoom2, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Gray
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorZoom3() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorZoom3, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Gray
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorZoom4() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorZoom4, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Gray
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenerColor_Barras() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorBarras, "_", -1, CompareMethod.Binary)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Gray
            End Try
        End Get
    End Property


    Public ReadOnly Property ObtenerColor_Foco() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorFoco, "_", -1, CompareMethod.Binary)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Yellow
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenerColor_Resalto() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorResaltado, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Yellow
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenerColor_MarcoBoton() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorMarcoBoton, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Silver
            End Try
        End Get
    End Property

    Public ReadOnly Property ObtenerColor_Letra_Boton() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorLetraBoton, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Black
            End Try
        End Get
    End Property

    Public ReadOnly Property ObtenerColor_Cabecera_Grid() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorCabeceraGrid, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Black
            End Try
        End Get
    End Property

    Public ReadOnly Property ObtenerColor_Fondo_Grid() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorFondoGrid, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Black
            End Try
        End Get
    End Property

    Public ReadOnly Property ObtenerColor_Fondo_Lista() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorFondoLista, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.White
            End Try
        End Get
    End Property

    Public ReadOnly Property ObtenerColor_Color_Letra_Boton_Panel() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorLetraBotonPanel, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.Black
            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenerColor_Color_Foco_Grid() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(ColorFocoGrid, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.White
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The two campo colors read fields that are filled from the colorcampo3 and colorcampo4
    ''' columns, and they fall back to white.
    ''' </summary>
    Public ReadOnly Property ObtenerColor_Campo3() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(colorcampo3, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.White
            End Try
        End Get
    End Property

    Public ReadOnly Property ObtenerColor_Campo4() As Color

        Get
            Try
                Dim coloresstring() As String
                coloresstring = Split(colorcampo4, "_", -1)
                Return (Color.FromArgb(CInt(coloresstring(1)), CInt(coloresstring(2)), CInt(coloresstring(3))))
            Catch ex As Exception
                Return Color.White
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Works out the index in up to two steps. First it picks a default from words in the
    ''' connection's DataSource. Then the config row keyed by disk, procedure and
    ''' "indicepodercolorear" overrides that default when it exists and holds a whole number.
    ''' </summary>
    Public Function ObtenerIndicecol() As Integer

        Dim indice As Integer
        Dim sqllocal As String
        Dim reader As DataTableReader = Nothing

        ' The checks run in this order and each match overwrites the last one, so the last
        ' matching word wins. For example, "muyfacil" also contains "facil" but ends at 48, and
        ' "superhipergiga" also contains "super", "giga" and "hipergiga" but ends at 384. If no
        ' word matches, the index stays 8.
        indice = 8
        If Conexion.DataSource.Contains("dificil") Then indice = 16
        If Conexion.DataSource.Contains("muydificil") Then indice = 12
        If Conexion.DataSource.Contains("normal") Then indice = 24
        If Conexion.DataSource.Contains("facil") Then indice = 32
        If Conexion.DataSource.Contains("muyfacil") Then indice = 48
        If Conexion.DataSource.Contains("ultrafacil") Then indice = 64
        If Conexion.DataSource.Contains("super") Then indice = 96
        If Conexion.DataSource.Contains("mega") Then indice = 128
        If Conexion.DataSource.Contains("giga") Then indice = 192
        If Conexion.DataSource.Contains("hipergiga") Then indice = 256
        If Conexion.DataSource.Contains("superhipergiga") Then indice = 384

        Try

            ' Single quotes in the key parts are doubled so they stay inside the SQL string
            ' literal.
            sqllocal = "select Valor from config where Item='" & Replace(discobd, "'", "''") & Replace(tablabd, "'", "''") & "indicepodercolorear'"
            Dim adapter As New OleDbDataAdapter(sqllocal, Conexion)
            Dim table As New DataTable()
            ' Fill opens and closes the connection itself when the connection is closed, so this
            ' read does not require Conexion to be open.
            adapter.Fill(table)
            reader = table.CreateDataReader
            ' If the row is missing, the DataSource-based value stands. If Valor cannot convert to
            ' Integer, the exception is swallowed before the assignment, so the earlier value also
            ' stands.
            If reader.Read Then indice = CType(reader.GetValue(0), Integer)

        Catch ex As Exception
        End Try
        If reader Is Nothing = False Then
            reader.Close()
        End If
        Return indice

    End Function

    ''' <summary>
    ''' Loads one preset row from configcolorcampospredeterm by its codigo. If no row matches, every
    ''' color field keeps its previous text. Any error is swallowed, so fields assigned before a
    ''' missing column keep their new values and the rest stay as they were.
    ''' </summary>
    Private Sub ObtenerColoresListaCampos(ByVal cod As Integer)

        Dim sqllocal As String
        Dim dataadaptador As OleDbDataAdapter
        Dim reader As DataTableReader = Nothing
        Dim dstable As DataTable


        Try
            sqllocal = "select * from configcolorcampospredeterm where codigo = " + CStr(cod)
            dataadaptador = New OleDbDataAdapter(sqllocal, Conexion)
            dstable = New DataTable
            dataadaptador.Fill(dstable)
            reader = dstable.CreateDataReader
            If reader.Read Then
                ' A null column is stored as 0, which becomes the text "0". That text has no "_"
                ' parts, so the matching property returns its fallback color.
                ColorPadre = IIf(IsDBNull(reader("ColorPadre")) = True, 0, reader("ColorPadre"))
                colorHijo = IIf(IsDBNull(reader("ColorHijo")) = True, 0, reader("ColorHijo"))
                colorNieto = IIf(IsDBNull(reader("ColorNieto")) = True, 0, reader("ColorNieto"))
                colorBisnieto = IIf(IsDBNull(reader("ColorBisnieto")) = True, 0, reader("ColorBisnieto"))
                ColorFondoTextBox = IIf(IsDBNull(reader("ColorFondoTextBox")) = True, 0, reader("ColorFondoTextBox"))
                ColorLetra = IIf(IsDBNull(reader("ColorLetra")) = True, 0, reader("ColorLetra"))
                ColorFondoBoton = IIf(IsDBNull(reader("ColorFondoBoton")) = True, 0, reader("ColorFondoBoton"))
                ColorZoom1 = IIf(IsDBNull(reader("ColorZoom1")) = True, 0, reader("ColorZoom1"))
                ColorZoom2 = IIf(IsDBNull(reader("ColorZoom2")) = True, 0, reader("ColorZoom2"))
                ColorZoom3 = IIf(IsDBNull(reader("ColorZoom3")) = True, 0, reader("ColorZoom3"))
                ColorZoom4 = IIf(IsDBNull(reader("ColorZoom4")) = True, 0, reader("ColorZoom4"))
                ColorBarras = IIf(IsDBNull(reader("ColorBarras")) = True, 0, reader("ColorBarras"))
                ColorFoco = IIf(IsDBNull(reader("Colorfoco")) = True, 0, reader("Colorfoco"))
                ColorResaltado = IIf(IsDBNull(reader("ColorResaltado")) = True, 0, reader("ColorResaltado"))
                ColorMarcoBoton = IIf(IsDBNull(reader("colormarcoboton")) = True, 0, reader("colormarcoboton"))
                ColorLetraBoton = IIf(IsDBNull(reader("colorletraboton")) = True, 0, reader("colorletraboton"))
                ColorFondoGrid = IIf(IsDBNull(reader("colorfondogrid")) = True, 0, reader("colorfondogrid"))
                ColorCabeceraGrid = IIf(IsDBNull(reader("colorcabeceragrid")) = True, 0, reader("colorcabeceragrid"))
                ColorLetraBotonPanel = IIf(IsDBNull(reader("ColorLetraBotonPanel")) = True, 0, reader("ColorLetraBotonPanel"))
                ColorFocoGrid = IIf(IsDBNull(reader("ColorFocoGrid")) = True, 0, reader("ColorFocoGrid"))
                colorcampo3 = IIf(IsDBNull(reader("colorcampo3")) = True, 0, reader("colorcampo3"))
                colorcampo4 = IIf(IsDBNull(reader("colorcampo4")) = True, 0, reader("colorcampo4"))

            End If
            reader.Close()
        Catch ex As Exception
        End Try
        If reader Is Nothing = False Then reader.Close()
    End Sub

    ''' <summary>
    ''' Returns True when at least one config row matches the table name's prefix in Item, the form
    ''' in tabla, and the disk and procedure names in campo. There is no Try here, so any exception
    ''' raised while querying or reading reaches the caller.
    ''' </summary>
    Public Function ObtenerRestriccionModificar(ByVal formulario As String) As Boolean
        Dim tablaRestrCampo1 As String
        Dim sqlcomando As String
        Dim confbd As ConexionBD
        Dim lectora As DataTableReader

        ObtenerRestriccionModificar = False
        tablaRestrCampo1 = NombreTablaOrigen
        ' The match ignores case, so any table name that contains "tralotes" checks the "pedido"
        ' form, whatever form was passed in.
        If LCase(NombreTablaOrigen).Contains(LCase("tralotes")) Then
            formulario = "pedido"
        End If
        ' Only the text before the first underscore is kept, so "pedidos_lineas" is checked as
        ' "pedidos". A name with no underscore is used whole.
        If NombreTablaOrigen.Contains("_") = True Then
            Dim partes() As String
            partes = NombreTablaOrigen.Split("_"c)
            tablaRestrCampo1 = partes(0)
        End If

        sqlcomando = "select * from config where Item='" & Replace(tablaRestrCampo1, "'", "''") & "' and tabla='" & Replace(formulario, "'", "''") & "' and campo='" & Replace(discobd, "'", "''") & Replace(tablabd, "'", "''") & "'"
        confbd = New ConexionBD(Conexion)
        lectora = confbd.ConsultaBD_DataTableReader(sqlcomando)
        If lectora.Read = True Then
            ObtenerRestriccionModificar = True
        End If
        lectora.Close()

    End Function
    ''' <summary>
    ''' Uses the same key as ObtenerRestriccionModificar, with valor in place of the form. It
    ''' collects ItemValor from every matching row in the order the reader returns them, and returns
    ''' an empty list when nothing matches.
    ''' </summary>
    Private Function ObtenerGrupoCampos(ByVal valor As String) As List(Of String)
        Dim ls As New List(Of String)
        Dim tablaRestrCampo1 As String
        tablaRestrCampo1 = NombreTablaOrigen
        If tablaRestrCampo1.Contains("_") Then
            Dim partes() As String
            partes = tablaRestrCampo1.Split("_"c)
            tablaRestrCampo1 = partes(0)
        End If
        Dim sqlcomando As String
        sqlcomando = "select * from config where Item='" & Replace(tablaRestrCampo1, "'", "''") & "' and tabla='" & Replace(valor, "'", "''") & "' and campo='" & Replace(discobd, "'", "''") & Replace(tablabd, "'", "''") & "'"
        Dim confbd As New ConexionBD(Conexion)
        Dim lectora As DataTableReader = confbd.ConsultaBD_DataTableReader(sqlcomando)
        While lectora.Read
            ls.Add(lectora("ItemValor"))
        End While
        lectora.Close()
        Return ls

    End Function
    Dim LisRestricCantMaxCamposTablaArbol As List(Of String)

    ''' <summary>
    ''' Raises the stored coloring index by 8. The starting value comes from ObtenerIndicecol, with
    ''' the database row or the DataSource default. If that value is below the configured minimum,
    ''' it is reset to 16 first, so the stored value becomes 24. For example, 24 with a minimum of 8
    ''' stores 32, and 8 with a minimum of 20 stores 24.
    ''' </summary>
    Public Sub AumentarIndicecol()
        Dim sqllocal As String
        Dim dataadaptador As OleDbDataAdapter
        Dim comando As New OleDbCommand
        Dim reader As DataTableReader = Nothing
        Dim dstable As DataTable
        ' The minimum is 8 unless the config item below exists and converts to Integer. If the
        ' conversion fails, the catch skips the whole update.
        Dim cant As Integer = 8
        ' This local hides the indicecol field, so the field is neither read nor changed here.
        Dim indicecol As Integer
        indicecol = ObtenerIndicecol()
        Try
            sqllocal = "select Valor from config where Item='indicemasculominimocambiarcantidadcamposportabla'"
            dataadaptador = New OleDbDataAdapter(sqllocal, Conexion)
            dstable = New DataTable
            dataadaptador.Fill(dstable)
            reader = dstable.CreateDataReader
            If reader.Read Then
                cant = CType(reader.GetValue(0), Integer)
            End If
            If indicecol < cant Then indicecol = 16
            ' UPDATE changes only an existing row. If no row has this key yet, nothing is written
            ' and the next ObtenerIndicecol still returns the DataSource default.
            sqllocal = "update config set Valor='" + CStr(indicecol + 8) + "' where Item= '" + Replace(discobd, "'", "''") + Replace(tablabd, "'", "''") + "indicepodercolorear'"
            comando = New OleDbCommand(sqllocal, Conexion)

            ' Unlike Fill, ExecuteNonQuery needs Conexion to be open already. On a closed
            ' connection it throws, the catch swallows the error, and the index is not written.
            comando.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        If comando Is Nothing = False Then comando.Dispose()

        If reader Is Nothing = False Then reader.Close()
    End Sub


    ''' <summary>
    ''' Adds valor to ListaTodasTablas only when it is longer than 30 characters and its lowercase
    ''' form contains "caracterestextodiferente". The pattern has no regex metacharacters, so it
    ''' works as a plain substring test.
    ''' </summary>
    Private Sub VerificarLongitud(ByVal valor As String)
        If valor.Length > 30 Then
            Dim r As New Regex("caracterestextodiferente")
            Dim col As MatchCollection
            col = r.Matches(LCase(valor))
            If col.Count > 0 Then ListaTodasTablas.Add(valor)
        End If
    End Sub
    ''' <summary>
    ''' Returns True if config already has a row whose tabla equals the caller's table name.
    ''' Otherwise it inserts a row with only tabla set and returns False. A second instance built
    ''' with the same name therefore gets True, because the lookup runs before the insert.
    ''' </summary>
    Private Function VeriAgregarListaTablasArbol() As Boolean
        VeriAgregarListaTablasArbol = False
        Dim ConfigBD As New ConexionBD(Conexion)
        Dim reader As DataTableReader = ConfigBD.ConsultaBD_DataTableReader("select * from config where tabla='" & Replace(NombreTablaOrigen, "'", "''") + "'")
        If reader.Read Then
            VeriAgregarListaTablasArbol = True
        Else
            ConfigBD.GrabacionBD("insert into config (tabla) values ('" + Replace(NombreTablaOrigen, "'", "''") + "')")
        End If
        reader.Close()
    End Function

End Class
