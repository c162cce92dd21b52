' Plays the part of a program of the ERP: opens the database, starts the security manager as the
' supervisor, creates the user when missing and logs the user in.
' Usage: dotnet run --project example -- <database file> <user> <password>
Imports System.IO

Module Program
  Function Main(ByVal args As String()) As Integer
    If args.Length <> 3 Then
      Console.Error.WriteLine("usage: dotnet run --project example -- <database file> <user> <password>")
      Return 64
    End If
    Dim fNovo As Boolean = Not File.Exists(args(0))
    Dim oCnx As New ADODB.Connection
    oCnx.Open("Data Source=" & args(0))
    If fNovo Then oCnx.Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "CRSegMgr80.sql")))

    Dim oSeg As New CRSegMgr80.CRGerenciadorSeguranca
    oSeg.CR_BDConexao = oCnx
    oSeg.CR_BDClasse = 1
    oSeg.CR_UserID = args(1)
    oSeg.CR_UserSupervisor = 0
    oSeg.CR_NroModulo = 1
    If Not oSeg.CR_Inicializa() Then Return 1

    Dim oUsuario As New CRSegMgr80.Usuario
    oUsuario.Codigo = args(1)
    oUsuario.Busca(False)
    If oUsuario.Retorno = 1 Then
      oUsuario.Nome = args(1)
      oUsuario.Senha = oUsuario.EncriptaSenha(args(2))
      oUsuario.Inclui()
      If oUsuario.Retorno <> 0 Then Return 1
      Console.WriteLine("User " & oUsuario.Codigo & " created.")
    End If

    If Not oSeg.CR_LoginDicionario(args(1), args(2)) Then
      Console.WriteLine("Login refused for " & UCase(args(1)) & ".")
      Return 2
    End If
    Dim oPriv As CRSegMgr80.Privilegio = oUsuario.BuscaPrivPerfil(args(1), 1)
    Console.WriteLine("Login accepted for " & UCase(args(1)) & ": level " & oPriv.Nivel & " (" & oPriv.Denominacao & "), options " & oPriv.Opcoes & ".")
    oCnx.Close()
    Return 0
  End Function
End Module
