' Declares an IIS management contract: tables of sites and directories, an application-group
' lookup by site and application, and starting or stopping a group.
Imports Microsoft.Web.Administration

Public Interface ControlIIS

    Function f_dtt_obtenerSitios() As DataTable

    Function f_str_grupoAplicaciones(ByVal p_str_sitio As String, ByVal p_str_aplicacion As String) As String

    Sub s_iniciarGrupoAplicaciones(ByVal p_str_grupo As String)

    Sub s_detenerGrupoAplicaciones(ByVal p_str_grupo As String)

    Function f_dtt_obtenerDirectorios(ByVal p_sitio As String) As DataTable

    Function f_int_getTipoObjIIs() As Object

End Interface
