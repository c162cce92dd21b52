Imports System.IO
Imports CRSegMgr80
Imports Xunit

' The library keeps its state in one module (one connection, one gfInicializado): one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Banco
  ' ERP data the library reads but does not write.
  Public Const DadosERP As String =
    "INSERT INTO EMPRESA VALUES ('01','Alfa'),('02','Beta'),('03','Gama');" &
    "INSERT INTO FILIAL VALUES ('01',1,'Matriz'),('01',2,'Norte'),('02',1,'Sede');" &
    "INSERT INTO EMPRESA_DESCRITOR VALUES ('01','01');" &
    "INSERT INTO LOTACAO VALUES ('01','L1','Lot 1',0),('01','L2','Lot 2',0),('01','L3','Lot 3',1);" &
    "INSERT INTO TIPO_PESSOA VALUES ('C','Cliente'),('F','Funcionario'),('T','Terceiro');" &
    "INSERT INTO MATRICULA_EXTERNA VALUES (100,'01',1),(200,'02',1);" &
    "INSERT INTO PESSOA_FUNC VALUES (100,'L1'),(200,'L9');" &
    "INSERT INTO SIS_RECURSO_SISTEMA VALUES (1,'ROOT','CAD','Cadastros',0,0,0,'1000',0,'CAD','')," &
    "(1,'CAD','CAD01','Empresas',1,1,0,'1100',0,'CAD01','MNUEMP'),(1,'CAD','CAD02','Filiais',1,1,0,'1000',0,'CAD02','')," &
    "(2,'ROOT','REL','Relatorios',0,0,0,'1000',0,'REL','');" &
    "INSERT INTO SIS_CUSTOMIZACAO VALUES (1,'C1','1000'),(1,'C2','0000');"

  ' A new database made from src/CRSegMgr80.sql, with the ERP data.
  Public Function NovaConexao() As ADODB.Connection
    Dim oCnx As New ADODB.Connection
    oCnx.Open("Data Source=:memory:")
    oCnx.Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "CRSegMgr80.sql")))
    oCnx.Execute(DadosERP)
    Return oCnx
  End Function

  ' Starts the manager as a program does; pSupervisor 0 is the supervisor.
  Public Function Inicia(ByVal pCnx As ADODB.Connection, ByVal pUsuario As String, ByVal pSupervisor As Short) As CRGerenciadorSeguranca
    Dim oSeg As New CRGerenciadorSeguranca
    oSeg.CR_BDConexao = pCnx
    oSeg.CR_BDClasse = 1
    oSeg.CR_UserID = pUsuario
    oSeg.CR_UserSupervisor = pSupervisor
    oSeg.CR_NroModulo = 1
    Assert.True(oSeg.CR_Inicializa())
    Return oSeg
  End Function

  ' What the action reported through CR_ExibeErros (standard error).
  Public Function Erros(ByVal pAcao As Action) As String
    Dim oAnterior As TextWriter = Console.Error
    Dim oSaida As New StringWriter
    Console.SetError(oSaida)
    Try
      pAcao()
    Finally
      Console.SetError(oAnterior)
    End Try
    Return oSaida.ToString()
  End Function

  ' Creates a user with an encrypted password.
  Public Function NovoUsuario(ByVal pCodigo As String, ByVal pSenha As String) As Usuario
    Dim oUsuario As New Usuario
    oUsuario.Codigo = pCodigo
    oUsuario.Nome = "Nome de " & pCodigo
    oUsuario.Senha = oUsuario.EncriptaSenha(pSenha)
    oUsuario.SenhaDataAlteracao = "01/12/2026"
    oUsuario.Inclui()
    Assert.Equal(0, oUsuario.Retorno)
    Return oUsuario
  End Function

  ' Creates a profile and links it to the user.
  Public Function NovoPerfil(ByVal pCodigo As String, ByVal pSupervisor As Short, ByVal pPrivilegios As String, Optional ByVal pUsuario As String = "") As Perfil
    Dim oPerfil As New Perfil
    oPerfil.Codigo = pCodigo
    oPerfil.Denominacao = "Perfil " & pCodigo
    oPerfil.Supervisor = pSupervisor
    oPerfil.Privilegios = pPrivilegios
    oPerfil.Salva(1)
    Assert.Equal(0, oPerfil.Retorno)
    If pUsuario <> "" Then
      Dim oUsuario As New Usuario
      oUsuario.IncluiPerfil(pUsuario, pCodigo)
      Assert.Equal(0, oUsuario.Retorno)
    End If
    Return oPerfil
  End Function

  ' The rows the query returns, one string a row with the columns joined by "|".
  Public Function Linhas(ByVal pCnx As ADODB.Connection, ByVal pSQL As String, ByVal ParamArray pColunas As String()) As List(Of String)
    Dim oLinhas As New List(Of String)
    Dim oRs As ADODB.Recordset = pCnx.Execute(pSQL)
    While Not oRs.EOF
      oLinhas.Add(String.Join("|", pColunas.Select(Function(c) "" & oRs(c).Value)))
      oRs.MoveNext()
    End While
    Return oLinhas
  End Function
End Module
