' Shared helpers for the deployment tool: rebuilding connection strings, locating an application's
' physical folder, running external processes and batch scripts, writing text files, deleting
' compiled App_Web assemblies, reading IIS combo selections and taking a timestamped site backup.
' A backup builds an archiver command line, runs it through s_ejecutarProceso and then optionally
' hands the same folder to the database backup. The helpers report errors in different ways: some
' show a message box and return a status string or let the user decide whether to continue, while
' others throw with the failing command attached.
Imports System.Data.SqlClient
Imports System.IO
Imports System.DirectoryServices
Public Class Util

    ''' <summary>
    ''' Archiver exclusion switches, one -x per folder pattern, inserted into the backup command
    ''' only when p_bol_backupSYS is true; the leading and trailing spaces keep them separated from
    ''' the surrounding arguments.
    ''' </summary>
    Public Shared a_str_carpetasNoSYS As String = " -x*\images* -x*\ayuda* -x*\archivos* -x*\plantillas* -x*\reportes* "

    ''' <summary>
    ''' Tells f_str_asegurartextoCombobox where the selected IIS item lives: valor means the combo's
    ''' SelectedValue, cadena means its Text.
    ''' </summary>
    Enum enu_tiposObjIIS
        valor = 1
        cadena = 2
    End Enum
    ''' <summary>
    ''' Rebuilds a SQL Server connection string from the catalog, server, and either integrated
    ''' security or user and password. Keys are matched on a lowered copy whose indexes line up with
    ''' the original. Each value is read up to the next ";", so every key used must be followed by
    ''' one (s_ajustarCadena appends a final one); otherwise the length goes negative and Substring
    ''' throws. For example, "Data Source=srv;Initial Catalog=db;user id=u;pwd=p;" yields "Data
    ''' Source=srv;user id=u;pwd=p;initial catalog=db;".
    ''' </summary>
    Public Shared Function f_str_cadenaAusar(ByVal p_str_cadena As String) As String

        Dim l_str_resp, l_str_clave, l_str_catalogo, l_str_servidor, l_str_usuario As String
        l_str_servidor = ""
        l_str_clave = ""
        l_str_catalogo = ""
        l_str_usuario = ""
        l_str_resp = ""
        Dim l_str_cadenaMin = p_str_cadena.ToLower
        ' "log=" matches the end of "Initial Catalog=", so the value begins 4 characters after the
        ' match and ends before the next ";".
        If l_str_cadenaMin.Contains("log=") Then l_str_catalogo = p_str_cadena.Substring(l_str_cadenaMin.IndexOf("log=") + 4, p_str_cadena.IndexOf(";", l_str_cadenaMin.IndexOf("log=")) - (l_str_cadenaMin.IndexOf("log=") + 4))
        ' With "Data Source=srv;" the "source=" match is at 5, giving a start of 12, and the ";"
        ' at 15 gives length 3, which is "srv".
        If l_str_cadenaMin.Contains("source=") Then l_str_servidor = p_str_cadena.Substring(l_str_cadenaMin.IndexOf("source=") + 7, p_str_cadena.IndexOf(";", l_str_cadenaMin.IndexOf("source=") + 7) - (l_str_cadenaMin.IndexOf("source=") + 7))

        ' Any occurrence of "integrated" switches to Windows authentication, and any user or
        ' password in the input is then ignored.
        If l_str_cadenaMin.Contains("integrated") Then
            l_str_resp = "Data Source=" + l_str_servidor & ";Initial Catalog=" + l_str_catalogo + "; Integrated Security = true"
        Else

            If l_str_cadenaMin.Contains("pwd=") Then l_str_clave = p_str_cadena.Substring(l_str_cadenaMin.IndexOf("pwd=") + 4, p_str_cadena.IndexOf(";", l_str_cadenaMin.IndexOf("pwd=")) - (l_str_cadenaMin.IndexOf("pwd=") + 4))
            ' A bare "id=" is found inside "user id=", and the first such occurrence is the one
            ' taken.
            If l_str_cadenaMin.Contains("id=") Then l_str_usuario = p_str_cadena.Substring(l_str_cadenaMin.IndexOf("id=") + 3, p_str_cadena.IndexOf(";", l_str_cadenaMin.IndexOf("id=")) - (l_str_cadenaMin.IndexOf("id=") + 3))
            l_str_resp = "Data Source=" + l_str_servidor & ";" _
            & "user id=" + l_str_usuario & ";" _
            & "pwd=" + l_str_clave & ";" _
            & "initial catalog=" + l_str_catalogo & ";"

        End If
        Return l_str_resp
    End Function

    Public Shared Sub s_inicializarDir(ByRef a_str_pathOrigen As String, ByRef a_str_pathScripts As String)

        ' Both paths are built from the process's current directory, not the executable's folder,
        ' and are handed back through the ByRef arguments.
        a_str_pathOrigen = IO.Directory.GetCurrentDirectory + "\sitio"
        a_str_pathScripts = IO.Directory.GetCurrentDirectory + "\scripts"

    End Sub

    ''' <summary>
    ''' Resolves an application's physical folder from its web configuration. "\ROOT" becomes the
    ''' virtual path "/", the configuration's file path is lowercased, and everything from the
    ''' character before "web.c" onward is cut, e.g. "C:\Sites\App\Web.config" gives "c:\sites\app".
    ''' Without "web.c" in the path the result is empty.
    ''' </summary>
    Public Shared Function f_str_dirFisico(ByVal p_str_dir As String, ByVal p_str_sitio As String) As String
        If p_str_dir = "\ROOT" Then p_str_dir = "/"
        Dim l_con_conf = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(p_str_dir, p_str_sitio)
        Dim l_str_resp = l_con_conf.FilePath.ToLower
        If l_str_resp.Contains("web.c") Then
            Return l_str_resp.Substring(0, l_str_resp.IndexOf("web.c") - 1)
        Else : Return ""
        End If
    End Function

    'es la bandera de los parametros usados por el rar.exe
    'yo =siempre sobrescriba los archivos que hay
    'a = añade
    'ep1 excluye el directorio raiz de los archivos
    '-ep1 no copia la ruta raiz sino lo que hay dentro
    Public Shared Function f_str_copiarDirectorio(ByVal p_str_origen As String, ByVal p_str_destino As String) As String
        Try
            ' The destination is wrapped in double quotes so a path with spaces reaches the batch
            ' file as one argument; any failure is shown to the user and reported as "error"
            ' instead of being thrown.
            ejecutarProceso_Bat("extrae.bat", """" & p_str_destino & """")
            Return ""
        Catch ex As Exception
            MsgBox("error al copiar los directorio: " & ex.ToString)
            Return "error"
        End Try

    End Function

    Private Shared Sub ejecutarProceso_Bat(ByVal strRutaEjecutable As String, ByVal str_Parametros As String)

        Dim pProceso As New Process
        With pProceso
            .StartInfo.FileName = strRutaEjecutable
            .StartInfo.Arguments = str_Parametros
            .StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            .Start()
            ' The wait polls HasExited continuously; every five minutes the user either kills the
            ' process or restarts the five-minute window.
            Dim t1 As Date = Now
            While Not .HasExited
                If t1.AddMinutes(5) < Now Then
                    If MsgBox("El script '" & strRutaEjecutable & "' lleva cinco minutos y no termina su ejecución. ¿Detener y continuar con el siguiente? Elija No para esperar otros 5 minutos.", MsgBoxStyle.YesNo, "") = MsgBoxResult.Yes Then
                        .Kill()
                    Else : t1 = Now
                    End If
                End If
            End While
        End With

    End Sub

    Public Shared Sub s_guardarLog(ByVal p_str_error As String)
        ' The log file is written with append off, so each call replaces the previous log content.
        f_str_guardarArchivoPlano(IO.Directory.GetCurrentDirectory + "/log.txt", p_str_error)
    End Sub

    Public Shared Function f_str_guardarArchivoPlano(ByVal p_str_ruta As String, ByVal p_str_texto As String) As String
        ' The writer is opened before the Try, so a failure to create the file propagates instead
        ' of being returned as a message; write errors return their message, and the writer is
        ' closed in every case.
        Dim l_iow_archivo = New StreamWriter(p_str_ruta, False)
        f_str_guardarArchivoPlano = ""
        Try
            l_iow_archivo.Write(p_str_texto)
        Catch ex As Exception
            f_str_guardarArchivoPlano = ex.Message
        Finally
            l_iow_archivo.Close()
        End Try

    End Function

    Public Shared Sub s_eliminarDLLsAppWeb(ByVal p_str_pathFisico As String)
        Dim l_arr_archivos = Directory.GetFiles(p_str_pathFisico + "\bin\")
        For i As Integer = 0 To l_arr_archivos.Length - 1
            Dim archivo = l_arr_archivos(i)
            ' Only files whose lowercased name starts with app_web_ are deleted; if a deletion
            ' fails, answering No stops the loop and leaves the remaining files in place.
            If IO.Path.GetFileName(archivo).ToLower.StartsWith("app_web_") Then
                Try
                    File.Delete(archivo)
                Catch ex As Exception
                    If MsgBox("error al eliminar archivo " + archivo + "de la versión anterior: " + ex.ToString + " Continuar?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End Try
            End If
        Next
    End Sub

    Public Shared Sub s_ajustarCadena(ByRef p_cadena As String)
        ' Guarantees a trailing ";" so the last key read by f_str_cadenaAusar has a terminator.
        If Not p_cadena.EndsWith(";") Then
            p_cadena = p_cadena + ";"
        End If
    End Sub

    ''' <summary>
    ''' dependiendo el tipo de IIs obtiene el texto seleccionado. 
    ''' </summary>
    ''' <param name="p_bol_texto">bandera para indicar que se espera el texto del combo</param>
    Public Shared Function f_str_asegurartextoCombobox(ByVal p_cmb As ComboBox, ByVal p_iis As ControlIIS, Optional p_bol_texto As Boolean = False) As String
        Dim l_obj_tipoIIs As Object
        If p_bol_texto Then
            Return p_cmb.Text
        End If
        ' IISVersion6 returns valor because its sites display a description but are keyed by entry
        ' name, while the 7 and 7.5 versions return cadena because name and key coincide; an empty
        ' selection of the chosen kind falls through to the exception.
        l_obj_tipoIIs = p_iis.f_int_getTipoObjIIs()
        If l_obj_tipoIIs = enu_tiposObjIIS.valor Then
            If p_cmb.SelectedValue.ToString <> "" Then
                Return p_cmb.SelectedValue.ToString
            End If
        ElseIf l_obj_tipoIIs = enu_tiposObjIIS.cadena Then
            If p_cmb.Text <> "" Then
                Return p_cmb.Text
            End If
        End If
        Throw New ApplicationException("No se logro detectar el valor del combobox: " + p_cmb.Name)
    End Function

    Public Shared Sub s_ejecutarProceso(ByVal p_str_instruccion As String)
        Try
            ' Shell is told to wait, so the caller blocks until the archiver or other process
            ' exits; failures are rethrown with the command text attached.
            Shell(p_str_instruccion, AppWinStyle.MinimizedNoFocus, True)
        Catch ex As Exception
            Throw New Exception("Fallo al ejecutar: [[ " & p_str_instruccion & " ]]:" & ex.Message)
        End Try
    End Sub

    Public Shared Function f_str_backupActual(ByVal p_str_sitioActual As String, ByVal p_str_conexion As String, ByVal p_bol_backupSYS As Boolean, ByVal p_bol_backupBD As Boolean) As String

        Dim l_str_pathBackup As String = ""
        f_str_backupActual = ""
        ' DirectoryInfo is used only to turn "Rar.exe" into a full path under the current
        ' directory.
        Dim l_str_rar As String = New System.IO.DirectoryInfo("Rar.exe").FullName
        ' The folder name carries a minute-level timestamp, so two backups started in the same
        ' minute share one folder.
        l_str_pathBackup = My.Application.Info.DirectoryPath & "\backup" & Now.ToString("yyyyMMdd-HHmm")
        If l_str_pathBackup <> "" Then
            If Not System.IO.Directory.Exists(l_str_pathBackup) Then System.IO.Directory.CreateDirectory(l_str_pathBackup)
            ' se agrago -ep1 para sacar la carpeta base

            'AQUÍ SE HACE EL BACKUP
            'For FENVOVEL 4.1.1.76 and another versions
            f_str_backupActual = l_str_rar & IIf(p_bol_backupSYS, a_str_carpetasNoSYS, "") & " -y a  -ep1 """ + l_str_pathBackup + "\backup" + Now.ToString("yyyyMMdd-HHmm") + """ """ & p_str_sitioActual & """"
            ' The archive file inside the new folder gets the same timestamped name, and the
            ' archive and site paths are quoted so spaces survive Shell's parsing.
            s_ejecutarProceso(f_str_backupActual)

            'AQUÍ SE HACE EL BACKUP DE LA BASE
            If p_bol_backupBD Then
                ' The database backup is given the same timestamped folder together with the
                ' connection string.
                ControlDatos.s_backupActualSQL(l_str_pathBackup, p_str_conexion)
            End If
        End If
        ' The caller receives the backup folder path, not the command line.
        Return l_str_pathBackup
    End Function


End Class
