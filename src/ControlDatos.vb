Imports Actualizador_FENVOVEL.fenvovel_datos
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data

''' <summary>
''' Each method builds its own SqlClient GenericDatabase from the connection string it is given.
''' </summary>
Public Class ControlDatos
    ''' <summary>
    ''' The Boolean results come back as the strings "True" or "False".
    ''' </summary>
    Public Shared Function f_bol_ValidarConexion(ByVal p_str_cadena As String) As String
        'Database las asigna serán la Conexión a la BD que se esta utilizando actualmente
        Dim l_DbConnection As DbConnection
        Dim l_DbProviderFactory As DbProviderFactory

        ' Creamos el proveeder de factoria para crear la conexion
        l_DbProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient")
        ' Creamos el objeto de la base de datos
        Dim l_db_Database As Database = New GenericDatabase(p_str_cadena, l_DbProviderFactory)
        Try



            'Obtenemos la conexión a la BD
            l_DbConnection = l_db_Database.CreateConnection
            ' Creamos un comando de la BD
            Dim l_cmd_Comando As SqlCommand = l_DbConnection.CreateCommand
            ' This succeeds only if the server is reachable and the table gen_config exists.
            l_cmd_Comando.CommandText = "select id from gen_config"
            l_cmd_Comando.CommandType = CommandType.Text
            'Ejecutamos la consulta 
            l_db_Database.ExecuteNonQuery(l_cmd_Comando)
            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function

    Public Shared Function f_str_obtenerCadena(ByVal p_str_dir As String, ByVal p_str_sitio As String) As String
        ' The "\ROOT" site directory maps to the root virtual path.
        If (p_str_dir = "\ROOT") Then p_str_dir = "/"
        Dim l_Configuration As Configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(p_str_dir, p_str_sitio)

        If l_Configuration Is Nothing = False Then
            ' Returns "" when there is no configuration, no connection strings, or no "fenvovel2008"
            ' entry.
            If l_Configuration.ConnectionStrings.ConnectionStrings.Count > 0 Then
                Dim l_ConnectionStringSettings As ConnectionStringSettings = l_Configuration.ConnectionStrings.ConnectionStrings("fenvovel2008")

                If (IsNothing(l_ConnectionStringSettings) = False) Then
                    Return l_ConnectionStringSettings.ConnectionString
                End If
            End If

        End If

        Return ""
    End Function

    Public Shared Function f_str_ejecutarArchivoSQL(ByVal str_path As String, ByVal p_str_cadena As String) As String
        Dim str_mensajeError = ""
        ' Encoding.Default is the system ANSI code page, so non-ASCII text in scripts saved in
        ' another encoding reads wrongly.
        Dim l_objReader As New System.IO.StreamReader(str_path, System.Text.Encoding.Default)
        Dim l_lineas As String = ""

        l_lineas &= l_objReader.ReadToEnd()
        l_objReader.Close()


        ' GO splits batches only when it stands alone between CRLFs. A GO with trailing spaces, on
        ' LF-only lines, or on the first or last line stays in the SQL.
        Dim l_separador_sentencia() As String = {vbCrLf & "go" & vbCrLf, vbCrLf & "GO" & vbCrLf, vbCrLf & "Go" & vbCrLf, vbCrLf & "gO" & vbCrLf}


        ' RemoveEmptyEntries drops empty batches between consecutive GOs, but whitespace-only
        ' batches remain.
        For Each sentencia As String In l_lineas.Split(l_separador_sentencia, StringSplitOptions.RemoveEmptyEntries)
            ' The first "use ... FENVOVEL_Web" is removed, so the batch runs against the database
            ' named in the connection string. "use " matches anywhere, case-insensitively.
            If (sentencia.IndexOf("use ", StringComparison.CurrentCultureIgnoreCase) >= 0) Then
                If (sentencia.IndexOf("FENVOVEL_Web", StringComparison.CurrentCultureIgnoreCase) >= 0) Then
                    If sentencia.IndexOf("[", 0, sentencia.IndexOf("FENVOVEL_Web", StringComparison.CurrentCultureIgnoreCase)) >= 0 Then
                        ' +13 also removes the closing bracket. For "use [FENVOVEL_Web]", 5 + 13 - 0 =
                        ' 18 characters, the whole text.
                        sentencia = sentencia.Remove(sentencia.IndexOf("use ", StringComparison.CurrentCultureIgnoreCase), sentencia.LastIndexOf("FENVOVEL_Web", StringComparison.CurrentCultureIgnoreCase) + 13 - sentencia.IndexOf("use ", StringComparison.CurrentCultureIgnoreCase))
                    Else
                        sentencia = sentencia.Remove(sentencia.IndexOf("use ", StringComparison.CurrentCultureIgnoreCase), sentencia.LastIndexOf("FENVOVEL_Web", StringComparison.CurrentCultureIgnoreCase) + 12 - sentencia.IndexOf("use ", StringComparison.CurrentCultureIgnoreCase))
                    End If
                End If

            End If

            If sentencia <> "" Then
                Dim l_DbProviderFactory As DbProviderFactory
                ' Creamos el proveeder de factoria para crear la conexion
                l_DbProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient")
                ' Creamos el objeto de la base de datos
                Dim l_db_Database As Database = New GenericDatabase(p_str_cadena, l_DbProviderFactory)

                Try

                    'Obtenemos la conexión a la BD
                    Dim l_DbConnection As DbConnection = l_db_Database.CreateConnection
                    ' Creamos un comando de la BD
                    Dim l_cmd_Comando As SqlCommand = l_DbConnection.CreateCommand
                    l_cmd_Comando.CommandText = sentencia
                    l_cmd_Comando.CommandType = CommandType.Text
                    'Ejecutamos la consulta 
                    l_db_Database.ExecuteNonQuery(l_cmd_Comando)

                Catch ex As Exception

                    ' Messages are joined without a separator, and later batches still run after a
                    ' failure.
                    str_mensajeError &= ex.Message

                End Try
            End If
        Next

        If str_mensajeError <> "" Then
            ' Returns "" only when every batch succeeded. Otherwise the script path comes first.
            str_mensajeError = vbCrLf & str_path & " " & vbCrLf & str_mensajeError

        End If

        Return str_mensajeError

    End Function

    Public Shared Sub s_backupActualSQL(ByVal p_str_ruta As String, ByVal p_str_cadena As String)

        Dim str_nombre = ""
        ' Creamos el proveeder de factoria para crear la conexion
        Dim l_DbProviderFactory As DbProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient")
        ' Creamos el objeto de la base de datos
        Dim l_db_Database As Database = New GenericDatabase(p_str_cadena, l_DbProviderFactory)

        Try

            'Obtenemos la conexión a la BD
            Using l_DbConnection As DbConnection = l_db_Database.CreateConnection
                ' Validamos el estado de la conexión

                If l_DbConnection.State = ConnectionState.Closed Then
                    l_DbConnection.Open()

                End If
                ' Creamos un comando de la BD
                Dim l_cmd_Comando As SqlCommand = l_DbConnection.CreateCommand

                ' "HH" is the 24-hour clock, so 09:30 and 21:30 give different names on one day.
                str_nombre = l_cmd_Comando.Connection.Database & Now.ToString("yyyyMMdd-HHmm") & ".bak"


                ' A database name cannot be a parameter, so it is bracket-quoted with "]" doubled. The
                ' path refers to the SQL Server machine.
                l_cmd_Comando.CommandText = "BACKUP DATABASE [" & l_cmd_Comando.Connection.Database.Replace("]", "]]") & "] TO DISK=@ruta WITH NOFORMAT, INIT,  NAME = @nombre, NOSKIP, NOREWIND, NOUNLOAD,  STATS = 10 "
                l_cmd_Comando.Parameters.AddWithValue("@ruta", p_str_ruta & "\" & str_nombre)
                l_cmd_Comando.Parameters.AddWithValue("@nombre", l_cmd_Comando.Connection.Database)

                l_cmd_Comando.CommandType = CommandType.Text
                ' 12400 seconds is about 3.4 hours, which leaves room for large databases.
                l_cmd_Comando.CommandTimeout = 12400
                'Ejecutamos la consulta 
                l_cmd_Comando.ExecuteNonQuery()

                ' Validamos el estado de la conexión
                If l_DbConnection.State = ConnectionState.Open Then
                    l_DbConnection.Close()

                End If
            End Using
        Catch ex As Exception
            ' Throw ex restarts the stack trace at this line.
            Throw ex

        End Try

    End Sub


    Public Shared Function f_str_versionActual(ByVal p_str_cadena As String) As String
        Dim str_valores As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim str_version As String = ""
        Dim l_str_versionBD As String = ""
        ' Creamos el proveeder de factoria para crear la conexion
        Dim l_DbProviderFactory As DbProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient")
        ' Creamos el objeto de la base de datos
        Dim l_db_Database As Database = New GenericDatabase(p_str_cadena, l_DbProviderFactory)
        ' Errors are swallowed, so the result is whatever was built before the failure, possibly
        ' "".
        Try
            'Obtenemos la conexión a la BD
            Dim l_DbConnection As DbConnection = l_db_Database.CreateConnection
            ' Creamos un comando de la BD
            Dim l_cmd_Comando As SqlCommand = l_DbConnection.CreateCommand
            l_cmd_Comando.CommandText = "select valor  from gen_config where config='versionbd'"
            l_cmd_Comando.CommandType = CommandType.Text

            Dim dst As DataSet = l_db_Database.ExecuteDataSet(l_cmd_Comando)
            ' With no versionbd row, the result is "".
            If dst.Tables(0).Rows.Count > 0 Then
                l_str_versionBD = dst.Tables(0).Rows(0).Item("valor")
            End If

            If l_str_versionBD <> "" Then
                If CInt(l_str_versionBD.Split("."c)(0)) > 9 Then

                    str_version = str_valores.ToCharArray()(l_str_versionBD.Split("."c)(0) - 10)

                Else
                    str_version = l_str_versionBD.Split("."c)(0)
                End If

                If CInt(l_str_versionBD.Split("."c)(1)) > 9 Then
                    str_version &= "." & str_valores.ToCharArray()(l_str_versionBD.Split("."c)(1) - 10)
                Else
                    str_version &= "." & l_str_versionBD.Split("."c)(1)
                End If

                If CInt(l_str_versionBD.Split("."c)(2)) > 9 Then
                    If CInt(l_str_versionBD.Split("."c)(2)) > 35 Then
                        str_version &= "." & f_str_valorLetra(l_str_versionBD.Split("."c)(2))

                    Else
                        str_version &= "." & str_valores.ToCharArray()(l_str_versionBD.Split("."c)(2) - 10)
                    End If

                Else
                    str_version &= "." & l_str_versionBD.Split("."c)(2)
                End If

                If CInt(l_str_versionBD.Split("."c)(3)) > 9 Then
                    If CInt(l_str_versionBD.Split("."c)(3)) > 35 Then
                        str_version &= "." & f_str_valorLetra(l_str_versionBD.Split("."c)(3))

                    Else
                        str_version &= "." & str_valores.ToCharArray()(l_str_versionBD.Split("."c)(3) - 10)
                    End If

                Else
                    str_version &= "." & l_str_versionBD.Split("."c)(3)
                End If
            End If


        Catch ex As Exception

        End Try
        Return str_version
    End Function

    ''' <summary>
    ''' The index always works out to 25, so each level adds "Z". 40 gives "Z4", and 80 gives "ZZ8".
    ''' </summary>
    Public Shared Function f_str_valorLetra(ByVal p_int_valor As Integer) As String
        Dim str_valores As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim str_letra As String = ""

        str_letra = str_valores.ToCharArray()(p_int_valor - (p_int_valor - 25))

        If p_int_valor - 36 > 36 Then
            str_letra &= f_str_valorLetra(p_int_valor - 36)
        Else
            str_letra &= p_int_valor - 36
        End If
        Return str_letra

    End Function

End Class
