' Example program: makes the databases from the shipped schema, then runs every job of the
' library as a caller would and prints what each returns.
Module Program
    ''' <summary>
    ''' The order matters: the two databases must exist before any connection looks for them, and
    ''' the dialog timer must be running before the first call that opens a dialog, or that call
    ''' would wait for a user.
    ''' </summary>
    Sub Main()
        ' CrearBase writes an empty file and then runs Esquema.sql on it, so each run starts from
        ' the schema alone, with no rows left from an earlier run.
        CrearBase("ADMIN60")
        CrearBase("PC60")
        ' From here on, every 100 ms each modal dialog gets Respuesta in its text boxes and has
        ' its accept button pressed, or is closed if it has none.
        ResponderDialogos()

        Console.WriteLine("== ConexionBD")
        ' Respuesta is read when the dialog appears, so it must be set before AbrirConexion asks
        ' for the licence type; the printed name shows which database type 1 led to.
        Respuesta = "1"
        Dim bd As ConexionBD = ConexionBD.AbrirConexion()
        Console.WriteLine("AbrirConexion (type 1): " & bd.obtenerNombreBD())
        ' This variant takes the base name itself, so no dialog is shown.
        Console.WriteLine("AbrirConexionXTipoPrograma(PC60): " & ConexionBD.AbrirConexionXTipoPrograma("PC60").obtenerNombreBD())

        ' migracion_bd_local appends each sent statement to the file named after the library's folder.
        Dim migracion As String = Application.StartupPath & ".SQL"
        ' Emptying the file first makes the count printed at the end cover only the statements
        ' sent by this run.
        File.WriteAllText(migracion, "")

        ' Each pair is written as name=value and closed by a comma, as in every call here; the
        ' final True also logs the statement to the migracion file.
        bd.Insert_BD_Local("config", "Item=ventas,Valor=10,tabla=pedido,campo=Cprog,ItemValor=unidades,", "", True)
        ' A statement that fails gives -1 instead of throwing, as the tests check.
        Console.WriteLine("GrabacionBD: " & bd.GrabacionBD("insert into traduc (castellano, textotraducido) values ('Salir', 'Exit')"))
        bd.Update_BD_Local("config", "Valor=20,tabla=pedido,", "", False, "Item='ventas'")
        ' The extra arguments also record an incidence: code MOD, the old and new values of the
        ' three fields named, the note and the number 7. The tests show that new text values are
        ' stored upper-cased.
        bd.Update_BD_Local("config", "Valor=30,tabla=pedido,campo=Cprog,", "", True, "Item='ventas'", True, "MOD", "Valor,tabla,campo", "cambio", 7)
        ' The reader is read to the end and closed before the next query.
        Dim lector = bd.ConsultaBD("select Item, Valor from config")
        While lector.Read
            Console.WriteLine("ConsultaBD: " & lector("Item") & " = " & lector("Valor"))
        End While
        lector.Close()
        Dim filas = bd.ConsultaBD_DataTableReader("select * from incidencias_generales")
        While filas.Read
            Console.WriteLine("ConsultaBD_DataTableReader (incidence): " & filas("CodIncidencia_general") & " " & filas("Campo_BD") & " " & filas("Dato_Viejo") & " -> " & filas("Dato_Nuevo"))
        End While
        filas.Close()
        ' With no fields given, the incidence stores the condition itself, and the last argument
        ' goes to its free-text column.
        bd.GenerarIncidencia("config", "Item='ventas'", "", "", "BORRADO", 7, "sin detalle")
        ' The tests show that the number stored in Campo_BD follows the last incidence recorded
        ' for the same condition, starting at 0.
        bd.GuardarIncidenciaModificacionEliminacion("config", "Item='ventas'", "10", "30", "MOD", 7)
        Console.WriteLine("ConsultaBD_DataTable: incidences " & bd.ConsultaBD_DataTable("select * from incidencias_generales").Rows.Count)
        bd.Delete_BD_Local("traduc", "", True, "castellano='nada'")
        Console.WriteLine("migracion_bd_local wrote: " & File.ReadAllLines(migracion).Length & " statements")

        Console.WriteLine("== Colorear")
        ' The constructor adds one config row for ventas_lineas, and only if none exists. "C" and
        ' "prog" are joined into the prefix of the config item that ObtenerIndicecol reads.
        Dim colores As New Colorear(bd._conexion, "C", "prog", "ventas_lineas")
        Console.WriteLine("New: config rows for ventas_lineas " & bd.ConsultaBD_DataTable("select * from config where tabla='ventas_lineas'").Rows.Count)
        Console.WriteLine("ObtenerColorPadre: " & colores.ObtenerColorPadre.Name & ", ObtenercolorHijo: " & colores.ObtenercolorHijo.Name)
        ' The stored item 'Cprogindicepodercolorear' replaces the default index that depends on
        ' the database name.
        bd.GrabacionBD("insert into config (Item, Valor) values ('Cprogindicepodercolorear', '24')")
        Console.WriteLine("ObtenerIndicecol: " & colores.ObtenerIndicecol())
        ' With no minimum item stored, the tests show 24 becoming 32.
        colores.AumentarIndicecol()
        Console.WriteLine("AumentarIndicecol -> " & colores.ObtenerIndicecol())
        Console.WriteLine("ObtenerRestriccionModificar(pedido): " & colores.ObtenerRestriccionModificar("pedido"))
        ' ObtenerGrupoCampos is private in the class: reached here by reflection.
        Dim grupo = CType(GetType(Colorear).GetMethod("ObtenerGrupoCampos", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(colores, {"pedido"}), List(Of String))
        Console.WriteLine("ObtenerGrupoCampos(pedido): " & String.Join(",", grupo))

        Console.WriteLine("== Idiomas and frmEscala")
        Dim ventana As Control = New frmEscala
        Dim idioma As New Idiomas
        idioma.TraducirPrincipalWindows8(bd._conexion, ventana)
        Dim salir = CType(ventana.Controls.Find("cmd_Salir", True)(0), Button)
        Console.WriteLine("TraducirPrincipalWindows8: Salir button reads " & salir.Text)
        ' DoEvents lets the shown form handle its pending messages before the click, and closing a
        ' form opened with Show disposes it.
        ventana.Show()
        Application.DoEvents()
        salir.PerformClick()
        Console.WriteLine("frmEscala opened, Salir closed it: " & ventana.IsDisposed)

        Console.WriteLine("== Utilidades1 (behind the licence check)")
        Dim util As New Utilidades1(bd, "WD123456", "PROC7788", "Motorista", "")
        util.NumId = "1234567890123456"
        Dim clave = New String("k"c, 64)
        ' Each call goes through Probar, so a method that throws prints "refused" with the
        ' exception type and the run goes on.
        Probar("obtenerF_Instalacion", Function() util.obtenerF_Instalacion())
        Probar("ObtenerFechaInicioLicencia", Function() util.ObtenerFechaInicioLicencia())
        Probar("ObtenerFechaCaducidad", Function() util.ObtenerFechaCaducidad())
        Probar("ObtenerTipoLic", Function() util.ObtenerTipoLic())
        Probar("ObtenerEmpeceComo", Function() util.ObtenerEmpeceComo())
        Probar("numeroActual", Function() util.numeroActual("articulos"))
        Probar("ObtenerFecha", Function() util.ObtenerFecha("20261225"))
        Probar("ContainsUnicode", Function() util.ContainsUnicode("año €"))
        ' The tests show that each character is shifted by the key character's code: 'a' 97 + 'k'
        ' 107 = 204.
        Probar("Crypt", Function() util.Crypt("abc", clave).Length)
        Probar("Cifras", Function() util.Cifras(clave, 0))
        ' crearArchivo answers True only when it fails, so False here means the file was made.
        Probar("crearArchivo", Function() util.crearArchivo(Path.Combine(Application.StartupPath, "creado.txt")))
        Probar("RegOk", Function() CallVoid(Sub() util.RegOk("1;2;3;4;5;6;7;8", "articulos", "1")))
        Probar("GuardarMotivo", Function() CallVoid(Sub() util.GuardarMotivo("prueba")))
        Probar("RepararDatosTerminal", Function() CallVoid(Sub() util.RepararDatosTerminal("articulos")))
        Probar("BuildLicenseCode", Function() util.BuildLicenseCode())
        Probar("ComprobarFechas", Function() util.ComprobarFechas(5))
        Probar("LicCompleta", Function() util.LicCompleta())
        Probar("ComprobarLimiteItems", Function() util.ComprobarLimiteItems("SERIES"))
        Probar("ComprobarLimiteItems (date)", Function() util.ComprobarLimiteItems("SERIES", #1/1/2020#))
        Probar("ModificarCad", Function() CallVoid(Sub() util.ModificarCad("ARTICULOS", Date.Today)))
        Console.WriteLine("Example finished.")
    End Sub

    ''' <summary>
    ''' CallVoid turns a Sub into a value that Probar can print. An exception from the Sub passes on
    ''' to Probar's Catch.
    ''' </summary>
    Private Function CallVoid(ByVal trabajo As Action) As String
        trabajo()
        Return "done"
    End Function

    ''' <summary>
    ''' A Nothing result also lands in the Catch, because ToString throws, so it is printed as
    ''' refused.
    ''' </summary>
    Private Sub Probar(ByVal nombre As String, ByVal trabajo As Func(Of Object))
        Try
            Console.WriteLine(nombre & ": " & trabajo().ToString)
        Catch ex As Exception
            Console.WriteLine(nombre & ": refused (" & ex.GetType.Name & ")")
        End Try
    End Sub
End Module
