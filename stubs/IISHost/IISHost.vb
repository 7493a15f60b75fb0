' Stand-in for IIS's hosting of a site (IIS is a Windows host and is not rebuilt). It runs
' ActualizadorFENVOVEL.exe, which lies beside it, in an AppDomain whose ASP.NET application is
' the root folder of a site of %windir%\System32\inetsrv\config\applicationHost.config (the
' site named on the command line, else the first), so that WebConfigurationManager maps the
' site's virtual paths to its web.config files.
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq

Module IISHost
    Function Main(ByVal args As String()) As Integer
        Dim l_str_config = Path.Combine(Environment.GetEnvironmentVariable("windir"), "System32", "inetsrv", "config", "applicationHost.config")
        Dim l_xml_sitios = XDocument.Load(l_str_config).Root.Element("system.applicationHost").Element("sites").Elements("site")
        Dim l_xml_sitio = If(args.Length > 0, l_xml_sitios.First(Function(s) CStr(s.Attribute("name")) = args(0)), l_xml_sitios.First())
        Dim l_str_raiz = CStr(l_xml_sitio.Elements("application").First(Function(a) CStr(a.Attribute("path")) = "/").Elements("virtualDirectory").First(Function(v) CStr(v.Attribute("path")) = "/").Attribute("physicalPath"))

        Dim l_str_carpeta = AppDomain.CurrentDomain.BaseDirectory
        Dim l_str_programa = Path.Combine(l_str_carpeta, "ActualizadorFENVOVEL.exe")
        Dim l_dom_sitio = AppDomain.CreateDomain(CStr(l_xml_sitio.Attribute("name")), Nothing, New AppDomainSetup With {.ApplicationBase = l_str_carpeta, .ConfigurationFile = l_str_programa & ".config"})
        l_dom_sitio.SetData(".appPath", l_str_raiz)
        l_dom_sitio.SetData(".appVPath", "/")
        l_dom_sitio.SetData(".:!MonoAspNetHostedApp!:.", "yes")
        Return l_dom_sitio.ExecuteAssembly(l_str_programa)
    End Function
End Module
