Imports CRSegMgr80
Imports Xunit

Public Class GerenciadorTests

  <Fact>
  Public Sub Inicializa_Supervisor_TemTodasAsEmpresasSemRestricao()
    Dim oSeg As CRGerenciadorSeguranca = Inicia(NovaConexao(), "adm", 0)
    Assert.Equal(0, oSeg.CR_Restricao)
    Assert.Equal("01,02,03", oSeg.CR_GetStrRestricao("", 0, crEnumTipoRestricao.cr1RestricaoEmpresa))
    Assert.Equal(0, oSeg.CR_TipoRestricao("01"))
  End Sub

  <Fact>
  Public Sub Inicializa_RecusaParametrosQueFaltam()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Dim oSeg As New CRGerenciadorSeguranca
    Assert.Contains(": 1002", Erros(Sub() Assert.False(oSeg.CR_Inicializa())))
    oSeg.CR_BDConexao = oCnx
    Assert.Contains(": 1020", Erros(Sub() Assert.False(oSeg.CR_Inicializa())))
    oSeg.CR_BDClasse = 1
    Assert.Contains(": 1004", Erros(Sub() Assert.False(oSeg.CR_Inicializa())))
    oSeg.CR_UserID = "ana"
    Assert.Contains(": 1008", Erros(Sub() Assert.False(oSeg.CR_Inicializa())))
    oSeg.CR_UserSupervisor = 0
    Assert.Equal("", Erros(Sub() Assert.True(oSeg.CR_Inicializa())))
  End Sub

  <Fact>
  Public Sub ChamadasAntesDeInicializar_Recusam1005()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Dim oSeg As New CRGerenciadorSeguranca
    oSeg.CR_BDConexao = oCnx
    Dim sErros As String = Erros(Sub()
                                   Assert.False(oSeg.CR_LoginDicionario("ana", "abc1"))
                                   Assert.Equal(-1, oSeg.CR_TipoRestricao("01"))
                                   Assert.Equal(-1, oSeg.CR_GetAcesso("01", 1, "", crEnumTipoRestricao.cr1RestricaoEmpresa))
                                   Dim sPriv As String = ""
                                   Assert.False(oSeg.CR_GetPrivilegiosDoPerfil("P1", sPriv))
                                   Dim oPerfil As New Perfil
                                   oPerfil.Codigo = "P1"
                                   oPerfil.Salva(1)
                                 End Sub)
    Assert.Equal(5, sErros.Split(": 1005").Length - 1)
    Assert.Empty(Linhas(oCnx, "SELECT Codigo FROM SIS_PERFIL", "Codigo"))
  End Sub

  <Fact>
  Public Sub Login_AceitaASenhaCerta()
    Dim oSeg As CRGerenciadorSeguranca = Inicia(NovaConexao(), "adm", 0)
    NovoUsuario("ana", "Senha123")
    Assert.True(oSeg.CR_LoginDicionario("ana", "Senha123"))
  End Sub

  <Fact>
  Public Sub Login_RecusaSenhaErradaCaracterInvalidoEUsuarioDesconhecido()
    Dim oSeg As CRGerenciadorSeguranca = Inicia(NovaConexao(), "adm", 0)
    NovoUsuario("ana", "Senha123")
    Assert.Contains(": 1032", Erros(Sub() Assert.False(oSeg.CR_LoginDicionario("ana", "Senha124"))))
    Assert.Contains(": 1021", Erros(Sub() Assert.False(oSeg.CR_LoginDicionario("ana", "Senha-123"))))
    Assert.Contains(": 1047", Erros(Sub() Assert.False(oSeg.CR_LoginDicionario("bia", "Senha123"))))
  End Sub

End Class
