' Updates a web application hosted in IIS from a Windows form. On load it works out which IIS
' management interface answers, keeps a matching ControlIIS object in m_iis, and fills the site
' list. Choosing a site refills the virtual directories, and choosing a directory fills the pool
' name and the database label. The update button checks the database connection, stops the pool,
' replaces the site's files from a rar package and runs the database scripts that follow the
' stored version. It then restarts the pool and saves a log. Every handler depends on m_iis, so
' s_obtenerVersionIIS has to run before any of them.
Imports System.DirectoryServices

Public Class Form1

#Region "Variables"

    ''' <summary>
    ''' Used as a folder to copy from, and with ".rar" added as the package file whose presence
    ''' decides whether files are installed. Both paths are filled by Util.s_inicializarDir before
    ''' they are read.
    ''' </summary>
    Dim a_str_pathOrigen As String
    Dim a_str_pathScripts As String = ""
    ''' <summary>
    ''' Stays Nothing until s_obtenerVersionIIS picks an implementation.
    ''' </summary>
    Dim m_iis As ControlIIS

#End Region

#Region "Eventos"

    ''' <summary>
    ''' Both backup options start checked. A failure in the probe or in the site listing shows one
    ''' message and leaves the lists empty.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        Try
            chk_bd.Checked = True
            chk_sys.Checked = True
            Me.s_obtenerVersionIIS()
            Me.s_obtenerSitios()
        Catch ex As Exception
            MsgBox("No se logró detectar objetos/sitios del IIS")
        End Try

    End Sub


    Private Sub btn_actualizar_Click(sender As Object, e As EventArgs) Handles btn_actualizar.Click
        ProgressBar1.Visible = True
        ProgressBar1.Increment(2)
        lbl.Text = "Iniciando Actualización"

        Dim a_str_versionAnterior As String = ""
        Dim a_str_backupWeb As String = ""
        Dim a_str_exito As String = ""
        ' Rar.exe is resolved against the current working directory. DirectoryInfo is used only to
        ' get its full path.
        Dim a_str_comandoRar As String = (New IO.DirectoryInfo("Rar.exe").FullName)
        Dim a_int_contador As Integer = 0
        Dim a_int_carpetasScripts As Integer
        Dim a_str_comandoScripts As String = ""

        Dim a_str_pathV As String = Util.f_str_asegurartextoCombobox(cmb_PathV, m_iis, True)
        Dim a_str_gp As String = txtGrupoApps.Text
        Dim a_bol_grupoDetenido As Boolean = False

        Try
            If a_str_pathV <> "" And a_str_gp <> "" Then
                'Inicializamos los objetos de escritorio para los comandos
                Util.s_inicializarDir(a_str_pathOrigen, a_str_pathScripts)

                Dim pathFisicoWeb As String = Util.f_str_dirFisico(a_str_pathV, Util.f_str_asegurartextoCombobox(cmb_sitios, m_iis, False))
                If pathFisicoWeb <> "" Then
                    Dim a_str_configDB As String
                    'Obtenemos la cadena del archivo web.config
                    a_str_configDB = ControlDatos.f_str_obtenerCadena(a_str_pathV, Util.f_str_asegurartextoCombobox(cmb_sitios, m_iis, False))

                    'getionamos la cadena del web.config
                    Util.s_ajustarCadena(a_str_configDB)
                    a_str_configDB = Util.f_str_cadenaAusar(a_str_configDB)
                    'obtenemos la versión en BD
                    a_str_versionAnterior = ControlDatos.f_str_versionActual(a_str_configDB)
                    ' The stored version is read before this check, and the pool is stopped only
                    ' once the connection has passed.
                    If ControlDatos.f_bol_ValidarConexion(a_str_configDB) Then

                        'I. Detenemos el sitio al que le vamos a cambiar la versión
                        Dim a_int_incremento As Integer = 80
                        m_iis.s_detenerGrupoAplicaciones(a_str_gp)
                        a_bol_grupoDetenido = True
                        ProgressBar1.Increment(5)
                        lbl.Text = "Grupo de aplicaciones detenido"

                        'II.Realizamos las copias
                        If (IO.File.Exists(a_str_pathOrigen & ".rar")) Then
                            Me.Refresh()
                            a_str_backupWeb = Util.f_str_backupActual(pathFisicoWeb, a_str_configDB, chk_sys.Checked, chk_bd.Checked)

                            'III. instalAR PAQUETE EN EL SITIO
                            '------------------------------------------
                            'Eliminamos la versión anterior
                            Util.s_eliminarDLLsAppWeb(pathFisicoWeb)
                            ProgressBar1.Increment(5)
                            lbl.Text = "Versión Web anterior removida"

                            'Copiamos el nuevo paquete sobre el sitio
                            Me.Refresh()
                            a_str_exito &= Util.f_str_copiarDirectorio(a_str_pathOrigen, pathFisicoWeb)
                            ProgressBar1.Increment(10)
                            lbl.Text = "Directorios actualizados"
                            Me.Refresh()

                            a_int_carpetasScripts = My.Computer.FileSystem.GetDirectories(a_str_pathScripts).Count
                            If a_int_carpetasScripts > 0 Then
                                a_int_incremento = 80 / a_int_carpetasScripts
                            End If

                        Else
                            'no tenemos backup porque no hay paquete nuevo
                            a_str_exito &= "no existe rar para actualizar" & vbNewLine
                            m_iis.s_iniciarGrupoAplicaciones(a_str_gp)
                        End If

                        ' Only a scripts folder holding exactly one file is treated as the scripts
                        ' archive. With zero or several files the database step is skipped and
                        ' noted in the log.
                        If My.Computer.FileSystem.GetFiles(a_str_pathScripts).Count = 1 Then
                            '------------------------------------------
                            'IV.componemos los comandos de descompresión del paquete de actualización de la BD
                            '------------------------------------------
                            a_str_comandoScripts = a_str_comandoRar & " -y  x " & My.Computer.FileSystem.GetFiles(a_str_pathScripts)(0) & "   " & a_str_pathScripts & "\ *.*"
                            Util.s_ejecutarProceso(a_str_comandoScripts)

                            For Each dir As String In My.Computer.FileSystem.GetDirectories(a_str_pathScripts).OrderBy(Function(d) d)
                                If a_str_versionAnterior.Split(".")(2).ToLower = dir.Split(".")(1).ToLower And a_str_versionAnterior.Split(".")(3).ToLower = dir.Split(".")(2).ToLower And a_str_versionAnterior.Split(".")(1).ToLower = IO.Path.GetFileName(dir).Split(".")(0).Substring(1, 1).ToLower Then
                                    a_int_contador += 1
                                ElseIf a_int_contador > 0 Then
                                    lbl.Text = "Actualización Versión: " & IO.Path.GetFileName(dir)
                                    ProgressBar1.Increment(a_int_incremento)
                                    Me.Refresh()

                                    'Iteramos sobre cada script de bd
                                    For Each archivo As String In My.Computer.FileSystem.GetFiles(dir)
                                        ' Every file except .bat files is run as SQL against the
                                        ' site's database. Each result text is appended to the
                                        ' log.
                                        If Not archivo.EndsWith(".bat") Then
                                            a_str_exito &= ControlDatos.f_str_ejecutarArchivoSQL(archivo, a_str_configDB)
                                        End If
                                    Next
                                End If
                            Next

                            ' A count of zero means no folder matched the stored version, so no
                            ' scripts ran.
                            If a_int_contador = 0 Then
                                'información del log de la actualización
                                a_str_exito &= "no existe carpeta actual de scripts del sitio para actualizar" & vbNewLine
                            End If
                        Else
                            'información del log de la actualización
                            a_str_exito &= "no existe rar de scripts del sitio para actualizar" & vbNewLine
                        End If

                        'V. Iniciamos el sitio al que le cambiamos la versión
                        m_iis.s_iniciarGrupoAplicaciones(a_str_gp)
                        a_bol_grupoDetenido = False
                        lbl.Text = "Sitio iniciado nuevamente"
                        ' The message appears before the log is written.
                        MsgBox("Actualización Terminada. Por favor revise el archivo log.txt que se generó.", MsgBoxStyle.OkOnly)
                        ' An empty log text means no step reported anything. The backup result
                        ' text is then added to the success line.
                        If a_str_exito = "" Then
                            a_str_exito = "Actualización realizada con éxito." & vbNewLine & a_str_backupWeb
                        End If
                        Util.s_guardarLog(a_str_exito)
                        ' The form closes only on this path. Validation failures leave it open for
                        ' another try.
                        Me.Close()

                    Else
                        MsgBox("No se logró hacer una conexión con la cadena: " & a_str_configDB, MsgBoxStyle.OkOnly)
                    End If

                Else
                    MsgBox("No se logró encontrar el archivo web.config del sitio.", MsgBoxStyle.OkOnly)
                End If

            Else
                MsgBox("Debe seleccionar los datos", MsgBoxStyle.OkOnly)
            End If

        Catch ex As Exception
            ' A failure after the pool was stopped starts it again before the error is reported.
            If a_bol_grupoDetenido Then m_iis.s_iniciarGrupoAplicaciones(a_str_gp)
            MsgBox("Ocurrió una excepción no controlada. Enviar este mensaje a QUAVAVAN: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the pool name and shows server/database taken from the web.config connection string.
    ''' For "Data Source=srv;Initial Catalog=db", the first ";" piece gives "srv" and the last "="
    ''' piece gives "db", so the label reads "srv/db". This requires the server to be the first key
    ''' and the database the last.
    ''' </summary>
    Private Sub cmb_PathV_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_PathV.SelectedIndexChanged
        txtGrupoApps.Text = m_iis.f_str_grupoAplicaciones(Util.f_str_asegurartextoCombobox(cmb_sitios, m_iis, False), Util.f_str_asegurartextoCombobox(cmb_PathV, m_iis, True))
        Dim str_cadena As String = ControlDatos.f_str_obtenerCadena(Util.f_str_asegurartextoCombobox(cmb_PathV, m_iis, True), Util.f_str_asegurartextoCombobox(cmb_sitios, m_iis, False))
        Util.s_ajustarCadena(str_cadena)
        str_cadena = Util.f_str_cadenaAusar(str_cadena)
        lbl_bd.Text = str_cadena.Split(";")(0).Split("=")(1) & "/" & str_cadena.Split("=")(str_cadena.Split("=").Length - 1).Replace(";", "")
    End Sub

    ''' <summary>
    ''' Changing the site rebuilds the virtual directory list for that site.
    ''' </summary>
    Private Sub cmb_sitios_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_sitios.SelectedIndexChanged
        s_obtenerDirectorios(Util.f_str_asegurartextoCombobox(cmb_sitios, m_iis, False))
    End Sub

