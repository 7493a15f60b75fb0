' Picks the database that callers work against. Building with a connection string stores it in a
' shared field, and CrearBaseDatos then treats its argument as a raw connection string; otherwise
' the argument is a configuration key. f_str_cadenaConexion supplies that value: the stored
' string, the key "fenvovel2008", or the application's first path segment on the test host.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Web


Namespace fenvovel_datos
Public Class conexion
    Const PRIMERAVEZ = "N/A"


    Dim Shared dbProviderFactory As DbProviderFactory = _
                        DbProviderFactories.GetFactory("System.Data.SqlClient")

    ''' <summary>
    ''' "N/A" means hostPruebas has not been read yet. It is read once per process, and a failed
    ''' read stores "" so it is not retried.
    ''' </summary>
    Shared m_str_hostPrueba As String = PRIMERAVEZ
    Shared m_str_cadenaConexion As String = ""

    Public Shared Function CrearBaseDatos(ByVal p_str_KeyConexion As String) As Database
        Dim l_con_conex As New conexion()

        If l_con_conex.f_bln_cadenaConexionPersonalizada() Then

            Return New GenericDatabase(p_str_KeyConexion, dbProviderFactory)
        End If
        ' Creamos la instancia a la base de datos
        Return DatabaseFactory.CreateDatabase(p_str_KeyConexion)
    End Function

    Public Function f_bln_cadenaConexionPersonalizada() As Boolean

        Return m_str_cadenaConexion <> ""


    End Function

    Public Function f_str_cadenaConexion() As String
        If f_bln_cadenaConexionPersonalizada() Then
            Return m_str_cadenaConexion
        End If


        Dim l_str_cadena As String

        l_str_cadena = "fenvovel2008"


        If Not HttpContext.Current Is Nothing Then

            If m_str_hostPrueba = PRIMERAVEZ Then
                ' cargar el Host para el cual se realizan las pruebas

                Try

                    m_str_hostPrueba = CStr(New System.Configuration.AppSettingsReader().GetValue("hostPruebas", GetType(String)))


                Catch ex As Exception
                    m_str_hostPrueba = ""

                End Try
            End If

            ' For ApplicationPath "/pruebas", Split gives {"", "pruebas"}, so the key becomes
            ' "pruebas".
            If HttpContext.Current.Request.Url.Host = m_str_hostPrueba Then
                ' estamos ejecutando en pruebas
                l_str_cadena = HttpContext.Current.Request.ApplicationPath.Split("/"c)(1)
            End If
        End If


        Return l_str_cadena

    End Function

    ''' <summary>
    ''' The field is shared, so this changes the result for every instance and every later call.
    ''' </summary>
    Public Sub New(ByVal p_str_cadenaConexion As String)
        m_str_cadenaConexion = p_str_cadenaConexion
    End Sub

    Public Sub New()

    End Sub
End Class
End Namespace
