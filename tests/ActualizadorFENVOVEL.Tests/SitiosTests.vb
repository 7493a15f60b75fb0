''' <summary>The sites, their applications, and an application's pool and database.</summary>
<Collection("Programa")>
Public Class SitiosTests

    <Fact>
    Public Sub AlAbrirListaLosSitiosDelIIS()
        Using l_frm = Entorno.Abrir()
            Dim l_cmb = Entorno.Control(Of ComboBox)(l_frm, "cmb_sitios")
            Assert.Equal({"Default Web Site", "Intranet"}, Enumerable.Range(0, l_cmb.Items.Count).Select(Function(i) l_cmb.GetItemText(l_cmb.Items(i))))
        End Using
    End Sub

    <Fact>
    Public Sub ElegirUnSitioListaSusAplicaciones()
        Using l_frm = Entorno.Abrir()
            Dim l_cmb_sitios = Entorno.Control(Of ComboBox)(l_frm, "cmb_sitios")
            ' Index 1 is "Intranet", which has only the root. Going back to index 0 must replace
            ' the list, not add to it.
            l_cmb_sitios.SelectedIndex = 1
            Assert.Equal({"/"}, Entorno.Control(Of ComboBox)(l_frm, "cmb_PathV").Items.Cast(Of String)())
            l_cmb_sitios.SelectedIndex = 0
            Assert.Equal({"/", "/fenvovel", "/completa", "/sinrar", "/sinpool", "/fallida", "/sinextrae"}, Entorno.Control(Of ComboBox)(l_frm, "cmb_PathV").Items.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub ElegirUnaAplicacionMuestraSuGrupoYSuBaseDeDatos()
        ' The label shows the server, a slash and the catalog, all taken from the web.config that
        ' CrearAplicacion writes. The text box shows the application's pool from
        ' applicationHost.config.
        Entorno.CrearAplicacion("fenvovel", "fenvovel_bd")
        Using l_frm = Entorno.Abrir()
            Entorno.Elegir(l_frm, "Default Web Site", "/fenvovel")
            Assert.Equal("FenvovelPool", Entorno.Control(Of TextBox)(l_frm, "txtGrupoApps").Text)
            Assert.Equal("127.0.0.1," & Entorno.Puerto & "/fenvovel_bd", Entorno.Control(Of Label)(l_frm, "lbl_bd").Text)
        End Using
    End Sub
End Class
