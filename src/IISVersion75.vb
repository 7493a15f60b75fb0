' Implements the same IIS control operations as the other versions through the
' Microsoft.Web.Administration API, indexing collections by name instead of scanning every
' instance. The site name fills both ID and SITIO, so the value a caller picks from the site list
' is exactly the key that f_dtt_obtenerDirectorios and f_str_grupoAplicaciones use to index Sites.
' Application paths are returned as stored in configuration and are compared verbatim when
' resolving an application's pool.
Imports System.DirectoryServices
Imports Microsoft.Web.Administration

''' <summary>
''' IIS 7.5 access through Microsoft.Web.Administration. Each method opens a new ServerManager,
''' reads the current configuration and disposes of it.
''' </summary>
Public Class IISVersion75
    Implements ControlIIS
    Public Sub s_detenerGrupoAplicaciones(ByVal p_str_grupo As String) Implements ControlIIS.s_detenerGrupoAplicaciones
        Using l_obj_ServMan = New ServerManager()
            ' The indexer looks the pool up by exact name, and the pool is stopped while its
            ' ServerManager is still open, since the pool object comes from that manager.
            Dim l_objGrupo = l_obj_ServMan.ApplicationPools(p_str_grupo)
            l_objGrupo.Stop()
        End Using
    End Sub
    Public Sub s_iniciarGrupoAplicaciones(ByVal p_str_grupo As String) Implements ControlIIS.s_iniciarGrupoAplicaciones
        Using l_obj_ServMan = New ServerManager()
            Dim l_objGrupo = l_obj_ServMan.ApplicationPools(p_str_grupo)
            l_objGrupo.Start()
        End Using
    End Sub

    Public Function f_dtt_obtenerDirectorios(ByVal p_sitio As String) As DataTable Implements ControlIIS.f_dtt_obtenerDirectorios
        Dim l_TBL_resp = New DataTable
        Dim l_row As DataRow
        l_TBL_resp.Columns.Add("DIR")
        Using l_objServidorWeb = New ServerManager()
            ' Lists every application of the named site, including the root application whose path
            ' is "/".
            For Each l_objeto In l_objServidorWeb.Sites(p_sitio).Applications
                l_row = l_TBL_resp.NewRow
                l_row.Item("DIR") = l_objeto.Path
                l_TBL_resp.Rows.Add(l_row)
            Next
        End Using
        Return l_TBL_resp
    End Function

    Public Function f_dtt_obtenerSitios() As DataTable Implements ControlIIS.f_dtt_obtenerSitios
        Dim l_TBL_resp = New DataTable
        Using l_objServidorWeb = New ServerManager()
            Dim l_row As DataRow
            l_TBL_resp.Columns.Add("SITIO")
            l_TBL_resp.Columns.Add("ID")
            For Each l_objeto In l_objServidorWeb.Sites
                l_row = l_TBL_resp.NewRow
                l_row.Item("id") = l_objeto.Name
                l_row.Item("sitio") = l_objeto.Name
                l_TBL_resp.Rows.Add(l_row)
            Next
        End Using
        Return l_TBL_resp
    End Function

    Public Function f_str_grupoAplicaciones(ByVal p_str_sitio As String, ByVal p_str_aplicacion As String) As String Implements ControlIIS.f_str_grupoAplicaciones
        'nota probar si se puede obtener el nombre del dir mas facil
        Using l_objServidorWeb = New ServerManager()
            Dim l_obj_sitio = l_objServidorWeb.Sites(p_str_sitio)
            For Each l_objeto In l_obj_sitio.Applications
                If l_objeto.Path = p_str_aplicacion Then
                    ' Returning from inside Using still disposes the ServerManager; when no
                    ' application path matches, the empty string after the block is returned.
                    Return l_objeto.ApplicationPoolName
                End If
            Next
        End Using
        Return ""
    End Function

    Public Function f_int_getTipoObjIIs() As Object Implements ControlIIS.f_int_getTipoObjIIs
        Return Util.enu_tiposObjIIS.cadena
    End Function
End Class
