' Stand-in for WinRAR's console rar (Rar.exe), which can't be had here. It takes the calls that
' the program makes and hands the archive work to bsdtar (Debian libarchive-tools), which also
' reads real RAR files. Paths arrive with backslashes and are read with /.
'   Rar.exe [-x<mask>...] -y a -ep1 <archive> <file or folder>...   (".rar" added when the
'       archive has no extension; each one is stored under its own name, without its path)
'   Rar.exe -y x <archive> [<mask>...] [<destination>\]   (the whole archive is extracted)
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Module Rar
    Function Main(ByVal args As String()) As Integer
        Dim l_lst_excluir As New List(Of String)
        Dim l_lst_argumentos As New List(Of String)
        For Each l_str_arg In args
            If l_str_arg.StartsWith("-x") Then
                l_lst_excluir.Add(l_str_arg.Substring(2).Replace("\", "/"))
            ElseIf Not l_str_arg.StartsWith("-") Then
                l_lst_argumentos.Add(l_str_arg.Replace("\", "/"))
            End If
        Next
        Dim l_str_archivo = l_lst_argumentos(1)
        Dim l_lst_tar As New List(Of String)
        Select Case l_lst_argumentos(0).ToLower()
            Case "a"
                If Path.GetExtension(l_str_archivo) = "" Then l_str_archivo &= ".rar"
                l_lst_tar.AddRange({"-c", "-f", l_str_archivo})
                For Each l_str_mascara In l_lst_excluir
                    l_lst_tar.AddRange({"--exclude", l_str_mascara})
                Next
                For Each l_str_ruta In l_lst_argumentos.Skip(2)
                    Dim l_str_completa = Path.GetFullPath(l_str_ruta.TrimEnd("/"c))
                    l_lst_tar.AddRange({"-C", Path.GetDirectoryName(l_str_completa), Path.GetFileName(l_str_completa)})
                Next
            Case "x"
                Dim l_str_destino = If(l_lst_argumentos.Skip(2).FirstOrDefault(Function(a) a.EndsWith("/")), Directory.GetCurrentDirectory())
                Directory.CreateDirectory(l_str_destino)
                l_lst_tar.AddRange({"-x", "-f", l_str_archivo, "-C", l_str_destino})
            Case Else
                Console.Error.WriteLine("Comando no soportado: " & l_lst_argumentos(0))
                Return 1
        End Select
        Dim l_prc_tar = Process.Start(New ProcessStartInfo("bsdtar", String.Join(" ", l_lst_tar.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False})
        l_prc_tar.WaitForExit()
        Return l_prc_tar.ExitCode
    End Function
End Module
