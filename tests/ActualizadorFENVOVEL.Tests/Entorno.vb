Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the program finds on a server, made once for all the tests: an applicationHost.config
''' under %windir%, the site folders, the AppDomain data that the IIS launcher sets, and the SQL
''' Server stand-in on a free port.
''' </summary>
Public Class Entorno
    Implements IDisposable

    ''' <summary>
    ''' A GUID in "N" form (32 hex digits, no dashes) gives each run its own folder. Every path
    ''' below sits inside it, and Dispose deletes the whole tree.
    ''' </summary>
    Public Shared ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "actualizador" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly Sitio As String = Path.Combine(Raiz, "sitio")
    Public Shared ReadOnly ConfigIIS As String = Path.Combine(Raiz, "windows", "System32", "inetsrv", "config", "applicationHost.config")
    ''' <summary>
    ''' The test output folder, which holds SqlServer.exe and the program's assemblies. DatosTests
    ''' also uses it as a new domain's ApplicationBase.
    ''' </summary>
    Public Shared ReadOnly Binarios As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Set only by the constructor, so Cadena yields a usable string only once the fixture exists.
    ''' </summary>
    Public Shared Puerto As Integer
    Private m_prc_sql As Process

    ''' <summary>
    ''' xUnit builds this once for the "Programa" collection through ColeccionPrograma, and every
    ''' test class in that collection shares it. The assembly attribute turns off parallel runs
    ''' because the tests share this static state, the environment variable and the AppDomain data.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(ConfigIIS))
        Directory.CreateDirectory(Path.Combine(Sitio, "fenvovel"))
        ' One pool per application. "Default Web Site" lists seven applications and "Intranet"
        ' only the root, and SitiosTests expect exactly these lists in this order. No pool has a
        ' state attribute here, so EstadoGrupo gives Nothing until something writes one.
        File.WriteAllText(ConfigIIS,
            <configuration>
                <system.applicationHost>
                    <applicationPools>
                        <add name="DefaultAppPool"/>
                        <add name="FenvovelPool"/>
                        <add name="CompletaPool"/>
                        <add name="SinrarPool"/>
                        <add name="SinpoolPool"/>
                        <add name="FallidaPool"/>
                        <add name="SinextraePool"/>
                    </applicationPools>
                    <sites>
                        <site name="Default Web Site" id="1">
                            <application path="/" applicationPool="DefaultAppPool"/>
                            <application path="/fenvovel" applicationPool="FenvovelPool"/>
                            <application path="/completa" applicationPool="CompletaPool"/>
                            <application path="/sinrar" applicationPool="SinrarPool"/>
                            <application path="/sinpool" applicationPool="SinpoolPool"/>
                            <application path="/fallida" applicationPool="FallidaPool"/>
                            <application path="/sinextrae" applicationPool="SinextraePool"/>
                        </site>
                        <site name="Intranet" id="2">
                            <application path="/" applicationPool="DefaultAppPool"/>
                        </site>
                    </sites>
                </system.applicationHost>
            </configuration>.ToString())
        ' Process.Start passes this process's environment to the processes it starts, so programs
        ' run by Ejecutar see the same windir.
        Environment.SetEnvironmentVariable("windir", Path.Combine(Raiz, "windows"))
        ' These domain values are set once, before any test opens Form1, and stay for the whole
        ' run.
        AppDomain.CurrentDomain.SetData(".appPath", Sitio)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")

        ' Port 0 lets the system pick a free port. The listener is stopped at once so the server
        ' process can bind that port.
        Dim l_tcp_libre As New TcpListener(IPAddress.Loopback, 0)
        l_tcp_libre.Start()
        Puerto = CType(l_tcp_libre.LocalEndpoint, IPEndPoint).Port
        l_tcp_libre.Stop()
        ' Runs SqlServer.exe under mono with two arguments: the port and the data folder Raiz\bd,
        ' both quoted where needed. Reading one line of its output blocks the constructor until
        ' the server has written something, so no test connects before that.
        m_prc_sql = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", Path.Combine(Binarios, "SqlServer.exe"), Puerto, Path.Combine(Raiz, "bd"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        m_prc_sql.StandardOutput.ReadLine()

    End Sub

    Public Shared Function Cadena(ByVal p_str_bd As String) As String
        Return "Data Source=127.0.0.1," & Puerto & ";user id=sa;pwd=sa;initial catalog=" & p_str_bd & ";"
    End Function

    ''' <summary>
    ''' Runs SQL on a database of the stand-in, with the values as @p0, @p1 ..., and returns its
    ''' first result set.
    ''' </summary>
    Public Shared Function Sql(ByVal p_str_bd As String, ByVal p_str_sql As String, ParamArray p_arr_valores As Object()) As DataTable
        Using l_con As New SqlConnection(Cadena(p_str_bd)), l_cmd As New SqlCommand(p_str_sql, l_con)
            For l_int_i = 0 To p_arr_valores.Length - 1
                ' Parameters are named by position: the first extra argument is @p0, the next @p1.
                l_cmd.Parameters.AddWithValue("@p" & l_int_i, p_arr_valores(l_int_i))
            Next
            Dim l_tbl As New DataTable()
            l_con.Open()
            ' The DataTable takes the reader's first result set.
            l_tbl.Load(l_cmd.ExecuteReader())
            Return l_tbl
        End Using
    End Function

    ''' <summary>A FENVOVEL database: gen_config holding versionbd, and a table for the scripts.</summary>
    Public Shared Sub CrearBaseFenvovel(ByVal p_str_bd As String, ByVal p_str_version As String)
        ' Both tables are created in one batch. ejecutados has the carpeta column that the
        ' DatosTests script inserts into, and the integer primary key lets the insert omit id.
        Sql(p_str_bd, "create table gen_config(id integer primary key, config text, valor text); create table ejecutados(carpeta text)")
        Sql(p_str_bd, "insert into gen_config(config, valor) values(@p0, @p1)", "versionbd", p_str_version)
    End Sub

    ''' <summary>An application folder of the site, its web.config pointing at that database.</summary>
    Public Shared Function CrearAplicacion(ByVal p_str_nombre As String, ByVal p_str_bd As String) As String
        ' The folder is named as given, under Sitio, and its web.config holds the "fenvovel2008"
        ' connection to that database. The folder path is returned.
        Dim l_str_carpeta = Path.Combine(Sitio, p_str_nombre)
        Directory.CreateDirectory(l_str_carpeta)
        File.WriteAllText(Path.Combine(l_str_carpeta, "web.config"),
            <configuration><connectionStrings><add name="fenvovel2008" connectionString=<%= Cadena(p_str_bd) %> providerName="System.Data.SqlClient"/></connectionStrings></configuration>.ToString())
        Return l_str_carpeta
    End Function

    Public Shared Function EstadoGrupo(ByVal p_str_grupo As String) As String
        ' Searches every add element of the file, and First throws if no element has that name.
        ' The result is the state attribute, or Nothing when there is none.
        Return XDocument.Load(ConfigIIS).Descendants("add").First(Function(g) CStr(g.Attribute("name")) = p_str_grupo).@state
    End Function

    Public Shared Function Ejecutar(ByVal p_str_programa As String, ByVal p_str_argumentos As String, ByVal p_str_carpeta As String) As Integer
        ' UseShellExecute off makes WorkingDirectory apply to the started program. The call blocks
        ' until that program exits.
        Dim l_prc = Process.Start(New ProcessStartInfo(p_str_programa, p_str_argumentos) With {.UseShellExecute = False, .WorkingDirectory = p_str_carpeta})
        l_prc.WaitForExit()
        Return l_prc.ExitCode
    End Function

    ''' <summary>Form1 as the program opens it, loaded.</summary>
    Public Shared Function Abrir() As Form1
        Dim l_frm As New Form1()
        ' Show raises the form's Load, which fills the combo boxes before a test reads them.
        l_frm.Show()
        Return l_frm
    End Function

    Public Shared Function Control(Of T As Control)(ByVal p_frm As Form, ByVal p_str_nombre As String) As T
        ' Controls(name) looks only at the form's direct children. A missing name yields Nothing,
        ' and a control of another type makes CType throw.
        Return CType(p_frm.Controls(p_str_nombre), T)
    End Function

    ''' <summary>Chooses a site and one of its applications, as a user does.</summary>
    Public Shared Sub Elegir(ByVal p_frm As Form1, ByVal p_str_sitio As String, ByVal p_str_aplicacion As String)
        Dim l_cmb_sitios = Control(Of ComboBox)(p_frm, "cmb_sitios")
        ' The site is chosen first because the application list depends on it. FindStringExact
        ' gives -1 when nothing matches, which clears the selection.
        l_cmb_sitios.SelectedIndex = l_cmb_sitios.FindStringExact(p_str_sitio)
        Dim l_cmb_path = Control(Of ComboBox)(p_frm, "cmb_PathV")
        l_cmb_path.SelectedIndex = l_cmb_path.FindStringExact(p_str_aplicacion)
    End Sub

    ''' <summary>Clicks "Iniciar !" and answers each message box; returns their texts.</summary>
    Public Shared Function Iniciar(ByVal p_frm As Form1) As List(Of String)
        Dim l_lst_mensajes As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread, so its ticks still run while PerformClick
        ' is blocked in a modal message box. Each tick records and closes every open form that is
        ' not a Form1. It reads the text from the private field msgbox_text through reflection, so
        ' it needs a message box form that has that field.
        Using l_tmr As New Timer With {.Interval = 100}
            AddHandler l_tmr.Tick, Sub()
                                       For Each l_frm_mensaje In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is Form1).ToList()
                                           l_lst_mensajes.Add(CStr(l_frm_mensaje.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(l_frm_mensaje)))
                                           l_frm_mensaje.Close()
                                       Next
                                   End Sub
            l_tmr.Start()
            ' The Using block disposes the timer once the click returns, so no tick runs after
            ' that.
            Control(Of Button)(p_frm, "btn_actualizar").PerformClick()
        End Using
        Return l_lst_mensajes
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the server before deleting Raiz, which also holds its data folder.
        m_prc_sql.Kill()
        Directory.Delete(Raiz, True)
    End Sub
End Class

''' <summary>
''' Ties the collection name "Programa" to the shared Entorno fixture.
''' </summary>
<CollectionDefinition("Programa")>
Public Class ColeccionPrograma
    Implements ICollectionFixture(Of Entorno)
End Class
