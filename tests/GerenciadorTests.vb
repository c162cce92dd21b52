Imports CRSegMgr80
Imports Xunit

Public Class GerenciadorTests

  <Fact>
  Public Sub Inicializa_Supervisor_TemTodasAsEmpresasSemRestricao()
    ' The supervisor flag 0 is expected to mean no restriction at all. The company list is built
    ' from every EMPRESA row in DadosERP, so it reads "01,02,03", and company 01 has restriction
    ' type 0.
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
    ' The connection is set, but CR_Inicializa is never called, so every call below is expected to
    ' refuse with 1005.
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
    ' Splitting on ": 1005" gives one piece more than the number of matches, so 5 means each of
    ' the five calls reported once. The empty SIS_PERFIL shows that Salva wrote nothing.
    Assert.Equal(5, sErros.Split(": 1005").Length - 1)
    Assert.Empty(Linhas(oCnx, "SELECT Codigo FROM SIS_PERFIL", "Codigo"))
  End Sub

  <Fact>
  Public Sub Login_AceitaASenhaCerta()
    ' NovoUsuario gets no connection of its own, so Inicia has to run first: the Usuario works on
    ' the state the manager left in the library's module.
    Dim oSeg As CRGerenciadorSeguranca = Inicia(NovaConexao(), "adm", 0)
    NovoUsuario("ana", "Senha123")
    Assert.True(oSeg.CR_LoginDicionario("ana", "Senha123"))
  End Sub

  <Fact>
  Public Sub Login_RecusaSenhaErradaCaracterInvalidoEUsuarioDesconhecido()
    Dim oSeg As CRGerenciadorSeguranca = Inicia(NovaConexao(), "adm", 0)
    NovoUsuario("ana", "Senha123")
    ' Each refusal has its own number: a wrong password gives 1032, a password with "-" in it
    ' gives 1021 and an unknown user gives 1047.
    Assert.Contains(": 1032", Erros(Sub() Assert.False(oSeg.CR_LoginDicionario("ana", "Senha124"))))
    Assert.Contains(": 1021", Erros(Sub() Assert.False(oSeg.CR_LoginDicionario("ana", "Senha-123"))))
    Assert.Contains(": 1047", Erros(Sub() Assert.False(oSeg.CR_LoginDicionario("bia", "Senha123"))))
  End Sub

  ' Creates OP1 with profile P1 linked to companies 01 and 02, and, as asked, to branches 1 and 2
  ' of 01 with person types F and T, and to lotações L1 and L2 of 01/1 and L1 of 01/2; then
  ' starts the manager for OP1, who is not supervisor.
  Private Function IniciaOperador(ByVal pFiliais As Boolean, ByVal pLotacoes As Boolean) As CRGerenciadorSeguranca
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    NovoUsuario("op1", "abc123")
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000", "op1")
    oPerfil.ProcessaVincEmpresa("P1", "01", 1)
    oPerfil.ProcessaVincEmpresa("P1", "02", 1)
    If pFiliais Then
      oPerfil.ProcessaVincFilial("P1", "01", 1, 1)
      oPerfil.ProcessaVincFilial("P1", "01", 2, 1)
      oPerfil.ProcessaVincTipoPessoa("P1", "F", 1)
      oPerfil.ProcessaVincTipoPessoa("P1", "T", 1)
    End If
    If pLotacoes Then
      oPerfil.ProcessaVincLotacao("P1", "01", 1, "L1", 1)
      oPerfil.ProcessaVincLotacao("P1", "01", 1, "L2", 1)
      oPerfil.ProcessaVincLotacao("P1", "01", 2, "L1", 1)
    End If
    ' The second Inicia runs on the same connection as op1 with flag 1, which replaces the adm
    ' state, so the restrictions come from P1's links made above.
    Return Inicia(oCnx, "op1", 1)
  End Function

  <Fact>
  Public Sub Restricao1_SoAsEmpresasDoPerfil()
    Dim oSeg As CRGerenciadorSeguranca = IniciaOperador(False, False)
    ' With only company links the restriction is 1. Company 03 is not linked, so its access is 1
    ' (refused) while 02 gets 0. No finer restriction exists, so the SQL fragment is empty.
    Assert.Equal(1, oSeg.CR_Restricao)
    Assert.Equal(0, oSeg.CR_TipoRestricao("01"))
    Assert.Equal("01,02", oSeg.CR_GetStrRestricao("", 0, crEnumTipoRestricao.cr1RestricaoEmpresa))
    Assert.Equal(0, oSeg.CR_GetAcesso("02", 0, "", crEnumTipoRestricao.cr1RestricaoEmpresa))
    Assert.Equal(1, oSeg.CR_GetAcesso("03", 0, "", crEnumTipoRestricao.cr1RestricaoEmpresa))
    Assert.Equal("", oSeg.CR_GetSqlAplRestricao("01", "FILIAL", "LOTACAO", crEnumTipoRestricao.cr1RestricaoEmpresa))
  End Sub

  <Fact>
  Public Sub Restricao2_FiliaisETiposDePessoa()
    Dim oSeg As CRGerenciadorSeguranca = IniciaOperador(True, False)
    Assert.Equal(2, oSeg.CR_Restricao)
    ' Company 01 now has branches 1 and 2, so its type is 2. Company 02 has no branch links, so
    ' its type stays 0. Yet under cr2 branch 1 of 02 is refused, because the profile holds no
    ' branch of 02.
    Assert.Equal(2, oSeg.CR_TipoRestricao("01"))
    Assert.Equal(0, oSeg.CR_TipoRestricao("02"))
    Assert.Equal("1,2", oSeg.CR_GetStrRestricao("01", 0, crEnumTipoRestricao.cr2RestricaoFilial))
    Assert.Equal(0, oSeg.CR_GetAcesso("01", 2, "", crEnumTipoRestricao.cr2RestricaoFilial))
    Assert.Equal(1, oSeg.CR_GetAcesso("01", 3, "", crEnumTipoRestricao.cr2RestricaoFilial))
    Assert.Equal(1, oSeg.CR_GetAcesso("02", 1, "", crEnumTipoRestricao.cr2RestricaoFilial))
    ' The person type column follows the prefix of the branch column passed in: PEDFILIAL gives
    ' PESTIPOPESSOA, while FIHNROFILIAL gives FIHTIPOPESSOA.
    Assert.Equal(" AND (PEDFILIAL = 1 OR PEDFILIAL = 2) AND (PESTIPOPESSOA = 'F' OR PESTIPOPESSOA = 'T')",
                 oSeg.CR_GetSqlAplRestricao("01", "PEDFILIAL", "PEDLOTACAO", crEnumTipoRestricao.cr2RestricaoFilial))
    Assert.Equal(" AND (FIHNROFILIAL = 1 OR FIHNROFILIAL = 2) AND (FIHTIPOPESSOA = 'F' OR FIHTIPOPESSOA = 'T')",
                 oSeg.CR_GetSqlAplRestricao("01", "FIHNROFILIAL", "FIHLOTACAO", crEnumTipoRestricao.cr2RestricaoFilial))
    ' The report form uses braced fields and bracketed IN lists. For a PESSOA field the person
    ' type comes from {PESSOA_PESS.PESTIPOPESSOA}, and for another table it comes from the same
    ' table.
    Assert.Equal(" AND {PESSOA.FILIAL} IN [1,2] AND {PESSOA_PESS.PESTIPOPESSOA} IN ['F','T']",
                 oSeg.CR_GetSqlRelRestricao("01", "{PESSOA.FILIAL}", "{PESSOA.LOTACAO}", crEnumTipoRestricao.cr2RestricaoFilial))
    Assert.Equal(" AND {FICHAFINANC_HEADER.FIHNROFILIAL} IN [1,2] AND {FICHAFINANC_HEADER.FIHTIPOPESSOA} IN ['F','T']",
                 oSeg.CR_GetSqlRelRestricao("01", "{FICHAFINANC_HEADER.FIHNROFILIAL}", "{X.L}", crEnumTipoRestricao.cr2RestricaoFilial))
  End Sub

  <Fact>
  Public Sub Restricao3_LotacoesPorFilial()
    Dim oSeg As CRGerenciadorSeguranca = IniciaOperador(True, True)
    Assert.Equal(3, oSeg.CR_Restricao)
    Assert.Equal(3, oSeg.CR_TipoRestricao("01"))
    ' The links are L1 and L2 of 01/1 and L1 of 01/2, so branch 1 lists "L1,L2", and L2 is allowed
    ' under branch 1 but refused under branch 2.
    Assert.Equal("L1,L2", oSeg.CR_GetStrRestricao("01", 1, crEnumTipoRestricao.cr3RestricaoLotacao))
    Assert.Equal(0, oSeg.CR_GetAcesso("01", 1, "L2", crEnumTipoRestricao.cr3RestricaoLotacao))
    Assert.Equal(1, oSeg.CR_GetAcesso("01", 2, "L2", crEnumTipoRestricao.cr3RestricaoLotacao))
    ' The application form has one (branch AND lotação) pair per link, while the report form
    ' groups the lotações of each branch into one IN list.
    Assert.Equal(" AND ((FIL = 1 AND LOT = 'L1') OR (FIL = 1 AND LOT = 'L2') OR (FIL = 2 AND LOT = 'L1')) AND (PESTIPOPESSOA = 'F' OR PESTIPOPESSOA = 'T')",
                 oSeg.CR_GetSqlAplRestricao("01", "FIL", "LOT", crEnumTipoRestricao.cr3RestricaoLotacao))
    Assert.Equal(" AND (({T.FIL} = 1 AND {T.LOT} IN ['L1','L2']) OR ({T.FIL} = 2 AND {T.LOT} IN ['L1'])) AND {PESSOA_PESS.PESTIPOPESSOA} IN ['F','T']",
                 oSeg.CR_GetSqlRelRestricao("01", "{T.FIL}", "{T.LOT}", crEnumTipoRestricao.cr3RestricaoLotacao))
  End Sub

  <Fact>
  Public Sub AcessoPessoaETipoPessoa()
    Dim oSeg As CRGerenciadorSeguranca = IniciaOperador(True, True)
    ' Person 100 is in company 01, branch 1, lotação L1, which is linked, so the result is 0.
    ' Person 200 is in company 02 with L9, so it gets 1, and unknown person 999 also gets 1.
    ' Restriction type 0 lets 200 through.
    Assert.Equal(0, oSeg.CR_GetAcessoPessoa(crEnumTipoRestricao.cr3RestricaoLotacao, 100))
    Assert.Equal(1, oSeg.CR_GetAcessoPessoa(crEnumTipoRestricao.cr3RestricaoLotacao, 200))
    Assert.Equal(1, oSeg.CR_GetAcessoPessoa(crEnumTipoRestricao.cr3RestricaoLotacao, 999))
    Assert.Equal(0, oSeg.CR_GetAcessoPessoa(0, 200))
    Assert.Equal(0, oSeg.CR_GetAcessoTipoPessoa("F", crEnumTipoRestricao.cr2RestricaoFilial))
    ' C is not a linked person type: under cr3 the result is -1, while under cr1 person types are
    ' not checked and the result is 0.
    Assert.Equal(-1, oSeg.CR_GetAcessoTipoPessoa("C", crEnumTipoRestricao.cr3RestricaoLotacao))
    Assert.Equal(0, oSeg.CR_GetAcessoTipoPessoa("C", crEnumTipoRestricao.cr1RestricaoEmpresa))
  End Sub

  <Fact>
  Public Sub UsuarioTemAcesso_PeloModuloDeUmPerfil()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    NovoUsuario("op1", "abc123")
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000", "op1")
    oPerfil.ProcessaVincModulo("P1", 1, 1)
    oPerfil.ProcessaVincModulo("P1", 3, 1)
    ' Here 1 means access. From the supervisor's manager, module 2 is expected to give 1 for op1
    ' even though P1 links only modules 1 and 3.
    Assert.Equal(1, Inicia(oCnx, "adm", 0).CR_UsuarioTemAcesso("op1", 2))
    Dim oSeg As CRGerenciadorSeguranca = Inicia(oCnx, "op1", 1)
    Assert.Equal(1, oSeg.CR_UsuarioTemAcesso("op1", 3))
    Assert.Equal(0, oSeg.CR_UsuarioTemAcesso("op1", 2))
    ' Seen as op1, module 3 gives 1 and the unlinked module 2 gives 0. Module 0 gives 1.
    Assert.Equal(1, oSeg.CR_UsuarioTemAcesso("op1", 0))
  End Sub

  <Fact>
  Public Sub GetPrivilegiosDoPerfil_OuZerosQuandoNaoHa()
    Dim oSeg As CRGerenciadorSeguranca = Inicia(NovaConexao(), "adm", 0)
    NovoPerfil("P1", 1, "1010")
    Dim sPriv As String = ""
    ' The lower-case "p1" finds P1. A missing profile still returns True, with the mask "0000".
    Assert.True(oSeg.CR_GetPrivilegiosDoPerfil("p1", sPriv))
    Assert.Equal("1010", sPriv)
    Assert.True(oSeg.CR_GetPrivilegiosDoPerfil("P9", sPriv))
    Assert.Equal("0000", sPriv)
  End Sub

  <Fact>
  Public Sub ValidaPrivilegioUsuario_PeloPerfilDoUsuario()
    Dim oSeg As CRGerenciadorSeguranca = IniciaOperador(False, False)
    ' CR_UserPrivPerfil is set by hand. An empty mask argument makes the check use it, so position
    ' 1 passes and position 2 fails.
    oSeg.CR_UserPrivPerfil = "1000"
    Assert.True(oSeg.CR_ValidaPrivilegioUsuario("", crEnumPrivilegios.cr1AcessoConsulta))
    Assert.False(oSeg.CR_ValidaPrivilegioUsuario("", crEnumPrivilegios.cr2IncluiEdita))
    Assert.Equal("Inclusão/Alteração", oSeg.CR_NomePrivilegio(crEnumPrivilegios.cr2IncluiEdita))
    Assert.Equal("<Desconhecido>", oSeg.CR_NomePrivilegio(9))
  End Sub

  <Fact>
  Public Sub ValidaPrivilegioUsuario_Regras()
    Dim oSeg As CRGerenciadorSeguranca = IniciaOperador(False, False)
    ' A short mask is padded with zeros: "01" is "0100".
    Assert.True(oSeg.CR_ValidaPrivilegioUsuario("01", crEnumPrivilegios.cr2IncluiEdita))
    Assert.False(oSeg.CR_ValidaPrivilegioUsuario("01", crEnumPrivilegios.cr3Exclui))
    ' Position 5 lies outside the four-character mask, so it fails even with "1111". "*" is not
    ' "1", so it fails too. The supervisor passes even with "0000".
    Assert.False(oSeg.CR_ValidaPrivilegioUsuario("1111", 5))
    Assert.False(oSeg.CR_ValidaPrivilegioUsuario("*", crEnumPrivilegios.cr1AcessoConsulta))
    Assert.True(Inicia(NovaConexao(), "adm", 0).CR_ValidaPrivilegioUsuario("0000", crEnumPrivilegios.cr4Executa))
  End Sub

End Class
