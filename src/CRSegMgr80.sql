-- Schema of the tables and columns that CRSegMgr80 reads and writes (SQLite).
-- Dates are kept as text 'yyyy-mm-dd'.
CREATE TABLE SIS_USUARIO (
  Codigo TEXT, Nome TEXT, Senha TEXT, SenhaTipoValidade INTEGER, SenhaPrazoValidade INTEGER,
  SenhaDataAlteracao TEXT, SenhaTrocaProxAcesso INTEGER, Situacao INTEGER,
  SenhaValidadeMinima INTEGER, TipoUsuario INTEGER, Email TEXT, AdmAtualizacoes INTEGER);
CREATE TABLE SIS_USUARIO_PERFIL (CodUsuario TEXT, CodPerfil TEXT);
CREATE TABLE SIS_USUARIO_HIST_SENHA (Codigo TEXT, DataAlteracao TEXT, SenhaAnterior TEXT);
CREATE TABLE SIS_ADMIN (UserID TEXT, Senha TEXT);
CREATE TABLE SIS_PERFIL (
  Codigo TEXT, Denominacao TEXT, Supervisor INTEGER, Privilegios TEXT, TipoPerfil INTEGER,
  Desabilitado INTEGER, Descricao TEXT, Descricao1 TEXT, Descricao2 TEXT, Descricao3 TEXT,
  Descricao4 TEXT, Descricao5 TEXT, Descricao6 TEXT, Descricao7 TEXT, Descricao8 TEXT,
  Descricao9 TEXT);
CREATE TABLE SIS_PERFIL_EMPRESA (CodPerfil TEXT, CodEmpresa TEXT);
CREATE TABLE SIS_PERFIL_FILIAL (CodPerfil TEXT, CodEmpresa TEXT, NroFilial INTEGER);
CREATE TABLE SIS_PERFIL_LOTACAO (CodPerfil TEXT, CodEmpresa TEXT, NroFilial INTEGER, CodLotacao TEXT);
CREATE TABLE SIS_PERFIL_MODULO (CodPerfil TEXT, NroModulo INTEGER);
CREATE TABLE SIS_PERFIL_RECURSO (CodPerfil TEXT, NroModulo INTEGER, CodRecurso TEXT, Privilegio TEXT);
CREATE TABLE SIS_PERFIL_TIPOPESSOA (CodPerfil TEXT, CodTipoPessoa TEXT);
CREATE TABLE SIS_PERFIL_CUSTOM (CodPerfil TEXT, NroModulo INTEGER, CodRecurso TEXT, Privilegio TEXT);
CREATE TABLE SIS_RECURSO_SISTEMA (
  NroModulo INTEGER, RootKey TEXT, ItemKey TEXT, Descricao TEXT, Indentacao INTEGER,
  NodoFolha INTEGER, TratamSeguranca INTEGER, PrivilegioPadrao TEXT, Opcional INTEGER,
  ItemID TEXT, CustomFlagID TEXT);
CREATE TABLE SIS_CUSTOMIZACAO (Modulo INTEGER, Identificacao TEXT, PrivilegiosPadrao TEXT);
CREATE TABLE EMPRESA (empCodEmpresa TEXT, empRazaoSocial TEXT);
CREATE TABLE FILIAL (filCodEmpresa TEXT, filNroFilial INTEGER, filNomeFilial TEXT);
CREATE TABLE LOTACAO (lotCodEmpresa TEXT, lotCodLotacao TEXT, lotDenominacao TEXT, lotHabilitado INTEGER);
CREATE TABLE EMPRESA_DESCRITOR (dcrCodEmpresa TEXT, dcrCodEmpLotac TEXT);
CREATE TABLE TIPO_PESSOA (tppCodTipoPessoa TEXT, tppDenominacao TEXT);
CREATE TABLE MATRICULA_EXTERNA (mteCodPessoa INTEGER, mteCodEmpresa TEXT, mteNroFilial INTEGER);
CREATE TABLE PESSOA_FUNC (pffCodPessoa INTEGER, pfuCodLotacao TEXT);
