-- Schema of the database that the library reads and writes (one SQLite file per licence type,
-- DataBase\<perfil>.MDB beside the program).
CREATE TABLE config (Item TEXT, Valor TEXT, tabla TEXT, campo TEXT, ItemValor TEXT);
CREATE TABLE configcolorcampospredeterm (codigo INTEGER, ColorPadre TEXT, ColorHijo TEXT, ColorNieto TEXT, ColorBisnieto TEXT,
    ColorFondoTextBox TEXT, ColorLetra TEXT, ColorFondoBoton TEXT, ColorZoom1 TEXT, ColorZoom2 TEXT, ColorZoom3 TEXT, ColorZoom4 TEXT,
    ColorBarras TEXT, Colorfoco TEXT, ColorResaltado TEXT, colormarcoboton TEXT, colorletraboton TEXT, colorfondogrid TEXT,
    colorcabeceragrid TEXT, ColorLetraBotonPanel TEXT, ColorFocoGrid TEXT, colorcampo3 TEXT, colorcampo4 TEXT);
CREATE TABLE traduc (castellano TEXT, textotraducido TEXT);
CREATE TABLE incidencias_generales (cod_interno INTEGER PRIMARY KEY AUTOINCREMENT, FechaIncidencia TEXT, HoraIncidencia TEXT,
    CodIncidencia_general TEXT, TablaAfectada TEXT, SiteInfo TEXT,
    Campo_BD TEXT, Dato_Viejo TEXT, Dato_Nuevo TEXT, Campo_BD1 TEXT, Dato_Viejo1 TEXT, Dato_Nuevo1 TEXT,
    Campo_BD2 TEXT, Dato_Viejo2 TEXT, Dato_Nuevo2 TEXT, TXTLIBREINCIDENCIA TEXT, Cod_Empleado INTEGER);
CREATE TABLE incidencias_generales_detalle (cod_incidencia INTEGER, campo TEXT);
CREATE TABLE ventas (fv DATETIME);
CREATE TABLE uso_programas (id INTEGER, fecha DATETIME, numeroHoras TEXT);
CREATE TABLE instalaciones_programas (id INTEGER, num_serie TEXT, programa INTEGER, status TEXT);
CREATE TABLE programas (id INTEGER);
CREATE TABLE articulos (art_id TEXT, artex_id TEXT, art_in TEXT);
CREATE TABLE articu20 (art20_id TEXT, artex20_id TEXT, art20_in TEXT);
