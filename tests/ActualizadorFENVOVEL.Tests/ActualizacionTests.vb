''' <summary>"Iniciar !" updates the chosen application from the update package folder.</summary>
<Collection("Programa")>
Public Class ActualizacionTests
    Const TERMINADA As String = "Actualización Terminada. Por favor revise el archivo log.txt que se generó."

    ''' <summary>
    ''' The update package folder, made the working folder: Rar.exe, scripts\ holding one rar with
    ''' version folders before, at and after 4.1.A.Z4, and with p_bol_sitio sitio.rar and an
    ''' extrae.bat that unpacks it into its argument.
    ''' </summary>
    Private Shared Function CrearPaquete(ByVal p_str_nombre As String, ByVal p_bol_sitio As Boolean) As String
        Dim l_str_paquete = Path.Combine(Entorno.Raiz, "paquete" & p_str_nombre)
        Dim l_str_rar = Path.Combine(l_str_paquete, "Rar.exe")
        Directory.CreateDirectory(Path.Combine(l_str_paquete, "scripts"))
        File.Copy(Path.Combine(Entorno.Binarios, "Rar.exe"), l_str_rar)
        If p_bol_sitio Then
            Directory.CreateDirectory(Path.Combine(l_str_paquete, "sitio", "bin"))
            File.WriteAllText(Path.Combine(l_str_paquete, "sitio", "nuevo.aspx"), "nuevo")
            File.WriteAllText(Path.Combine(l_str_paquete, "sitio", "bin", "App_Web_nuevo.dll"), "nuevo")
            Entorno.Ejecutar("mono", "Rar.exe -y a -ep1 sitio.rar sitio", l_str_paquete)
            File.WriteAllText(Path.Combine(l_str_paquete, "extrae.bat"), "#!/bin/sh" & vbLf & "exec bsdtar -x -f sitio.rar --strip-components 1 -C ""$1""" & vbLf)
            Entorno.Ejecutar("chmod", "+x extrae.bat", l_str_paquete)
        End If
        Dim l_str_versiones = Path.Combine(Entorno.Raiz, "versiones" & p_str_nombre)
        For Each l_str_version In {"41.A.Z3", "41.A.Z4", "41.A.Z5", "41.B.0"}
            Directory.CreateDirectory(Path.Combine(l_str_versiones, l_str_version))
            File.WriteAllText(Path.Combine(l_str_versiones, l_str_version, "script.sql"), "use [FENVOVEL_Web]" & vbCrLf & "insert into ejecutados values('" & l_str_version & "')" & vbCrLf & "GO" & vbCrLf)
            File.WriteAllText(Path.Combine(l_str_versiones, l_str_version, "instalar.bat"), "no es sql")
        Next
        Entorno.Ejecutar("mono", """" & l_str_rar & """ -y a -ep1 """ & Path.Combine(l_str_paquete, "scripts", "bd.rar") & """ 41.A.Z3 41.A.Z4 41.A.Z5 41.B.0", l_str_versiones)
        Directory.SetCurrentDirectory(l_str_paquete)
        Return l_str_paquete
    End Function

    Private Shared Function Actualizar(ByVal p_str_aplicacion As String) As List(Of String)
        Using l_frm = Entorno.Abrir()
            Entorno.Elegir(l_frm, "Default Web Site", p_str_aplicacion)
            Return Entorno.Iniciar(l_frm)
        End Using
    End Function

    Private Shared Function Ejecutados(ByVal p_str_bd As String) As IEnumerable(Of String)
        Return Entorno.Sql(p_str_bd, "select carpeta from ejecutados order by carpeta").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))
    End Function

    <Fact>
    Public Sub IniciarRespaldaInstalaCorreLosScriptsNuevosYReiniciaElGrupo()
        Entorno.CrearBaseFenvovel("completa_bd", "4.1.10.40")
        Dim l_str_app = Entorno.CrearAplicacion("completa", "completa_bd")
        Directory.CreateDirectory(Path.Combine(l_str_app, "bin"))
        Directory.CreateDirectory(Path.Combine(l_str_app, "images"))
        File.WriteAllText(Path.Combine(l_str_app, "bin", "App_Web_old.dll"), "viejo")
        File.WriteAllText(Path.Combine(l_str_app, "bin", "propia.dll"), "propia")
        File.WriteAllText(Path.Combine(l_str_app, "images", "logo.png"), "logo")
        Dim l_str_paquete = CrearPaquete("completa", True)

        Assert.Equal({TERMINADA}, Actualizar("/completa"))

        Assert.True(File.Exists(Path.Combine(l_str_app, "nuevo.aspx")))
        Assert.True(File.Exists(Path.Combine(l_str_app, "bin", "App_Web_nuevo.dll")))
        Assert.False(File.Exists(Path.Combine(l_str_app, "bin", "App_Web_old.dll")))
        Assert.True(File.Exists(Path.Combine(l_str_app, "bin", "propia.dll")))
        Assert.Equal({"41.A.Z5", "41.B.0"}, Ejecutados("completa_bd"))
        Assert.Equal("Started", Entorno.EstadoGrupo("CompletaPool"))

        Dim l_arr_log = File.ReadAllText(Path.Combine(l_str_paquete, "log.txt")).Split({vbNewLine}, StringSplitOptions.None)
        Assert.Equal("Actualización realizada con éxito.", l_arr_log(0))
        Dim l_str_backup = l_arr_log(1).Replace("\", "/")
        Assert.Equal(Path.GetDirectoryName(GetType(Form1).Assembly.Location), Path.GetDirectoryName(l_str_backup))
        Assert.Single(Directory.GetFiles(l_str_backup, "completa_bd*.bak"))
        ' "Backup solo carpetas básicas" leaves images out of the site's archive.
        Dim l_str_copia = Path.Combine(Entorno.Raiz, "copiacompleta")
        Entorno.Ejecutar("mono", "Rar.exe -y x """ & Directory.GetFiles(l_str_backup, "backup*.rar").Single() & """ """ & l_str_copia & "/""", l_str_paquete)
        Assert.True(File.Exists(Path.Combine(l_str_copia, "completa", "bin", "App_Web_old.dll")))
        Assert.False(Directory.Exists(Path.Combine(l_str_copia, "completa", "images")))
    End Sub

    <Fact>
    Public Sub SinSitioRarLoRegistraYCorreLosScripts()
        Entorno.CrearBaseFenvovel("sinrar_bd", "4.1.10.40")
        Entorno.CrearAplicacion("sinrar", "sinrar_bd")
        Dim l_str_paquete = CrearPaquete("sinrar", False)

        Assert.Equal({TERMINADA}, Actualizar("/sinrar"))

        Assert.Equal("no existe rar para actualizar" & vbNewLine, File.ReadAllText(Path.Combine(l_str_paquete, "log.txt")))
        Assert.Equal({"41.A.Z5", "41.B.0"}, Ejecutados("sinrar_bd"))
        Assert.Equal("Started", Entorno.EstadoGrupo("SinrarPool"))
    End Sub

    <Fact>
    Public Sub UnFalloTrasDetenerElGrupoLoIniciaDeNuevo()
        Entorno.CrearBaseFenvovel("fallida_bd", "4.1.10.40")
        Entorno.CrearAplicacion("fallida", "fallida_bd")
        ' Without Rar.exe the site's backup fails after the pool was stopped.
        File.Delete(Path.Combine(CrearPaquete("fallida", True), "Rar.exe"))

        Assert.StartsWith("Ocurrió una excepción no controlada.", Actualizar("/fallida").Single())
        Assert.Equal("Started", Entorno.EstadoGrupo("FallidaPool"))
    End Sub

    <Fact>
    Public Sub SinExtraeBatElLogNoDiceExito()
        Entorno.CrearBaseFenvovel("sinextrae_bd", "4.1.10.40")
        Directory.CreateDirectory(Path.Combine(Entorno.CrearAplicacion("sinextrae", "sinextrae_bd"), "bin"))
        Dim l_str_paquete = CrearPaquete("sinextrae", True)
        File.Delete(Path.Combine(l_str_paquete, "extrae.bat"))

        Dim l_lst_mensajes = Actualizar("/sinextrae")

        Assert.StartsWith("error al copiar los directorio: ", l_lst_mensajes(0))
        Assert.Equal(TERMINADA, l_lst_mensajes.Last())
        Assert.Equal("error", File.ReadAllText(Path.Combine(l_str_paquete, "log.txt")))
    End Sub

    <Fact>
    Public Sub SinGrupoNoTocaElGrupoNiEscribeElLog()
        Entorno.CrearBaseFenvovel("sinpool_bd", "4.1.10.40")
        Entorno.CrearAplicacion("sinpool", "sinpool_bd")
        Dim l_str_paquete = CrearPaquete("sinpool", True)
        Dim l_lst_mensajes As List(Of String)
        Using l_frm = Entorno.Abrir()
            Entorno.Elegir(l_frm, "Default Web Site", "/sinpool")
            Entorno.Control(Of TextBox)(l_frm, "txtGrupoApps").Text = ""
            l_lst_mensajes = Entorno.Iniciar(l_frm)
        End Using

        Assert.Equal({"Debe seleccionar los datos"}, l_lst_mensajes)
        Assert.Null(Entorno.EstadoGrupo("SinpoolPool"))
        Assert.False(File.Exists(Path.Combine(l_str_paquete, "log.txt")))
    End Sub
End Class
