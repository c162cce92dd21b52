Option Strict Off
Option Explicit On

'Modos de busca de RecursoSistema.BuscaRecurso
Public Enum crEnumModoBusca
  cr1ModoModulo = 1
  cr2ModoRecurso = 2
  cr3ModoRoot = 3
  cr4ModoPerfil = 4
  cr5ModoIndividual = 5
  cr6ModoUsuario = 6
End Enum

'Tipos de restrição de acesso: Empresa, Empresa/Filial, Empresa/Filial/Lotação
Public Enum crEnumTipoRestricao
  cr1RestricaoEmpresa = 1
  cr2RestricaoFilial = 2
  cr3RestricaoLotacao = 3
End Enum

'Privilégios: o número é a posição na string de privilégios ("1010")
Public Enum crEnumPrivilegios
  cr1AcessoConsulta = 1
  cr2IncluiEdita = 2
  cr3Exclui = 3
  cr4Executa = 4
End Enum
