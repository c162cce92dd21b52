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
    ' Salva(1) inserts, so an existing code is refused with 15. Salva(0) alters, so an absent code
    ' is refused with 45. Both leave Retorno 2, and the stored row keeps its first Denominacao.
    Assert.Contains(": 15", Erros(Sub() oPerfil.Salva(1)))
    Assert.Equal(2, oPerfil.Retorno)
    oPerfil.Codigo = "P2"
    Assert.Contains(": 45", Erros(Sub() oPerfil.Salva(0)))
    Assert.Equal(2, oPerfil.Retorno)
    Assert.Equal({"P1|Perfil P1"}, Linhas(oCnx, "SELECT * FROM SIS_PERFIL", "Codigo", "Denominacao"))
  End Sub

  <Fact>
  Public Sub BuscaVincRecurso_SemCodigo_ListaOsRecursosDoModuloComOPrivilegioDoPerfil()
    ' The manager Inicia returns is dropped; only the state it leaves behind is needed.
    Inicia(NovaConexao(), "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    oPerfil.ProcessaVincRecurso("P1", 1, "CAD01", "1010")
    oPerfil.BuscaVincRecurso("P1", 1, "")
    ' The empty resource code lists every module 1 row of SIS_RECURSO_SISTEMA (CAD, CAD01, CAD02,
    ' but not REL of module 2), each with its default mask. Only CAD01 is linked, so only it
    ' carries "1010" and P1.
    Assert.Equal({"CAD||1000|", "CAD01|1010|1100|P1", "CAD02||1000|"},
                 Vinculos(oPerfil, 4, Function() oPerfil.PerfilCodRecurso & "|" & oPerfil.PerfilPrivRecurso & "|" & oPerfil.PerfilPrivPadrao & "|" & oPerfil.Codigo))
  End Sub

  <Fact>
  Public Sub BuscaVincCustomizacao_SemCodigo_ListaTodasAsDoModulo()
    Inicia(NovaConexao(), "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    oPerfil.ProcessaVincCustom("P1", 1, "C2", "1000")
    ' Linking C2 a second time replaces the privilege instead of adding a row, so the list shows
    ' "1010". C1 is unlinked and shows only its default "1000".
    oPerfil.ProcessaVincCustom("P1", 1, "C2", "1010")
    oPerfil.BuscaVincCustomizacao("P1", 1, "")
    Assert.Equal({"C1||1000|", "C2|1010|0000|P1"},
                 Vinculos(oPerfil, 5, Function() oPerfil.PerfilCodRecurso & "|" & oPerfil.PerfilPrivRecurso & "|" & oPerfil.PerfilPrivPadrao & "|" & oPerfil.Codigo))
  End Sub

  <Fact>
  Public Sub BuscaVincTipoPessoa_ComCodigo_TrazSoEsseTipo()
    Inicia(NovaConexao(), "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    oPerfil.ProcessaVincTipoPessoa("P1", "F", 1)
    oPerfil.BuscaVincTipoPessoa("P1", "F")
    Assert.Equal({"F|Funcionario|P1"}, Vinculos(oPerfil, 6, Function() oPerfil.PerfilCodTipoPessoa & "|" & oPerfil.PerfilNomeTipoPessoa & "|" & oPerfil.Codigo))
  End Sub

  <Fact>
  Public Sub Salva_IncluiAlteraEGuardaADescricaoEmDezFatias()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim sDescricao As String = New String("a"c, 250) & New String("b"c, 250) & New String("c"c, 100)
    Dim oPerfil As New Perfil
    ' A lower-case code is stored as "P1". Salva(-1) inserts P2 and then, run again, alters it to
    ' "Dois", leaving one row.
    oPerfil.Codigo = "p1"
    oPerfil.Denominacao = "Um"
    oPerfil.Descricao = sDescricao
    oPerfil.Salva(1)
    oPerfil.Codigo = "P2"
    oPerfil.Salva(-1)
    oPerfil.Denominacao = "Dois"
    oPerfil.Salva(-1)
    oPerfil.Codigo = "P1"
    oPerfil.Privilegios = "1100"
    oPerfil.Salva(0)
    Assert.Equal(0, oPerfil.Retorno)
    ' Descricao, Descricao1, Descricao2 and Descricao9
    Dim sFatias As String = New String("a"c, 250) & "|" & New String("b"c, 250) & "|" & New String("c"c, 100) & "|"
    ' The 600 characters are kept in slices of 250: 250 + 250 + 100, with Descricao9 left empty.
    ' Busca(False) joins them back into the whole text.
    Assert.Equal({"P1|Dois|1100|" & sFatias, "P2|Dois||" & sFatias},
                 Linhas(oCnx, "SELECT * FROM SIS_PERFIL ORDER BY Codigo", "Codigo", "Denominacao", "Privilegios", "Descricao", "Descricao1", "Descricao2", "Descricao9"))

    Dim oBusca As New Perfil
    oBusca.Codigo = "P1"
    oBusca.Busca(False)
    Assert.Equal(sDescricao, oBusca.Descricao)
    ' Busca(True) followed by LeProximo walks all profiles in code order until Retorno is no
    ' longer 0.
    oBusca.Busca(True)
    Dim oCodigos As New List(Of String)
    While oBusca.Retorno = 0
      oCodigos.Add(oBusca.Codigo & "|" & oBusca.Denominacao)
      oBusca.LeProximo()
    End While
    Assert.Equal({"P1|Dois", "P2|Dois"}, oCodigos)
  End Sub

  <Fact>
  Public Sub Exclui_RecusaComUsuarioEDepoisRemoveOPerfilESeusVinculos()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oUsuario As Usuario = NovoUsuario("ana", "abc123")
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000", "ana")
    NovoPerfil("P2", 1, "1000")
    oPerfil.ProcessaVincEmpresa("P1", "01", 1)
    oPerfil.ProcessaVincModulo("P1", 1, 1)
    oPerfil.ProcessaVincModulo("P2", 1, 1)
    ' While ana still has P1, Exclui refuses with 309 and Retorno 2. After RemovePerfil it deletes
    ' P1 with its module and company links, and P2's module link stays.
    Assert.Contains(": 309", Erros(Sub() oPerfil.Exclui("p1")))
    Assert.Equal(2, oPerfil.Retorno)
    oUsuario.RemovePerfil("ana", "P1")
    oPerfil.Exclui("p1")
    Assert.Equal(0, oPerfil.Retorno)
    Assert.Equal({"P2"}, Linhas(oCnx, "SELECT Codigo FROM SIS_PERFIL", "Codigo"))
    Assert.Equal({"P2"}, Linhas(oCnx, "SELECT CodPerfil FROM SIS_PERFIL_MODULO", "CodPerfil"))
    Assert.Empty(Linhas(oCnx, "SELECT CodPerfil FROM SIS_PERFIL_EMPRESA", "CodPerfil"))
  End Sub

  ' Walks the rows of the last BuscaVinc call, one string each.
  Private Function Vinculos(ByVal pPerfil As Perfil, ByVal pModo As Short, ByVal pLinha As Func(Of String)) As List(Of String)
    Dim oLidos As New List(Of String)
    ' The loop reads the current row before advancing, which relies on the last BuscaVinc leaving
    ' Retorno 0 on its first row. pModo must match that search's kind: 0 company, 1 module, 2
    ' branch, 3 lotação, 4 resource, 5 customization, 6 person type.
    While pPerfil.Retorno = 0
      oLidos.Add(pLinha())
      pPerfil.LeProximoVinculo(pModo)
    End While
    Return oLidos
  End Function

  <Fact>
  Public Sub Vinculos_EmpresaFilialELotacao()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    oPerfil.ProcessaVincEmpresa("p1", "01", 1)
    oPerfil.ProcessaVincEmpresa("p1", "02", 1)
    oPerfil.ProcessaVincEmpresa("p1", "02", 0)
    oPerfil.ProcessaVincFilial("p1", "01", 1, 1)
    oPerfil.ProcessaVincFilial("p1", "01", 2, 1)
    oPerfil.ProcessaVincLotacao("p1", "01", 1, "L1", 1)
    ' Linking the same lotação twice leaves one row, and flag 0 removes L1 of branch 2.
    oPerfil.ProcessaVincLotacao("p1", "01", 1, "L1", 1)
    oPerfil.ProcessaVincLotacao("p1", "01", 2, "L2", 1)
    oPerfil.ProcessaVincLotacao("p1", "01", 2, "L1", 1)
    oPerfil.ProcessaVincLotacao("p1", "01", 2, "L1", 0)
    oPerfil.BuscaVincLotacao("P1", "01", 1)
    Assert.Equal({"L1|Lot 1|P1"}, Vinculos(oPerfil, 3, Function() oPerfil.PerfilCodLotacao & "|" & oPerfil.PerfilNomeLotacao & "|" & oPerfil.Codigo))
    oPerfil.ProcessaVincFilial("p1", "01", 1, 0)
    ' Unlinking branch 1 also removes its lotação L1, so only 2|L2 remains.
    Assert.Equal({"2|L2"}, Linhas(oCnx, "SELECT * FROM SIS_PERFIL_LOTACAO", "NroFilial", "CodLotacao"))

    oPerfil.BuscaVincEmpresa("P1")
    ' The company and branch lists show every row of the ERP tables, with Codigo filled only on
    ' the linked ones. Company 02 was unlinked, and branch 1 was dropped above.
    Assert.Equal({"01|Alfa|P1", "02|Beta|", "03|Gama|"}, Vinculos(oPerfil, 0, Function() oPerfil.PerfilCodEmpresa & "|" & oPerfil.PerfilNomeEmpresa & "|" & oPerfil.Codigo))
    oPerfil.BuscaVincFilial("P1", "01")
    Assert.Equal({"1|Matriz|", "2|Norte|P1"}, Vinculos(oPerfil, 2, Function() oPerfil.PerfilNroFilial & "|" & oPerfil.PerfilNomeFilial & "|" & oPerfil.Codigo))
  End Sub

  <Fact>
  Public Sub Vinculos_ModuloRecursoCustomizacaoETipoDePessoa()
    Inicia(NovaConexao(), "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    oPerfil.ProcessaVincModulo("P1", 3, 1)
    oPerfil.ProcessaVincModulo("P1", 1, 1)
    oPerfil.ProcessaVincModulo("P1", 2, 1)
    oPerfil.ProcessaVincModulo("P1", 2, 0)
    oPerfil.BuscaVincModulo("P1")
    ' Module 2 was linked and then unlinked. The rest come back in number order, not link order.
    Assert.Equal({"1", "3"}, Vinculos(oPerfil, 1, Function() CStr(oPerfil.PerfilNroModulo)))

    oPerfil.ProcessaVincRecurso("P1", 1, "CAD01", "1000")
    ' Relinking CAD01 replaces "1000" with "1100", and its default mask is also "1100".
    oPerfil.ProcessaVincRecurso("P1", 1, "CAD01", "1100")
    oPerfil.BuscaVincRecurso("P1", 1, "CAD01")
    Assert.Equal({"CAD01|1100|1100|P1"}, Vinculos(oPerfil, 4, Function() oPerfil.PerfilCodRecurso & "|" & oPerfil.PerfilPrivRecurso & "|" & oPerfil.PerfilPrivPadrao & "|" & oPerfil.Codigo))

    oPerfil.ProcessaVincCustom("P1", 1, "C1", "0001")
    oPerfil.BuscaVincCustomizacao("P1", 1, "C1")
    Assert.Equal({"C1|0001|1000|P1"}, Vinculos(oPerfil, 5, Function() oPerfil.PerfilCodRecurso & "|" & oPerfil.PerfilPrivRecurso & "|" & oPerfil.PerfilPrivPadrao & "|" & oPerfil.Codigo))

    oPerfil.ProcessaVincTipoPessoa("P1", "T", 1)
    oPerfil.ProcessaVincTipoPessoa("P1", "C", 1)
    oPerfil.ProcessaVincTipoPessoa("P1", "C", 0)
    oPerfil.BuscaVincTipoPessoa("P1", "")
    Assert.Equal({"C|", "F|", "T|P1"}, Vinculos(oPerfil, 6, Function() oPerfil.PerfilCodTipoPessoa & "|" & oPerfil.Codigo))
  End Sub

  <Fact>
  Public Sub AlteraPrivilegio_AtualizaEIncluiOsRecursosDaRaiz()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000")
    NovoPerfil("P2", 1, "1000").ProcessaVincRecurso("P2", 1, "CAD02", "0001")
    oPerfil.ProcessaVincRecurso("P1", 1, "CAD01", "1000")
    Assert.True(oPerfil.AlteraPrivilegio(1, "CAD", "1110"))
    ' oPerfil holds code P1, so only P1's rows change. Its CAD01 is updated and the missing CAD02
    ' under CAD is added, both as "1110". P2's "0001" stays.
    Assert.Equal({"P1|CAD01|1110", "P1|CAD02|1110", "P2|CAD02|0001"},
                 Linhas(oCnx, "SELECT * FROM SIS_PERFIL_RECURSO ORDER BY CodPerfil, CodRecurso", "CodPerfil", "CodRecurso", "Privilegio"))
  End Sub

  ' P1 with a company, a branch, a lotação, a module, a resource and a person type.
  Private Function PerfilComVinculos() As Perfil
    Dim oPerfil As Perfil = NovoPerfil("P1", 2, "1010")
    oPerfil.ProcessaVincEmpresa("P1", "01", 1)
    oPerfil.ProcessaVincFilial("P1", "01", 2, 1)
    oPerfil.ProcessaVincLotacao("P1", "01", 2, "L1", 1)
    oPerfil.ProcessaVincModulo("P1", 1, 1)
    oPerfil.ProcessaVincRecurso("P1", 1, "CAD01", "1100")
    oPerfil.ProcessaVincTipoPessoa("P1", "F", 1)
    Return oPerfil
  End Function

  ''' <summary>
  ''' Every link becomes one row: a letter for its kind followed by its keys, sorted by profile and
  ''' then by value, so two profiles' links line up in the same order.
  ''' </summary>
  Private Const TodosOsVinculos As String =
    "SELECT CodPerfil, 'E' || CodEmpresa AS V FROM SIS_PERFIL_EMPRESA UNION ALL SELECT CodPerfil, 'F' || CodEmpresa || NroFilial FROM SIS_PERFIL_FILIAL" &
    " UNION ALL SELECT CodPerfil, 'L' || CodEmpresa || NroFilial || CodLotacao FROM SIS_PERFIL_LOTACAO UNION ALL SELECT CodPerfil, 'M' || NroModulo FROM SIS_PERFIL_MODULO" &
    " UNION ALL SELECT CodPerfil, 'R' || CodRecurso || Privilegio FROM SIS_PERFIL_RECURSO UNION ALL SELECT CodPerfil, 'T' || CodTipoPessoa FROM SIS_PERFIL_TIPOPESSOA ORDER BY 1, 2"

  <Fact>
  Public Sub DuplicaPerfil_CopiaCabecalhoEVinculos()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oPerfil As Perfil = PerfilComVinculos()
    oPerfil.DuplicaPerfil("p1", "p9")
    Assert.Equal(0, oPerfil.Retorno)
    Assert.Equal({"P1|Perfil P1|2|1010", "P9|Perfil P1|2|1010"}, Linhas(oCnx, "SELECT * FROM SIS_PERFIL ORDER BY Codigo", "Codigo", "Denominacao", "Supervisor", "Privilegios"))
    Dim oVinculos As List(Of String) = Linhas(oCnx, TodosOsVinculos, "CodPerfil", "V")
    ' That is six links per profile. Replacing "P1|" with "P9|" in the first six must give the
    ' last six, so every link was copied.
    Assert.Equal(12, oVinculos.Count)
    Assert.Equal(oVinculos.Take(6).Select(Function(v) v.Replace("P1|", "P9|")), oVinculos.Skip(6))
  End Sub

  <Fact>
  Public Sub DuplicaPerfilObsoleto_UmPerfilPorLotacaoHabilitada()
    Dim oCnx As ADODB.Connection = NovaConexao()
    Inicia(oCnx, "adm", 0)
    Dim oPerfil As Perfil = PerfilComVinculos()
    oPerfil.DuplicaPerfilObsoleto("p1", "novo")
    Assert.Equal(0, oPerfil.Retorno)
    ' One profile is made per enabled lotação of the company (L1 and L2, not L3, whose last column
    ' is 1). The names are numbered with three digits, and each copy keeps the other links.
    Assert.Equal({"NOVO001|E01|F012|L012L1|M1|RCAD011100|TF", "NOVO002|E01|F012|L012L2|M1|RCAD011100|TF"},
                 Linhas(oCnx, "SELECT CodPerfil, group_concat(V, '|') AS V FROM (" & TodosOsVinculos & ") WHERE CodPerfil LIKE 'NOVO%' GROUP BY CodPerfil", "CodPerfil", "V"))
    NovoPerfil("P2", 1, "1000")
    oPerfil.DuplicaPerfilObsoleto("P2", "outro")
    ' P2 has no lotação links, so the obsolete copy gives Retorno 3 and creates nothing.
    Assert.Equal(3, oPerfil.Retorno)
    Assert.Empty(Linhas(oCnx, "SELECT Codigo FROM SIS_PERFIL WHERE Codigo LIKE 'OUTRO%'", "Codigo"))
  End Sub

End Class
