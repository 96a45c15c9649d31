' Tests of the library's jobs, each on a fresh database made from the shipped schema and opened
' as the program opens it.
Public MustInherit Class ConBase
    ''' <summary>
    ''' Each test gets its own connection, set by AbrirBase and closed by CerrarBase.
    ''' </summary>
    Protected bd As ConexionBD

    ''' <summary>
    ''' NUnit runs this before every test of each derived class. Because CrearBase empties
    ''' PRUEBA.MDB and reruns the schema, no test sees the rows of another.
    ''' </summary>
    <SetUp>
    Public Sub AbrirBase()
        CrearBase("PRUEBA")
        bd = ConexionBD.AbrirConexionXTipoPrograma("PRUEBA")
    End Sub

    <TearDown>
    Public Sub CerrarBase()
        ' This closes the connection opened by AbrirBase, one per test; connections opened inside
        ' a test by AbrirConexion are left as they are.
        bd._conexion.Close()
    End Sub

    ''' <summary>
    ''' Valor returns the first column of the first row. A query with no rows throws instead of
    ''' returning Nothing.
    ''' </summary>
    Protected Function Valor(ByVal consulta As String) As Object
        Return bd.ConsultaBD_DataTable(consulta).Rows(0)(0)
    End Function
End Class

Public Class ConexionBDTests
    Inherits ConBase

    <Test>
    Public Sub AbrirConexion_OpensTheDatabaseOfTheTypedLicenceType()
        ' SUPERV60 exists so that type "2" finds a file. "sinbase" names no database, so
        ' AbrirConexion gives Nothing. The dialogs are answered by the timer that Programa.Main
        ' starts.
        CrearBase("SUPERV60")
        Respuesta = "2"
        Assert.That(ConexionBD.AbrirConexion().obtenerNombreBD(), [Is].EqualTo("SUPERV60"))
        Respuesta = "sinbase"
        Assert.That(ConexionBD.AbrirConexion(), [Is].Null)
    End Sub

    <Test>
    Public Sub AbrirConexionXTipoPrograma_FindsTheFileAndNamesIt()
        Assert.That(bd.obtenerNombreBD(), [Is].EqualTo("PRUEBA"))
        ' A missing file gives Nothing rather than an exception.
        Assert.That(ConexionBD.AbrirConexionXTipoPrograma("NOEXISTE"), [Is].Null)
    End Sub

    <Test>
    Public Sub Insert_BD_Local_QuotesTextAndLeavesNumbersBare()
        ' The same text 0012 goes into two columns: the integer column gets it bare, so typeof
        ' reports integer, while the text column keeps the leading zeros, so it was quoted.
        bd.Insert_BD_Local("incidencias_generales_detalle", "cod_incidencia=0012,campo=0012,", "", False)
        Dim fila = bd.ConsultaBD_DataTable("select typeof(cod_incidencia), campo from incidencias_generales_detalle").Rows(0)
        Assert.That(fila(0), [Is].EqualTo("integer"))
        Assert.That(fila(1), [Is].EqualTo("0012"))
        ' The apostrophe survives the quoting, as the read-back shows.
        bd.Insert_BD_Local("config", "Item=O'Brien,Valor=1,5,0,", "", False)
        fila = bd.ConsultaBD_DataTable("select Item, Valor from config").Rows(0)
        Assert.That(fila(0), [Is].EqualTo("O'Brien"))
        ' A comma inside a value stays, in the #coma# mark that the code gives it.
        Assert.That(fila(1), [Is].EqualTo("1#coma#5#coma#0"))
    End Sub

    <Test>
    Public Sub Update_BD_Local_ChangesOnlyTheRowsOfTheCondition()
        bd.GrabacionBD("insert into config (Item, Valor) values ('a', '1')")
        bd.GrabacionBD("insert into config (Item, Valor) values ('b', '1')")
        ' Only row 'a' matches the condition, so 'b' keeps Valor 1.
        bd.Update_BD_Local("config", "Valor=5,", "", False, "Item='a'")
        Assert.That(bd.ConsultaBD_DataTable("select Item from config where Valor='5'").Rows.Cast(Of DataRow).Select(Function(f) f(0)), [Is].EqualTo({"a"}))
    End Sub

    <Test>
    Public Sub Update_BD_Local_WithIncidence_RecordsOldAndNewValueOfEachField()
        bd.GrabacionBD("insert into config (Item, Valor, tabla, campo) values ('a', '1', 'x', 'y')")
        ' Campo_BD holds the first field's name. Its old and new values sit in Dato_Viejo and
        ' Dato_Nuevo, and the next fields sit in the columns numbered 1 and 2. The new text values
        ' come back upper-cased (z becomes Z, w becomes W), while the number 2 is unchanged.
        bd.Update_BD_Local("config", "Valor=2,tabla=z,campo=w,", "", False, "Item='a'", True, "MOD", "Valor,tabla,campo", "nota", 3)
        Dim fila = bd.ConsultaBD_DataTable("select * from incidencias_generales").Rows(0)
        Assert.That({fila("Campo_BD"), fila("Dato_Viejo"), fila("Dato_Nuevo"), fila("Dato_Viejo1"), fila("Dato_Nuevo1"), fila("Dato_Viejo2"), fila("Dato_Nuevo2")},
                    [Is].EqualTo({"Valor", "1", "2", "x", "Z", "y", "W"}))
        Assert.That(Valor("select Valor from config"), [Is].EqualTo("2"))
    End Sub

    <Test>
    Public Sub GenerarIncidencia_WithoutDetailRecordsTheCondition_WithDetailNeedsTheRow()
        ' With no fields given, the condition itself is stored in SiteInfo.
        bd.GenerarIncidencia("articulos", "art_id=5", "", "", "BORRADO", 7)
        Assert.That(Valor("select SiteInfo from incidencias_generales"), [Is].EqualTo("art_id=5"))
        ' With fields given, a row must match the condition: Item='nada' matches none, so no
        ' incidence is added and the count stays 1.
        bd.GenerarIncidencia("config", "Item='nada'", "Valor=1", "Valor,tabla,campo", "MOD", 7)
        Assert.That(Valor("select count(*) from incidencias_generales"), [Is].EqualTo(1))
        ' The apostrophe in the free text is stored unchanged.
        bd.GenerarIncidencia("articulos", "art_id=6", "", "", "BORRADO", 7, "it's")
        Assert.That(Valor("select TXTLIBREINCIDENCIA from incidencias_generales where SiteInfo='art_id=6'"), [Is].EqualTo("it's"))
    End Sub

    <Test>
    Public Sub GuardarIncidenciaModificacionEliminacion_NumbersAfterTheLastIncidenceOfTheCondition()
        ' With no earlier incidence for art_id=5, Campo_BD gets "0".
        bd.GuardarIncidenciaModificacionEliminacion("articulos", "art_id=5", "1", "2", "MOD", 7)
        Assert.That(bd.ConsultaBD_DataTable("select Campo_BD, Dato_Viejo, Dato_Nuevo from incidencias_generales").Rows(0).ItemArray, [Is].EqualTo({"0", "1", "2"}))
        ' These rows form an incidence numbered 40 whose detail names the condition, so the next
        ' call numbers its incidence 41.
        bd.GrabacionBD("insert into incidencias_generales (cod_interno, CodIncidencia_general) values (40, 'MOD')")
        bd.GrabacionBD("insert into incidencias_generales_detalle (cod_incidencia, campo) values (40, 'art_id=5')")
        bd.GuardarIncidenciaModificacionEliminacion("articulos", "art_id=5", "1", "2", "MOD", 7)
        Assert.That(Valor("select Campo_BD from incidencias_generales where cod_interno > 40"), [Is].EqualTo("41"))
    End Sub

    <Test>
    Public Sub Delete_BD_Local_RemovesOnlyTheRowsOfTheCondition_AndMigrationLogsIt()
        Dim migracion As String = Application.StartupPath & ".SQL"
        ' The file is removed first, so the first assert can tell whether the next call wrote
        ' anything.
        File.Delete(migracion)
        ' With no condition given, nothing is logged and the file is not created.
        bd.Delete_BD_Local("nada", "", True)
        Assert.That(File.Exists(migracion), [Is].False)
        bd.GrabacionBD("insert into traduc (castellano) values ('a')")
        bd.GrabacionBD("insert into traduc (castellano) values ('b')")
        bd.Delete_BD_Local("traduc", "", True, "castellano='a'")
        Assert.That(Valor("select castellano from traduc"), [Is].EqualTo("b"))
        ' The log holds exactly the statement sent; Trim drops the line end.
        Assert.That(File.ReadAllText(migracion).Trim, [Is].EqualTo("Delete from traduc where castellano='a'"))
    End Sub

    <Test>
    Public Sub Queries_ReadRows_AndAWrongStatementWritesNothing()
        bd.GrabacionBD("insert into config (Item) values ('a')")
        Dim lector = bd.ConsultaBD("select Item from config")
        Assert.That(lector.Read AndAlso lector("Item") = "a")
        lector.Close()
        Assert.That(bd.ConsultaBD_DataTableReader("select Item from config").Read)
        ' A statement on a missing table gives -1 instead of throwing.
        Assert.That(bd.GrabacionBD("insert into nada values (1)"), [Is].EqualTo(-1))
    End Sub
End Class

Public Class ColorearTests
    Inherits ConBase

    <Test>
    Public Sub New_RegistersTheTableInConfigOnce()
        Dim primero As New Colorear(bd._conexion, "C", "p", "ventas_lineas")
        ' Two constructions on the same table leave one config row.
        Dim segundo As New Colorear(bd._conexion, "C", "p", "ventas_lineas")
        Assert.That(Valor("select count(*) from config where tabla='ventas_lineas'"), [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub ObtenerIndicecol_DefaultsByTheDatabaseName_ThenTakesTheStoredValue()
        CrearBase("superbase")
        Dim colores As New Colorear(ConexionBD.AbrirConexionXTipoPrograma("superbase")._conexion, "C", "p", "t")
        ' The default index depends on the database name: 96 for superbase, 8 for PRUEBA.
        Assert.That(colores.ObtenerIndicecol(), [Is].EqualTo(96))
        Assert.That(New Colorear(bd._conexion, "C", "p", "t").ObtenerIndicecol(), [Is].EqualTo(8))
        ' The item name is "C" & "p" & "indicepodercolorear"; its stored value replaces the
        ' default.
        bd.GrabacionBD("insert into config (Item, Valor) values ('Cpindicepodercolorear', '40')")
        Assert.That(New Colorear(bd._conexion, "C", "p", "t").ObtenerIndicecol(), [Is].EqualTo(40))
    End Sub

    <Test>
    Public Sub AumentarIndicecol_AddsEight_AndBelowTheMinimumRestartsAtSixteen()
        Dim colores As New Colorear(bd._conexion, "C", "p", "t")
        bd.GrabacionBD("insert into config (Item, Valor) values ('Cpindicepodercolorear', '24')")
        ' With no minimum stored, 24 becomes 32.
        colores.AumentarIndicecol()
        Assert.That(colores.ObtenerIndicecol(), [Is].EqualTo(32))
        ' Once a minimum of 50 is stored, the next call gives 24 rather than 40.
        bd.GrabacionBD("insert into config (Item, Valor) values ('indicemasculominimocambiarcantidadcamposportabla', '50')")
        colores.AumentarIndicecol()
        Assert.That(colores.ObtenerIndicecol(), [Is].EqualTo(24))
    End Sub

    <Test>
    Public Sub ObtenerRestriccionModificar_UsesThePrefixOfTheTable_AndTralotesMeansPedido()
        bd.GrabacionBD("insert into config (Item, tabla, campo) values ('ventas', 'albaran', 'Cp')")
        bd.GrabacionBD("insert into config (Item, tabla, campo) values ('tralotes', 'pedido', 'Cp')")
        ' ventas_lineas finds the row whose Item is ventas, its part before the underscore, and
        ' whose tabla is albaran.
        Assert.That(New Colorear(bd._conexion, "C", "p", "ventas_lineas").ObtenerRestriccionModificar("albaran"))
        ' For table ventas, the only ventas row names albaran, so asking for pedido gives False.
        Assert.That(New Colorear(bd._conexion, "C", "p", "ventas").ObtenerRestriccionModificar("pedido"), [Is].False)
        ' tralotes finds its row even though the asked table, otro, matches no row's tabla.
        Assert.That(New Colorear(bd._conexion, "C", "p", "tralotes").ObtenerRestriccionModificar("otro"))
    End Sub
End Class

Public Class FormsTests
    Inherits ConBase

    <Test>
    Public Sub TraducirPrincipalWindows8_TranslatesTheFormAndItsChildControls()
        bd.GrabacionBD("insert into traduc (castellano, textotraducido) values ('Salir', 'Exit')")
        Dim ventana As Control = New frmEscala With {.Text = "sin traducir"}
        ' Only the child controls are translated; the form's own text stays as it is. Find with
        ' True searches nested controls too.
        Call New Idiomas().TraducirPrincipalWindows8(bd._conexion, ventana)
        Assert.That(ventana.Controls.Find("cmd_Salir", True)(0).Text, [Is].EqualTo("Exit"))
        Assert.That(ventana.Text, [Is].EqualTo("sin traducir"))
    End Sub

    <Test>
    Public Sub FrmEscala_OpensAndSalirClosesIt()
        Dim ventana As New frmEscala
        ventana.Show()
        CType(ventana.Controls.Find("cmd_Salir", True)(0), Button).PerformClick()
        Assert.That(ventana.IsDisposed)
    End Sub
End Class

Public Class Utilidades1Tests
    Inherits ConBase

    <Test>
    Public Sub LicenceChecksRefuseWithoutTheHiddenValues()
        Dim util As New Utilidades1(bd, "WD1", "P1", "Motorista", "")
        ' On this database each of these throws; Assert.Catch passes on an exception of any type.
        Assert.Catch(Sub() util.ObtenerTipoLic())
        Assert.Catch(Sub() util.LicCompleta())
        Assert.Catch(Sub() util.ComprobarLimiteItems("SERIES", Date.Today))
    End Sub

    <Test>
    Public Sub Crypt_AddsTheKeyCharacter_AndLowSumsBecome128()
        Dim util As New Utilidades1(bd, "", "", "", "")
        ' 'a' 97 + 'k' 107 = 204. In the next line, 1 + 1 = 2 is a low sum and comes out as 128.
        Assert.That(util.Crypt("a", New String("k"c, 8)), [Is].EqualTo(CStr(Chr(97 + 107))))
        Assert.That(util.Crypt(Chr(1), New String(Chr(1), 8)), [Is].EqualTo(CStr(Chr(128))))
    End Sub

    <Test>
    Public Sub ContainsUnicode_OnlyAbove255()
        Dim util As New Utilidades1(bd, "", "", "", "")
        ' é is code 233, below 256, so it gives False; € is 8364, so it gives True.
        Assert.That(util.ContainsUnicode("Café"), [Is].False)
        Assert.That(util.ContainsUnicode("€"))
    End Sub

    <Test>
    Public Sub CrearArchivo_AnswersTrueOnlyWhenItFails()
        Dim util As New Utilidades1(bd, "", "", "", "")
        Assert.That(util.crearArchivo(Path.Combine(Application.StartupPath, "creado.txt")), [Is].False)
        ' The folder "no" does not exist, so creating the file fails and the answer is True.
        Assert.That(util.crearArchivo(Path.Combine(Application.StartupPath, "no", "creado.txt")))
    End Sub
End Class
