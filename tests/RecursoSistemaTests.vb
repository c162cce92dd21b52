Imports CRSegMgr80
Imports Xunit

Public Class RecursoSistemaTests

  ' Walks the rows of the last BuscaRecurso, one string each.
  Private Function Recursos(ByVal pRecurso As RecursoSistema, ByVal pModo As crEnumModoBusca) As List(Of String)
    Dim oLidos As New List(Of String)
    ' Retorno 0 means a row is current, and the loop stops at the first nonzero value, so a search
    ' that finds nothing gives an empty list; BuscaProximo must get the same mode the search was
    ' opened with.
    While pRecurso.Retorno = 0
      oLidos.Add(pRecurso.NroModulo & "|" & pRecurso.RootKey & "|" & pRecurso.ItemKey & "|" & pRecurso.PrivilegioIndividual)
      pRecurso.BuscaProximo(pModo)
    End While
    Return oLidos
  End Function

  <Fact>
  Public Sub BuscaRecurso_ModuloRaizesRecursoIndividualEOsDaRaiz()
    Inicia(NovaConexao(), "adm", 0)
    Dim oRecurso As New RecursoSistema
    oRecurso.NroModulo = 1
    ' The module search returns the module's root entry and then the resources under it, so the
    ' CAD root comes before CAD01 and CAD02.
    oRecurso.BuscaRecurso(crEnumModoBusca.cr1ModoModulo)
    Assert.Equal({"1|ROOT|CAD|", "1|CAD|CAD01|", "1|CAD|CAD02|"}, Recursos(oRecurso, crEnumModoBusca.cr1ModoModulo))
    ' The root search is not limited to NroModulo: it returns the roots of modules 1 and 2.
    oRecurso.BuscaRecurso(crEnumModoBusca.cr3ModoRoot)
    Assert.Equal({"1|ROOT|CAD|", "2|ROOT|REL|"}, Recursos(oRecurso, crEnumModoBusca.cr3ModoRoot))
    oRecurso.NroModulo = 1
    oRecurso.ItemKey = "CAD01"
    ' The individual search loads one resource, matched by module and ItemKey, into the object's
    ' own properties instead of opening rows to walk.
    oRecurso.BuscaRecurso(crEnumModoBusca.cr5ModoIndividual)
    Assert.Equal("Empresas|1100|CAD01|MNUEMP", oRecurso.Descricao & "|" & oRecurso.PrivilegiosPadrao & "|" & oRecurso.ItemID & "|" & oRecurso.CustomID)
    oRecurso.BuscaRecurso(crEnumModoBusca.cr2ModoRecurso)
    Assert.Equal({"1|CAD|CAD01|", "1|CAD|CAD02|"}, Recursos(oRecurso, crEnumModoBusca.cr2ModoRecurso))
  End Sub

  <Fact>
  Public Sub BuscaRecurso_PrivilegiosDoPerfilEDoUsuarioJuntandoSeusPerfis()
    Inicia(NovaConexao(), "adm", 0)
    NovoUsuario("ana", "abc123")
    Dim oPerfil As Perfil = NovoPerfil("P1", 1, "1000", "ana")
    NovoPerfil("P2", 1, "1000", "ana")
    NovoPerfil("P3", 1, "1000")
    oPerfil.ProcessaVincRecurso("P1", 1, "CAD01", "1000")
    oPerfil.ProcessaVincRecurso("P2", 1, "CAD01", "0010")
    oPerfil.ProcessaVincRecurso("P2", 1, "CAD02", "0100")
    oPerfil.ProcessaVincRecurso("P3", 1, "CAD02", "1111")

    Dim oRecurso As New RecursoSistema
    oRecurso.NroModulo = 1
    ' The lowercase code still finds profile P2, so the comparison does not depend on case.
    oRecurso.CodPerfil = "p2"
    oRecurso.BuscaRecurso(crEnumModoBusca.cr4ModoPerfil)
    ' Only P2's links appear, each with P2's own privilege string; P1's and P3's strings are left
    ' out.
    Assert.Equal({"1|ROOT|CAD|", "1|CAD|CAD01|0010", "1|CAD|CAD02|0100"}, Recursos(oRecurso, crEnumModoBusca.cr4ModoPerfil))

    oRecurso.NroModulo = 1
    oRecurso.CodUsuario = "ana"
    ' Only the profiles linked to ana (P1 and P2) count, so CAD01 merges 1000 with 0010 into 1010,
    ' and P3's 1111 never reaches CAD02, which keeps P2's 0100.
    oRecurso.BuscaRecurso(crEnumModoBusca.cr6ModoUsuario)
    ' The last row of each resource holds the privileges merged over the user's profiles.
    Dim oUltimas As New Dictionary(Of String, String)
    For Each sLinha As String In Recursos(oRecurso, crEnumModoBusca.cr6ModoUsuario)
      ' Assigning into the dictionary replaces earlier values, so each resource ends up with the
      ' value from its last row.
      oUltimas(sLinha.Split("|")(2)) = sLinha.Split("|")(3)
    Next
    Assert.Equal({"CAD01=1010", "CAD02=0100"}, oUltimas.Select(Function(p) p.Key & "=" & p.Value))
  End Sub

End Class
