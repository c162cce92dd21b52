Imports CRSegMgr80
Imports Xunit

Public Class UsuarioTests

  <Fact>
  Public Sub SenhaSysAdmin_IncluiDepoisAltera()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As New Usuario
    ' The first call inserts the SYSADMIN row and the second call updates it, so the table still
    ' holds a single row.
    Assert.True(oUsuario.GravaSenhaSysAdmin("abc"))
    Assert.Equal("abc", oUsuario.BuscaSysAdmin())
    Assert.True(oUsuario.GravaSenhaSysAdmin("xyz"))
    Assert.Equal({"SYSADMIN|xyz"}, Linhas(oCnx, "SELECT * FROM SIS_ADMIN", "UserID", "Senha"))
  End Sub

  <Fact>
  Public Sub Registros_IncluiBuscaAlteraDesabilitaERemove()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    NovoUsuario("bia", "abc123")
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    NovoPerfil("P1", 1, "1000", "ana")
    oUsuario.Nome = "Ana Maria"
    oUsuario.Altera()
    Assert.Equal(0, oUsuario.Retorno)
    ' DesabilitaAcesso works on the code it is given, not on the object's own fields.
    Assert.True(oUsuario.DesabilitaAcesso("ana"))

    Dim oBusca As New Usuario
    oBusca.Codigo = "ana"
    oBusca.Busca(False)
    ' Codigo and Nome come back in upper case, and after DesabilitaAcesso the Situacao field is 1.
    Assert.Equal("ANA|ANA MARIA|1", oBusca.Codigo & "|" & oBusca.Nome & "|" & oBusca.Situacao)
    ' Busca(True) opens the whole list ordered by code, which BuscaProximoUsuario walks until
    ' Retorno is nonzero.
    oBusca.Busca(True)
    Dim oCodigos As New List(Of String)
    While oBusca.Retorno = 0
      oCodigos.Add(oBusca.Codigo)
      oBusca.BuscaProximoUsuario()
    End While
    Assert.Equal({"ANA", "BIA"}, oCodigos)

    ' Remove deletes both the user row and the user's profile links, so BIA stays and no link to
    ' P1 is left.
    oUsuario.Remove()
    Assert.Equal(0, oUsuario.Retorno)
    Assert.Equal({"BIA"}, Linhas(oCnx, "SELECT Codigo FROM SIS_USUARIO", "Codigo"))
    Assert.Empty(Linhas(oCnx, "SELECT CodUsuario FROM SIS_USUARIO_PERFIL", "CodUsuario"))
  End Sub

  <Fact>
  Public Sub Registros_RecusaCodigoRepetidoEAusente()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    ' Including an existing code a second time fails with an error and Retorno 2.
    Assert.Contains(": 15", Erros(Sub() oUsuario.Inclui()))
    Assert.Equal(2, oUsuario.Retorno)
    ' Altera on a code that does not exist fails in the same way and changes nothing.
    oUsuario.Codigo = "bia"
    Assert.Contains(": 45", Erros(Sub() oUsuario.Altera()))
    Assert.Equal(2, oUsuario.Retorno)
    Assert.Equal({"ANA"}, Linhas(oCnx, "SELECT Codigo FROM SIS_USUARIO", "Codigo"))
  End Sub

  <Fact>
  Public Sub Remove_DesfazTudoQuandoUmPassoFalha()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    ' With the link table gone, Remove fails partway; the user row is still there, so the steps of
    ' Remove are undone together.
    oCnx.Execute("DROP TABLE SIS_USUARIO_PERFIL")
    Assert.Contains("Usuario: Remove", Erros(Sub() oUsuario.Remove()))
    Assert.Equal(2, oUsuario.Retorno)
    Assert.Equal({"ANA"}, Linhas(oCnx, "SELECT Codigo FROM SIS_USUARIO", "Codigo"))
  End Sub

  <Fact>
  Public Sub Registros_EmailSoComRateioDeProjetoEAdmAtualizacoesSoComAColuna()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As New Usuario
    oUsuario.Codigo = "ana"
    oUsuario.Email = "ana@x.com"
    oUsuario.AdmAtualizacoes = 1
    oUsuario.TipoRateioProjeto = 1
    ' The object is reused, so bia keeps ana's Email and AdmAtualizacoes; only TipoRateioProjeto
    ' changes.
    oUsuario.Inclui()
    oUsuario.Codigo = "bia"
    oUsuario.TipoRateioProjeto = 0
    oUsuario.Inclui()
    ' Email is kept only when TipoRateioProjeto is 1 (bia stores it empty), while AdmAtualizacoes
    ' is stored for both users.
    Assert.Equal({"ANA|ANA@X.COM|1", "BIA||1"}, Linhas(oCnx, "SELECT * FROM SIS_USUARIO ORDER BY Codigo", "Codigo", "Email", "AdmAtualizacoes"))
    ' After the column is dropped, Inclui and Busca still succeed, so the code only touches that
    ' column when it exists.
    oCnx.Execute("ALTER TABLE SIS_USUARIO DROP COLUMN AdmAtualizacoes")
    Dim oSemColuna As New Usuario
    oSemColuna.Codigo = "cid"
    oSemColuna.Inclui()
    Assert.Equal(0, oSemColuna.Retorno)
    oSemColuna.Busca(False)
    Assert.Equal(0, oSemColuna.Retorno)
  End Sub

  <Fact>
  Public Sub Notacao_AspasNoCodigoDataVaziaDataLidaEDataInvalida()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As New Usuario
    oUsuario.Codigo = "d'avila"
    ' A single quote inside the code must survive both the insert and the lookup.
    oUsuario.Inclui()
    Assert.Equal(0, oUsuario.Retorno)
    oUsuario.Busca(False)
    ' The code is read back in upper case, and a date that was never set reads back as an empty
    ' string.
    Assert.Equal("D'AVILA|", oUsuario.Codigo & "|" & oUsuario.SenhaDataAlteracao)

    Dim oDatado As Usuario = NovoUsuario("ana", "abc123")
    oDatado.Busca(False)
    oDatado.Nome = "Ana Maria"
    oDatado.Altera()
    ' Altera writes back the date that Busca read, stored in year-month-day form.
    Assert.Equal({"ANA MARIA|2026-12-01"}, Linhas(oCnx, "SELECT * FROM SIS_USUARIO WHERE Codigo='ANA'", "Nome", "SenhaDataAlteracao"))

    oDatado.Codigo = "bia"
    ' A day that does not exist in that month makes Inclui fail, and the row count stays at 2.
    oDatado.SenhaDataAlteracao = "31/02/2026"
    Assert.Contains(": 1019 Bad date", Erros(Sub() oDatado.Inclui()))
    Assert.Equal(2, oDatado.Retorno)
    Assert.Equal(2, Linhas(oCnx, "SELECT Codigo FROM SIS_USUARIO", "Codigo").Count)
  End Sub

  <Fact>
  Public Sub Senhas_ChecaEncriptaComparaETroca()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    ' The test expects a password that differs only in letter case to be accepted, and one that
    ' contains a space to be refused with an error.
    Assert.True(oUsuario.ChecaSenha("Abc123"))
    Assert.Contains(": 1021", Erros(Sub() Assert.False(oUsuario.ChecaSenha("abc 123"))))
    Dim sSenha As String = oUsuario.EncriptaSenha("Nova99")
    ' Encrypted passwords start with "A", and encrypting the same text twice gives strings that
    ' ComparaSenhas treats as equal.
    Assert.StartsWith("A", sSenha)
    Assert.True(oUsuario.ComparaSenhas(sSenha, oUsuario.EncriptaSenha("Nova99")))
    Assert.Contains(": 1032", Erros(Sub() Assert.False(oUsuario.ComparaSenhas(sSenha, oUsuario.EncriptaSenha("Nova98")))))
    ' With the extra argument 1, a mismatch is reported only through the False result, and no
    ' error message is raised.
    Assert.Equal("", Erros(Sub() Assert.False(oUsuario.ComparaSenhas(sSenha, oUsuario.EncriptaSenha("Nova98"), 1))))
    Dim sLonga As String = oUsuario.EncriptaSenha("Senha1234567890")
    Assert.True(oUsuario.ComparaSenhas(sLonga, oUsuario.EncriptaSenha("Senha1234567890")))
    ' Two long passwords that differ only in their last character must still compare as different.
    Assert.False(oUsuario.ComparaSenhas(sLonga, oUsuario.EncriptaSenha("Senha1234567891"), 1))
    ' The flag is set so the test can check that TrocaSenha clears it.
    oCnx.Execute("UPDATE SIS_USUARIO SET SenhaTrocaProxAcesso=1")
    Assert.True(oUsuario.TrocaSenha("ana", sSenha))
    ' TrocaSenha stores the given encrypted string, stamps today's date and sets
    ' SenhaTrocaProxAcesso back to 0.
    Assert.Equal({sSenha & "|" & Today.ToString("yyyy-MM-dd") & "|0"}, Linhas(oCnx, "SELECT * FROM SIS_USUARIO", "Senha", "SenhaDataAlteracao", "SenhaTrocaProxAcesso"))
  End Sub

  <Fact>
  Public Sub HistoricoDeSenhas_ComAOpcaoGravaPodaERecusaSenhaUsada()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    ' The environment variable turns password history on; without it nothing is recorded (see the
    ' next test).
    Environment.SetEnvironmentVariable("CRSEG_OPCAO_9_2", "3")
    Try
      Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
      Dim sHoje As String = Today.ToString("yyyy-MM-dd")
      ' Creating the user already records the first password, with today's date, in the history.
      Assert.Equal({"ANA|" & sHoje & "|" & oUsuario.Senha}, Linhas(oCnx, "SELECT * FROM SIS_USUARIO_HIST_SENHA", "Codigo", "DataAlteracao", "SenhaAnterior"))
      oUsuario.Nome = "Ana Maria"
      ' Altera without a new password is accepted even though the history holds the current one.
      oUsuario.Altera()
      Assert.Equal(0, oUsuario.Retorno)

      oUsuario.Senha = oUsuario.EncriptaSenha("abc123")
      ' Setting a password that is already in the history makes Altera fail with Retorno 2.
      Assert.Contains(": 1051", Erros(Sub() oUsuario.Altera()))
      Assert.Equal(2, oUsuario.Retorno)

      ' An older row is seeded so the test can check that the history gets trimmed.
      oCnx.Execute("INSERT INTO SIS_USUARIO_HIST_SENHA VALUES ('ANA','2000-01-01','x')")
      Dim sNova As String = oUsuario.EncriptaSenha("def456")
      Assert.True(oUsuario.TrocaSenha("ana", sNova))
      ' After the change, only the row with the new password is left: the seeded row and the first
      ' entry have both been removed.
      Assert.Equal({sHoje & "|" & sNova}, Linhas(oCnx, "SELECT * FROM SIS_USUARIO_HIST_SENHA", "DataAlteracao", "SenhaAnterior"))

      oUsuario.Senha = oUsuario.EncriptaSenha("ghi789")
      oUsuario.Altera()
      Assert.Equal(0, oUsuario.Retorno)
    Finally
      ' The variable is cleared in Finally so the option cannot leak into other tests, even when
      ' an assertion fails.
      Environment.SetEnvironmentVariable("CRSEG_OPCAO_9_2", Nothing)
    End Try
  End Sub

  <Fact>
  Public Sub HistoricoDeSenhas_SemAOpcaoNadaGuardaNemRecusa()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    ' Without the option, setting the same password again is accepted and the history table stays
    ' empty.
    oUsuario.Senha = oUsuario.EncriptaSenha("abc123")
    oUsuario.Altera()
    Assert.Equal(0, oUsuario.Retorno)
    Assert.Empty(Linhas(oCnx, "SELECT Codigo FROM SIS_USUARIO_HIST_SENHA", "Codigo"))
  End Sub

  <Fact>
  Public Sub Perfis_IncluiBuscaRemoveECarrega()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    NovoPerfil("P1", 1, "1000", "ana")
    NovoPerfil("P2", 1, "0100", "ana")
    NovoPerfil("P3", 1, "0010", "ana")
    ' RemovePerfil finds P3 even though the code is given in lower case.
    oUsuario.RemovePerfil("ana", "p3")
    oUsuario.CodPerfil = "P2"
    ' BuscaPerfil(False) looks up only the link in CodPerfil, while BuscaPerfil(True) walks all of
    ' the user's links in code order.
    oUsuario.BuscaPerfil(False)
    Assert.Equal(0, oUsuario.Retorno)
    oUsuario.BuscaPerfil(True)
    Dim oCodigos As New List(Of String)
    While oUsuario.Retorno = 0
      oCodigos.Add(oUsuario.CodPerfil)
      oUsuario.BuscaProximoPerfil()
    End While
    Assert.Equal({"P1", "P2"}, oCodigos)

    ' Carrega returns the number of profiles it loaded and fills the collection with each
    ' profile's privilege string.
    Assert.Equal(2, oUsuario.Perfis.Carrega("ana"))
    oCodigos.Clear()
    For Each oPerfil As Perfil In oUsuario.Perfis
      oCodigos.Add(oPerfil.Codigo & "|" & oPerfil.Privilegios)
    Next
    Assert.Equal({"P1|1000", "P2|0100"}, oCodigos)
  End Sub

  <Fact>
  Public Sub IncluiPerfil_RecusaSemUsuarioSemPerfilERepetido()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    NovoPerfil("P1", 1, "1000", "ana")
    ' An empty user code, an empty profile code and a repeated link are each refused, so only the
    ' link made by NovoPerfil remains.
    Assert.Contains(": 517", Erros(Sub() oUsuario.IncluiPerfil("", "P1")))
    Assert.Contains(": 738", Erros(Sub() oUsuario.IncluiPerfil("ana", "")))
    Assert.Contains(": 15", Erros(Sub() oUsuario.IncluiPerfil("ana", "P1")))
    Assert.Equal(2, oUsuario.Retorno)
    Assert.Equal({"ANA|P1"}, Linhas(oCnx, "SELECT * FROM SIS_USUARIO_PERFIL", "CodUsuario", "CodPerfil"))
  End Sub

  <Fact>
  Public Sub Direitos_TemAcessoEBuscaPrivPerfilJuntamOsPerfis()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000", "ana")
    NovoPerfil("P2", 2, "0010", "ana")
    NovoPerfil("P3", 1, "0001", "ana")
    oPerfil.ProcessaVincModulo("P1", 1, 1)
    oPerfil.ProcessaVincModulo("P2", 1, 1)
    oPerfil.ProcessaVincModulo("P3", 2, 1)
    oPerfil.ProcessaVincRecurso("P1", 1, "CAD01", "1000")
    oPerfil.ProcessaVincRecurso("P2", 1, "CAD01", "0010")
    ' TemAcesso merges the profiles' strings position by position, 1000 and 0010 giving 1010; a
    ' resource with no link gives 0000.
    Assert.Equal("1010", oUsuario.TemAcesso("ana", "CAD01"))
    Assert.Equal("0000", oUsuario.TemAcesso("ana", "CAD02"))
    ' P3 is linked only to module 2, so its 0001 stays out of the module-1 options, which merge P1
    ' and P2 into 1010.
    Dim oPriv As Privilegio = oUsuario.BuscaPrivPerfil("ana", 1)
    Assert.Equal("2|1010", oPriv.Nivel & "|" & oPriv.Opcoes)
  End Sub

  <Fact>
  Public Sub BuscaPrivPerfil_SupervisorOuSemPerfil()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    NovoUsuario("bia", "abc123")
    NovoPerfil("P1", 1, "1000", "ana")
    NovoPerfil("SUP", 0, "0000", "ana")
    ' Belonging to SUP makes the result Supervisor with every option set, even though SUP's own
    ' string is 0000.
    Dim oPriv As Privilegio = oUsuario.BuscaPrivPerfil("ana", 1)
    Assert.Equal("0|Supervisor|1111", oPriv.Nivel & "|" & oPriv.Denominacao & "|" & oPriv.Opcoes)
    oPriv = oUsuario.BuscaPrivPerfil("bia", 1)
    ' A user with no profile gets Operador with no options.
    Assert.Equal("1|Operador|0000", oPriv.Nivel & "|" & oPriv.Denominacao & "|" & oPriv.Opcoes)
  End Sub

End Class
