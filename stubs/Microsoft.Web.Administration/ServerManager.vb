' Stand-in for IIS's Microsoft.Web.Administration (IIS is a Windows host and is not rebuilt):
' only the members that the program calls. Sites, applications and pools come from the
' applicationHost.config under %windir%\System32\inetsrv\config; Start and Stop write the pool's
' new state into that file.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq

Public Class ServerManager
    Implements IDisposable
    Private ReadOnly m_str_archivo As String = Path.Combine(Environment.GetEnvironmentVariable("windir"), "System32", "inetsrv", "config", "applicationHost.config")
    Private ReadOnly m_xml_config As XDocument = XDocument.Load(m_str_archivo)

    Public ReadOnly Property Sites As ElementCollection(Of Site)
        Get
            Return New ElementCollection(Of Site)(m_xml_config.Root.Element("system.applicationHost").Element("sites").Elements("site").Select(Function(x) New Site(x)), Function(s) s.Name)
        End Get
    End Property

    Public ReadOnly Property ApplicationPools As ElementCollection(Of ApplicationPool)
        Get
            Return New ElementCollection(Of ApplicationPool)(m_xml_config.Root.Element("system.applicationHost").Element("applicationPools").Elements("add").Select(Function(x) New ApplicationPool(x, Me)), Function(p) p.Name)
        End Get
    End Property

    Friend Sub Guardar()
        m_xml_config.Save(m_str_archivo)
    End Sub

    ''' <summary>The configuration is read whole when the manager is made, so nothing stays open.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' Enumerates its elements and finds one by name; Nothing when there is none.
''' </summary>
Public Class ElementCollection(Of T)
    Implements IEnumerable(Of T)
    Private ReadOnly m_lst_elementos As List(Of T)
    Private ReadOnly m_fun_nombre As Func(Of T, String)

    Friend Sub New(ByVal elementos As IEnumerable(Of T), ByVal nombre As Func(Of T, String))
        m_lst_elementos = elementos.ToList()
        m_fun_nombre = nombre
    End Sub

    Default Public ReadOnly Property Item(ByVal name As String) As T
        Get
            Return m_lst_elementos.FirstOrDefault(Function(e) String.Equals(m_fun_nombre(e), name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return m_lst_elementos.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class Site
    Private ReadOnly m_xml_sitio As XElement

    Friend Sub New(ByVal sitio As XElement)
        m_xml_sitio = sitio
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return CStr(m_xml_sitio.Attribute("name"))
        End Get
    End Property

    Public ReadOnly Property Applications As ElementCollection(Of Application)
        Get
            Return New ElementCollection(Of Application)(m_xml_sitio.Elements("application").Select(Function(x) New Application(x)), Function(a) a.Path)
        End Get
    End Property
End Class

Public Class Application
    Private ReadOnly m_xml_aplicacion As XElement

    Friend Sub New(ByVal aplicacion As XElement)
        m_xml_aplicacion = aplicacion
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return CStr(m_xml_aplicacion.Attribute("path"))
        End Get
    End Property

    ''' <summary>
    ''' IIS serves an application without applicationPool from DefaultAppPool.
    ''' </summary>
    Public ReadOnly Property ApplicationPoolName As String
        Get
            Return If(CStr(m_xml_aplicacion.Attribute("applicationPool")), "DefaultAppPool")
        End Get
    End Property
End Class

Public Class ApplicationPool
    Private ReadOnly m_xml_grupo As XElement
    Private ReadOnly m_srv_servidor As ServerManager

    Friend Sub New(ByVal grupo As XElement, ByVal servidor As ServerManager)
        m_xml_grupo = grupo
        m_srv_servidor = servidor
    End Sub

    Friend ReadOnly Property Name As String
        Get
            Return CStr(m_xml_grupo.Attribute("name"))
        End Get
    End Property

    Public Sub Start()
        CambiarEstado("Started")
    End Sub

    Public Sub [Stop]()
        CambiarEstado("Stopped")
    End Sub

    Private Sub CambiarEstado(ByVal estado As String)
        m_xml_grupo.SetAttributeValue("state", estado)
        m_srv_servidor.Guardar()
    End Sub
End Class
