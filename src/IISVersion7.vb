' Controls an IIS 7 server by querying WMI classes in the root\WebAdministration namespace.
' ApplicationPool instances are scanned by name to stop or start one, Site instances are listed,
' and Application instances are filtered by site to list paths and to find an application's pool.
' Every method runs a fresh WMI query and walks all instances in order, keeping no state between
' calls. Sites are listed with their name in both ID and SITIO, so f_int_getTipoObjIIs reports
' cadena and callers use the combo text; that name is also what the other methods compare against
' siteName.
Imports System.DirectoryServices
Imports System.Data.SqlClient
Public Class IISVersion7
    Implements ControlIIS
    Public Sub s_detenerGrupoAplicaciones(ByVal p_str_grupo As String) Implements ControlIIS.s_detenerGrupoAplicaciones
        Dim l_obj_grupos = GetObject("winmgmts:root\WebAdministration").InstancesOf("ApplicationPool")
        For Each l_obj_grupo In l_obj_grupos
            ' Only the first pool whose Name matches is stopped; when no pool matches, the method
            ' returns without error and without acting.
            If l_obj_grupo.Name = p_str_grupo Then
                l_obj_grupo.Stop()
                Exit Sub
            End If
        Next
    End Sub
    Public Sub s_iniciarGrupoAplicaciones(ByVal p_str_grupo As String) Implements ControlIIS.s_iniciarGrupoAplicaciones
        Dim l_obj_grupos = GetObject("winmgmts:root\WebAdministration").InstancesOf("ApplicationPool")
        For Each l_obj_grupo In l_obj_grupos
            If l_obj_grupo.Name = p_str_grupo Then
                l_obj_grupo.Start()
                Exit Sub
            End If
        Next
    End Sub

    Public Function f_dtt_obtenerDirectorios(ByVal p_sitio As String) As DataTable Implements ControlIIS.f_dtt_obtenerDirectorios
        Dim l_TBL_resp = New DataTable
        Dim l_row As DataRow
        l_TBL_resp.Columns.Add("DIR")
        Dim l_obj_servidorWeb = GetObject("winmgmts:root\WebAdministration").InstancesOf("Application")
        For Each l_dir In l_obj_servidorWeb
            ' Application instances of every site come back, so filtering by siteName keeps only
            ' the requested site's paths, e.g. "/" for its root application and "/app" for a
            ' child.
            If l_dir.siteName = p_sitio Then
                l_row = l_TBL_resp.NewRow
                l_row.Item("DIR") = l_dir.path
                l_TBL_resp.Rows.Add(l_row)
            End If
        Next
        Return l_TBL_resp
    End Function

    Public Function f_dtt_obtenerSitios() As DataTable Implements ControlIIS.f_dtt_obtenerSitios
        Dim l_TBL_resp = New DataTable
        Dim l_row As DataRow
        l_TBL_resp.Columns.Add("SITIO")
        l_TBL_resp.Columns.Add("ID")
        Dim l_objServidorWeb = GetObject("winmgmts:root\WebAdministration").InstancesOf("Site")
        For Each l_objeto In l_objServidorWeb
            l_row = l_TBL_resp.NewRow
            l_row.Item("id") = l_objeto.Name
            l_row.Item("sitio") = l_objeto.Name
            l_TBL_resp.Rows.Add(l_row)
        Next
        Return l_TBL_resp
    End Function

    Public Function f_str_grupoAplicaciones(ByVal p_str_sitio As String, ByVal p_str_aplicacion As String) As String Implements ControlIIS.f_str_grupoAplicaciones
        'nota probar si se puede obtener el nombre del dir mas facil
        Dim l_obj_servidorWeb = GetObject("winmgmts:root\WebAdministration").InstancesOf("Application")
        For Each l_dir In l_obj_servidorWeb
            ' Both site name and application path must match, so the same path in two sites is
            ' told apart; an empty string means no application matched.
            If l_dir.siteName = p_str_sitio AndAlso l_dir.path = p_str_aplicacion Then
                Return l_dir.ApplicationPool
            End If
        Next
        Return ""
    End Function

    Public Function f_int_getTipoObjIIs() As Object Implements ControlIIS.f_int_getTipoObjIIs
        Return Util.enu_tiposObjIIS.cadena
    End Function
End Class
