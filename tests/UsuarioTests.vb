Imports CRSegMgr80
Imports Xunit

Public Class UsuarioTests

  <Fact>
  Public Sub SenhaSysAdmin_IncluiDepoisAltera()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As New Usuario
    Assert.True(oUsuario.GravaSenhaSysAdmin("abc"))
    Assert.Equal("abc", oUsuario.BuscaSysAdmin())
    Assert.True(oUsuario.GravaSenhaSysAdmin("xyz"))
    Assert.Equal({"SYSADMIN|xyz"}, Linhas(oCnx, "SELECT * FROM SIS_ADMIN", "UserID", "Senha"))
  End Sub

End Class