#End Region

#Region "Métodos"

    ''' <summary>
    ''' The DataTable returned by m_iis must have SITIO and ID columns. Setting DataSource raises
    ''' the selection events, which fill the dependent controls.
    ''' </summary>
    Public Sub s_obtenerSitios()
        cmb_sitios.Items.Clear()
        cmb_sitios.DisplayMember = "SITIO"
        cmb_sitios.ValueMember = "ID"
        cmb_sitios.DataSource = m_iis.f_dtt_obtenerSitios
    End Sub

    ''' <summary>
    ''' Each row's DIR value becomes one plain item in the path combo.
    ''' </summary>
    Public Sub s_obtenerDirectorios(p_sitio As String)
        cmb_PathV.Items.Clear()
        Dim a_dtt_dirs As DataTable = m_iis.f_dtt_obtenerDirectorios(p_sitio)
        For Each a_drr_fila As DataRow In a_dtt_dirs.Rows
            cmb_PathV.Items.Add(a_drr_fila("DIR"))
        Next
    End Sub

    Public Sub s_obtenerVersionIIS()
        Try
            Using iis As DirectoryEntry = New DirectoryEntry("IIS://localhost/W3SVC")
                For Each child As DirectoryEntry In iis.Children
                    child.Dispose()
                    Exit For
                Next
            End Using
            m_iis = New IISVersion6
        Catch iis6 As Exception
            Try
                Dim iis As Object = GetObject("winmgmts:root\WebAdministration")
                Dim instances As Object = iis.InstancesOf("Site")
                ' Enumerating the first instance makes the WMI query actually run, so a missing
                ' namespace throws here.
                For Each objitem As Object In instances
                    Exit For
                Next
                m_iis = New IISVersion7
            Catch iis7 As Exception
                m_iis = New IISVersion75
            End Try
        End Try

    End Sub

#End Region

End Class
