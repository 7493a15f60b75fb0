Imports Actualizador_FENVOVEL.fenvovel_datos
Imports Microsoft.Practices.EnterpriseLibrary.Data

''' <summary>The database work of ControlDatos, and fenvovel_datos.conexion.</summary>
<Collection("Programa")>
Public Class DatosTests

    ''' <summary>
    ''' f_bol_ValidarConexion must accept "valida_si", which CrearBaseFenvovel gives a gen_config
    ''' table, and reject "valida_no", which holds only an unrelated table. The result goes through
    ''' CBool before it is asserted.
    ''' </summary>
    <Fact>
    Public Sub ValidarConexionExigeGenConfig()
        Entorno.CrearBaseFenvovel("valida_si", "4.1.10.40")
        Entorno.Sql("valida_no", "create table otra(id integer)")
        Assert.True(CBool(ControlDatos.f_bol_ValidarConexion(Entorno.Cadena("valida_si"))))
        Assert.False(CBool(ControlDatos.f_bol_ValidarConexion(Entorno.Cadena("valida_no"))))
    End Sub

    <Fact>
    Public Sub VersionActualEscribeConLetrasLosNumerosMayoresQueNueve()
        Entorno.CrearBaseFenvovel("version", "4.1.10.40")
        Assert.Equal("4.1.A.Z4", ControlDatos.f_str_versionActual(Entorno.Cadena("version")))
        ' Here gen_config exists but has no versionbd row, so the expected result is an empty
        ' string rather than an error.
        Entorno.Sql("sin_version", "create table gen_config(id integer primary key, config text, valor text)")
        Assert.Equal("", ControlDatos.f_str_versionActual(Entorno.Cadena("sin_version")))
    End Sub

    <Fact>
    Public Sub ArchivoSqlCorreCadaLoteSinElUseYJuntaLosErrores()
        Entorno.CrearBaseFenvovel("script", "4.1.10.40")
        Dim l_str_archivo = Path.Combine(Entorno.Raiz, "script.sql")
        ' The script has three batches split by GO in two letter cases and ends with an empty
        ' line. Each "use" line, bracketed or bare, must be dropped so the inserts land in the
        ' "script" database. The middle batch fails on a missing table.
        File.WriteAllText(l_str_archivo, String.Join(vbCrLf, "use [FENVOVEL_Web]", "insert into ejecutados values('uno')", "GO",
                                                     "insert into noexiste values(1)", "go",
                                                     "use FENVOVEL_Web", "insert into ejecutados values('dos')", "GO", ""))
        Dim l_str_errores = ControlDatos.f_str_ejecutarArchivoSQL(l_str_archivo, Entorno.Cadena("script"))
        ' The returned text opens with a line break, the file path, a space and another line
        ' break, and the failing table's name appears after that.
        Assert.StartsWith(vbCrLf & l_str_archivo & " " & vbCrLf, l_str_errores)
        Assert.Contains("noexiste", l_str_errores)
        ' Both 'uno' and 'dos' must be present, and in file order. This shows the failed batch did
        ' not stop the batch after it.
        Assert.Equal({"uno", "dos"}, Entorno.Sql("script", "select carpeta from ejecutados").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub BackupEscribeUnaCopiaDeLaBase()
        Entorno.CrearBaseFenvovel("respaldo", "4.1.10.40")
        Dim l_str_carpeta = Path.Combine(Entorno.Raiz, "respaldo")
        Directory.CreateDirectory(l_str_carpeta)
        ControlDatos.s_backupActualSQL(l_str_carpeta, Entorno.Cadena("respaldo"))
        ' Single() requires exactly one .bak file whose name starts with the database name.
        Dim l_str_bak = Directory.GetFiles(l_str_carpeta, "respaldo*.bak").Single()
        ' The backup is attached under the alias copia, using the "script" connection only to run
        ' the query. Its gen_config must hold the original version.
        Assert.Equal("4.1.10.40", Entorno.Sql("script", "attach database @p0 as copia; select valor from copia.gen_config", l_str_bak).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ConexionUsaLaCadenaDadaYSinEllaLaConfigurada()
        Entorno.CrearBaseFenvovel("dada", "1.0.0.1")
        Entorno.CrearBaseFenvovel("configurada", "2.0.0.2")
        ' A program whose configuration file holds the connection "fenvovel2008".
        Dim l_str_config = Path.Combine(Entorno.Raiz, "conexion.config")
        File.WriteAllText(l_str_config, <configuration><connectionStrings><add name="fenvovel2008" connectionString=<%= Entorno.Cadena("configurada") %> providerName="System.Data.SqlClient"/></connectionStrings></configuration>.ToString())
        ' Which connection the parameterless conexion reads depends on the AppDomain's
        ' configuration file. So a new domain is built with the written config and with the test
        ' binaries as its base, so that it can load the program.
        Dim l_dom_programa = AppDomain.CreateDomain("conexion", Nothing, New AppDomainSetup With {.ApplicationBase = Entorno.Binarios, .ConfigurationFile = l_str_config})
        ' The callback is Shared and runs in the other domain, so the given connection string
        ' crosses over as domain data. The result comes back the same way, under "versiones".
        l_dom_programa.SetData("dada", Entorno.Cadena("dada"))
        l_dom_programa.DoCallBack(AddressOf VersionesEnElPrograma)
        ' Order matters: the configured database's version comes first, then the one from the
        ' string passed to the constructor.
        Assert.Equal({"2.0.0.2", "1.0.0.1"}, l_dom_programa.GetData("versiones"))
        AppDomain.Unload(l_dom_programa)
    End Sub

    ''' <summary>
    ''' Runs inside the child domain. It reads "dada", queries both databases and stores the two
    ''' versions as one array.
    ''' </summary>
    Private Shared Sub VersionesEnElPrograma()
        Dim l_str_configurada = Version(conexion.CrearBaseDatos(New conexion().f_str_cadenaConexion()))
        Dim l_con_dada As New conexion(CStr(AppDomain.CurrentDomain.GetData("dada")))
        AppDomain.CurrentDomain.SetData("versiones", {l_str_configurada, Version(conexion.CrearBaseDatos(l_con_dada.f_str_cadenaConexion()))})
    End Sub

    ''' <summary>
    ''' Returns the valor column of gen_config's first row, which CrearBaseFenvovel fills with the
    ''' version as its only row.
    ''' </summary>
    Private Shared Function Version(ByVal p_db As Database) As String
        Dim l_cmd = p_db.CreateConnection().CreateCommand()
        l_cmd.CommandText = "select valor from gen_config"
        Return CStr(p_db.ExecuteDataSet(l_cmd).Tables(0).Rows(0)(0))
    End Function
End Class
