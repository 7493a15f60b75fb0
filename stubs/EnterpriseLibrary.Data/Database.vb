' Stand-in for Microsoft Enterprise Library's Data Access Application Block (not served by
' NuGet): only the members that the program calls, doing the work through plain ADO.NET.
Imports System.Configuration
Imports System.Data
Imports System.Data.Common

''' <summary>
''' A database reached through a provider factory. Each command runs on a new connection from
''' the factory, which is closed once the command ends.
''' </summary>
Public MustInherit Class Database
    Private ReadOnly m_str_cadena As String
    Private ReadOnly m_fac_proveedor As DbProviderFactory

    Protected Sub New(ByVal connectionString As String, ByVal dbProviderFactory As DbProviderFactory)
        m_str_cadena = connectionString
        m_fac_proveedor = dbProviderFactory
    End Sub

    Public Function CreateConnection() As DbConnection
        Dim l_con = m_fac_proveedor.CreateConnection()
        l_con.ConnectionString = m_str_cadena
        Return l_con
    End Function

    Public Function ExecuteNonQuery(ByVal command As DbCommand) As Integer
        Using l_con = AbrirConexion(command)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteDataSet(ByVal command As DbCommand) As DataSet
        Dim l_dst As New DataSet()
        Using l_con = AbrirConexion(command)
            Dim l_ada = m_fac_proveedor.CreateDataAdapter()
            l_ada.SelectCommand = command
            l_ada.Fill(l_dst)
        End Using
        Return l_dst
    End Function

    Private Function AbrirConexion(ByVal command As DbCommand) As DbConnection
        Dim l_con = CreateConnection()
        l_con.Open()
        command.Connection = l_con
        Return l_con
    End Function
End Class

Public Class GenericDatabase
    Inherits Database

    Public Sub New(ByVal connectionString As String, ByVal dbProviderFactory As DbProviderFactory)
        MyBase.New(connectionString, dbProviderFactory)
    End Sub
End Class

Public NotInheritable Class DatabaseFactory
    ''' <summary>
    ''' The connection string of that name in the configuration file, through the factory of
    ''' its providerName (SqlClient when it names none).
    ''' </summary>
    Public Shared Function CreateDatabase(ByVal name As String) As Database
        Dim l_cfg = ConfigurationManager.ConnectionStrings(name)
        If l_cfg Is Nothing Then
            Throw New ConfigurationErrorsException("No hay cadena de conexión llamada " & name)
        End If
        Dim l_str_proveedor = If(String.IsNullOrEmpty(l_cfg.ProviderName), "System.Data.SqlClient", l_cfg.ProviderName)
        Return New GenericDatabase(l_cfg.ConnectionString, DbProviderFactories.GetFactory(l_str_proveedor))
    End Function
End Class
