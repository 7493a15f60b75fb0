Imports System.DirectoryServices
Imports System.Data.SqlClient
Public Class IISVersion6
    Implements ControlIIS
    Public Sub s_detenerGrupoAplicaciones(ByVal p_str_grupo As String) Implements ControlIIS.s_detenerGrupoAplicaciones
        Dim l_obj_grupo = GetObject("IIS://localhost/w3svc/AppPools/" + p_str_grupo)
        l_obj_grupo.Stop()
    End Sub
    Public Sub s_iniciarGrupoAplicaciones(ByVal p_str_grupo As String) Implements ControlIIS.s_iniciarGrupoAplicaciones
        Dim l_obj_grupo = GetObject("IIS://localhost/w3svc/AppPools/" + p_str_grupo)
        l_obj_grupo.Start()
    End Sub

    Public Function f_dtt_obtenerDirectorios(ByVal p_sitio As String) As DataTable Implements ControlIIS.f_dtt_obtenerDirectorios
        Dim l_TBL_resp = New DataTable
        l_TBL_resp.Columns.Add("DIR")
        Dim l_dir = New DirectoryEntry("IIS://localhost/W3SVC/" + p_sitio)
        ' Only first-level children of the site's Root virtual directory are listed, and the loop
        ' reuses l_dir as its iteration variable; a child named app becomes the row DIR "/app".
        Dim l_ent = l_dir.Children.Find("Root", "IIsWebVirtualDir")
        For Each l_dir In l_ent.Children
            Dim l_row As DataRow = l_TBL_resp.NewRow
            l_row.Item("DIR") = "/" + l_dir.Name
            l_TBL_resp.Rows.Add(l_row)
        Next
        Return l_TBL_resp
    End Function

    Public Function f_dtt_obtenerSitios() As DataTable Implements ControlIIS.f_dtt_obtenerSitios
        Dim l_TBL_resp = New DataTable
        Dim l_dir = New DirectoryEntry("IIS://localhost/W3SVC")
        Dim l_row As DataRow
        l_TBL_resp.Columns.Add("SITIO")
        l_TBL_resp.Columns.Add("ID")
        For Each l_objeto As DirectoryEntry In l_dir.Children
            ' Children that are not web servers are skipped; DataTable matches column names
            ' case-insensitively, so "id" and "sitio" fill the ID and SITIO columns.
            If l_objeto.SchemaClassName = "IIsWebServer" Then
                l_row = l_TBL_resp.NewRow
                l_row.Item("id") = l_objeto.Name
                l_row.Item("sitio") = l_objeto.Properties("ServerComment").Value.ToString
                l_TBL_resp.Rows.Add(l_row)
            End If
        Next
        Return l_TBL_resp
    End Function

    Public Function f_str_grupoAplicaciones(ByVal p_str_sitio As String, ByVal p_str_aplicacion As String) As String Implements ControlIIS.f_str_grupoAplicaciones
        'nota probar si se puede obtener el nombre del dir mas facil
        Dim l_dir = New DirectoryEntry("IIS://localhost/W3SVC/" + p_str_sitio)
        Dim l_ent = l_dir.Children.Find("Root", "IIsWebVirtualDir")
        For Each l_dir In l_ent.Children
            If "/" + l_dir.Name = p_str_aplicacion Then
                ' Returns the AppPoolId of the first child whose "/" plus name equals the
                ' argument; when none matches the loop ends and an empty string is returned.
                Return l_dir.Properties("AppPoolId").Value
            End If
        Next
        Return ""
    End Function

    Public Function f_int_getTipoObjIIs() As Object Implements ControlIIS.f_int_getTipoObjIIs
        Return Util.enu_tiposObjIIS.valor
    End Function
End Class
