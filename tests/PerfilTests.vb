Imports CRSegMgr80
Imports Xunit

Public Class PerfilTests

  <Fact>
  Public Sub Salva_RecusaInclusaoDeCodigoExistenteEAlteracaoDeCodigoAusente()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    NovoPerfil("P1", 1, "1000")
    Dim oPerfil As New Perfil
    oPerfil.Codigo = "P1"
    oPerfil.Denominacao = "Outro"
    Assert.Contains(": 15", Erros(Sub() oPerfil.Salva(1)))
    Assert.Equal(2, oPerfil.Retorno)
    oPerfil.Codigo = "P2"
    Assert.Contains(": 45", Erros(Sub() oPerfil.Salva(0)))
    Assert.Equal(2, oPerfil.Retorno)
    Assert.Equal({"P1|Perfil P1"}, Linhas(oCnx, "SELECT * FROM SIS_PERFIL", "Codigo", "Denominacao"))
  End Sub

  <Fact>
  Public Sub BuscaVincRecurso_SemCodigo_ListaOsRecursosDoModuloComOPrivilegioDoPerfil()
    Inicia(NovaConexao(), "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    oPerfil.ProcessaVincRecurso("P1", 1, "CAD01", "1010")
    oPerfil.BuscaVincRecurso("P1", 1, "")
    Dim oLidos As New List(Of String)
    While oPerfil.Retorno = 0
      oLidos.Add(oPerfil.PerfilCodRecurso & "|" & oPerfil.PerfilPrivRecurso & "|" & oPerfil.PerfilPrivPadrao & "|" & oPerfil.Codigo)
      oPerfil.LeProximoVinculo(4)
    End While
    Assert.Equal({"CAD||1000|", "CAD01|1010|1100|P1", "CAD02||1000|"}, oLidos)
  End Sub

  <Fact>
  Public Sub BuscaVincCustomizacao_SemCodigo_ListaTodasAsDoModulo()
    Inicia(NovaConexao(), "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    oPerfil.ProcessaVincCustom("P1", 1, "C2", "1000")
    oPerfil.ProcessaVincCustom("P1", 1, "C2", "1010")
    oPerfil.BuscaVincCustomizacao("P1", 1, "")
    Dim oLidos As New List(Of String)
    While oPerfil.Retorno = 0
      oLidos.Add(oPerfil.PerfilCodRecurso & "|" & oPerfil.PerfilPrivRecurso & "|" & oPerfil.PerfilPrivPadrao & "|" & oPerfil.Codigo)
      oPerfil.LeProximoVinculo(5)
    End While
    Assert.Equal({"C1||1000|", "C2|1010|0000|P1"}, oLidos)
  End Sub

  <Fact>
  Public Sub BuscaVincTipoPessoa_ComCodigo_TrazSoEsseTipo()
    Inicia(NovaConexao(), "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    oPerfil.ProcessaVincTipoPessoa("P1", "F", 1)
    oPerfil.BuscaVincTipoPessoa("P1", "F")
    Assert.Equal(0, oPerfil.Retorno)
    Assert.Equal("F|Funcionario|P1", oPerfil.PerfilCodTipoPessoa & "|" & oPerfil.PerfilNomeTipoPessoa & "|" & oPerfil.Codigo)
    oPerfil.LeProximoVinculo(6)
    Assert.Equal(1, oPerfil.Retorno)
  End Sub

End Class
