Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VBLibrary

<ProgId("CRSegMgr80.CRGerenciadorSeguranca"),
 VB6Object("CRSegMgr80.CRGerenciadorSeguranca")> _
Public Class CRGerenciadorSeguranca
    Implements IDisposable

    Dim m_vEmpresa() As TD_vetEmpresa
    Dim m_vFilial() As TD_vetFilial
    Dim m_vLotacao() As TD_vetLotacao
    Dim m_vTipoPessoa() As TD_vetTipoPessoa

    Dim mRestrEmpresa As Short
    Dim mNroModulo As Short
    Dim mUsrCodigo As String
    Dim mUsrSupervisor As Short
    Dim mUsrPrivPerfil As String
    Dim mRetorno As Short

    Friend Structure TD_vetEmpresa
        Dim Codigo As String
        Dim LinkFil As Short
    End Structure
    Friend Structure TD_vetFilial
        Dim CodEmp As String
        Dim numero As Short
        Dim LinkLot As Short
        Dim Rlink As Short
    End Structure
    Friend Structure TD_vetLotacao
        Dim Codigo As String
        Dim Rlink As Short
    End Structure
    Friend Structure TD_vetTipoPessoa
        Dim Codigo As String
        Dim Rlink As Short
    End Structure

    '----------------------------------------------------------------
    ' Função: CR_BDClasse()
    '   Seta a classe de acesso ao BD
    '----------------------------------------------------------------
    Public WriteOnly Property CR_BDClasse() As Short
        Set(ByVal Value As Short)
            ' Classe de acesso ao BD
            giBDClasse = Value
        End Set
    End Property

    '----------------------------------------------------------------
    ' Função: CR_GetAcessoTipoPessoa()
    '   Checa se o usuário tem acesso ao tipo de pessoa
    '----------------------------------------------------------------
    Public Function CR_GetAcessoTipoPessoa(ByVal pTipoPessoa As String, ByVal pTipo As crEnumTipoRestricao) As Short
        On Error GoTo Erro_CR_GetAcessoTipoPessoa

        Dim i As Short

        CR_GetAcessoTipoPessoa = -1

        ' Verifica se não há erro durante a inicialização
        If Not gfInicializado Then
            i = oErro.CR_ExibeErros(1005, "", 16, "CRSegMgr: GetAcessoTipoPessoa", 1)
            Exit Function
        End If

        ' Verifica os parametros
        If pTipo < crEnumTipoRestricao.cr1RestricaoEmpresa And pTipo > crEnumTipoRestricao.cr3RestricaoLotacao Then
            i = oErro.CR_ExibeErros(1006, "", 16, "CRSegMgr: GetAcessoTipoPessoa", 1)
            Exit Function
        End If

        ' Verifica se o usuário possui as permissões de acordo com o tipo de pessoa
        If pTipo = crEnumTipoRestricao.cr2RestricaoFilial Or pTipo = crEnumTipoRestricao.cr3RestricaoLotacao Then
            For i = 0 To VB6ArrayMethods.UBound6(m_vTipoPessoa, 1)
                If m_vTipoPessoa(i).Codigo = pTipoPessoa Then
                    CR_GetAcessoTipoPessoa = 0
                    Exit Function
                End If
            Next
            Exit Function
        End If

        ' Informa ao usuário que ele possui acesso
        CR_GetAcessoTipoPessoa = 0

Sair_CR_GetAcessoTipoPessoa:
        Exit Function

Erro_CR_GetAcessoTipoPessoa:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: GetAcessoTipoPessoa", 0)
        Resume Sair_CR_GetAcessoTipoPessoa
    End Function

    '----------------------------------------------------------------
    ' Função: CR_Restricao()
    '   Retorna o tipo de permissão do usuário logado
    '----------------------------------------------------------------
    Public ReadOnly Property CR_Restricao() As Short
        Get
            CR_Restricao = mRestrEmpresa
        End Get
    End Property

    '----------------------------------------------------------------
    ' Função: CR_BDConexao()
    '   Seta ou retorna a conexão com o BD
    '----------------------------------------------------------------
    Public Property CR_BDConexao() As ADODB.Connection
        Get
            CR_BDConexao = goBDCnx
        End Get
        Set(ByVal Value As ADODB.Connection)
            ' Conexão com o BD
            goBDCnx = Value
        End Set
    End Property

    '----------------------------------------------------------------
    ' Função: CR_NroModulo()
    '   Seta ou retorna o número do módulo
    '----------------------------------------------------------------
    Public Property CR_NroModulo() As Short
        Get
            CR_NroModulo = mNroModulo
        End Get
        Set(ByVal Value As Short)
            mNroModulo = Value
        End Set
    End Property

    '----------------------------------------------------------------
    ' Função: CR_Retorno()
    '   Retorna o retorno de erro gerado em uma das funções, sub e atributos
    '----------------------------------------------------------------
    Public ReadOnly Property CR_Retorno() As Short
        Get
            CR_Retorno = mRetorno
        End Get
    End Property

    '----------------------------------------------------------------
    ' Função: CR_UserID()
    '   Seta o código do usuário
    '----------------------------------------------------------------
    Public WriteOnly Property CR_UserID() As String
        Set(ByVal Value As String)
            mUsrCodigo = UCase(Value)
        End Set
    End Property

    '----------------------------------------------------------------
    ' Função: CR_UserSupervisor()
    '   Seta se o usuário é supervisor
    '----------------------------------------------------------------
    Public WriteOnly Property CR_UserSupervisor() As Short
        Set(ByVal Value As Short)
            mUsrSupervisor = Value
        End Set
    End Property

    '----------------------------------------------------------------
    ' Função: CR_UserPrivPerfil()
    '   Seta os privilégios do perfil do usuário
    '----------------------------------------------------------------
    Public WriteOnly Property CR_UserPrivPerfil() As String
        Set(ByVal Value As String)
            mUsrPrivPerfil = Value
        End Set
    End Property

    '----------------------------------------------------------------
    ' Função: CR_NomePrivilegio()
    '   Retorna o nome do privilégio
    '----------------------------------------------------------------
    Public Function CR_NomePrivilegio(ByVal pPrivilegio As crEnumPrivilegios) As String
        If pPrivilegio = crEnumPrivilegios.cr1AcessoConsulta Then
            CR_NomePrivilegio = "Acesso/Consulta"
        ElseIf pPrivilegio = crEnumPrivilegios.cr2IncluiEdita Then
            CR_NomePrivilegio = "Inclusão/Alteração"
        ElseIf pPrivilegio = crEnumPrivilegios.cr3Exclui Then
            CR_NomePrivilegio = "Exclusão"
        ElseIf pPrivilegio = crEnumPrivilegios.cr4Executa Then
            CR_NomePrivilegio = "Execução"
        Else
            CR_NomePrivilegio = "<Desconhecido>"
        End If

    End Function

    '----------------------------------------------------------------
    ' Função: CR_UsuarioTemAcesso()
    '   Checa se o usuário tem acesso ao módulo
    '----------------------------------------------------------------
    Public Function CR_UsuarioTemAcesso(ByVal pUserID As String, ByVal pNroModulo As Short) As Short
        On Error GoTo Erro_CR_UsuarioTemAcesso

        Dim i As Short
        Dim sSQL As String
        Dim Rst As ADODB.Recordset

        sSQL = ""
        CR_UsuarioTemAcesso = 0

        ' Supervisor tem todos os acessos
        If mUsrSupervisor = 0 Then
            CR_UsuarioTemAcesso = 1
            Exit Function
        End If

        ' Em produção não deve acontecer esta condição
        ' Passou NroModulo = 0 = Módulos de Sistema
        If pNroModulo = 0 Then
            CR_UsuarioTemAcesso = 1
            Exit Function
        End If

        sSQL = "SELECT PM.NroModulo"
        sSQL = sSQL & " FROM SIS_PERFIL_MODULO PM, SIS_USUARIO_PERFIL UP"
        sSQL = sSQL & " WHERE PM.CodPerfil=UP.CodPerfil"
        sSQL = sSQL & " AND UP.CodUsuario=$["
        sSQL = sSQL & UCase(pUserID)
        sSQL = sSQL & "]"

        With oSql
            If Not .CR_Traduz(sSQL, False) Then
                i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: UsuarioTemAcesso", 0)
                CR_UsuarioTemAcesso = -1
                GoTo Sair_CR_UsuarioTemAcesso
            End If
            Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
        End With
        Do While Not Rst.EOF
            If Rst.Fields("NroModulo").Value = pNroModulo Then
                CR_UsuarioTemAcesso = 1
            End If
            Rst.MoveNext()
            VB6Methods.DoEvents6()
        Loop

Sair_CR_UsuarioTemAcesso:
        Rst = Nothing
        Exit Function

Erro_CR_UsuarioTemAcesso:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: UsuarioTemAcesso", 0)
        CR_UsuarioTemAcesso = -1
        Resume Sair_CR_UsuarioTemAcesso
    End Function

    '----------------------------------------------------------------
    ' Função: CR_GetPrivilegiosDoPerfil()
    '   Retorna os privilégios do perfil
    '----------------------------------------------------------------
    Public Function CR_GetPrivilegiosDoPerfil(ByVal pCodPerfil As String, ByRef rPrivilegios As String) As Boolean
        On Error GoTo Erro_CR_GetPrivilegiosDoPerfil

        Dim i As Short
        Dim sSQL As String
        Dim sPrivilegios As String
        Dim Rst As ADODB.Recordset

        sSQL = ""
        sPrivilegios = "0000"
        CR_GetPrivilegiosDoPerfil = False

        ' Verifica se não há erro durante a inicialização
        If Not gfInicializado Then
            i = oErro.CR_ExibeErros(1005, "", 16, "CRSegMgr: GetPrivilegioDoNivel", 1)
            GoTo Sair_CR_GetPrivilegiosDoPerfil
        End If

        sSQL = "SELECT P.Privilegios FROM SIS_PERFIL P"
        sSQL = sSQL & " WHERE P.Codigo=$["
        sSQL = sSQL & UCase(pCodPerfil)
        sSQL = sSQL & "]"
        With oSql
            If Not .CR_Traduz(sSQL, False) Then
                i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: GetPrivilegioDoNivel", 0)
                GoTo Sair_CR_GetPrivilegiosDoPerfil
            End If
            Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
        End With
        If Not Rst.EOF Then
            sPrivilegios = "" & Rst.Fields("Privilegios").Value
        End If
        CR_GetPrivilegiosDoPerfil = True

Sair_CR_GetPrivilegiosDoPerfil:
        If sPrivilegios = "" Then
            sPrivilegios = "0000"
        End If
        rPrivilegios = sPrivilegios
        Rst = Nothing
        Exit Function

Erro_CR_GetPrivilegiosDoPerfil:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: GetPrivilegioDoNivel", 0)
        CR_GetPrivilegiosDoPerfil = False
        Resume Sair_CR_GetPrivilegiosDoPerfil
    End Function

    '----------------------------------------------------------------
    ' Função: CR_Inicializa()
    '   Configura o ambiente inicial de acordo com os parametros do usuário
    '----------------------------------------------------------------
    Public Function CR_Inicializa() As Boolean
        On Error GoTo Erro_CR_Inicializa

        Dim sSQL As String
        Dim i, e, f, oldF As Short
        Dim Rst As ADODB.Recordset

        sSQL = ""
        CR_Inicializa = False

        '---------------------------------------------------------------------------------------
        '   Verifica a validade dos parametros fornecidos, conexão válidas?
        '---------------------------------------------------------------------------------------

        ' Verifica se a conecção no BD já foi definida
        If goBDCnx Is Nothing Then
            i = oErro.CR_ExibeErros(1002, "", 16, "CRSegMgr: Inicialização", 1)
            GoTo Sair_CR_Inicializa
        End If

        ' Verifica se a classe de acesso ao BD foi definida
        If giBDClasse = -1 Then
            i = oErro.CR_ExibeErros(1020, "", 16, "CRSegMgr: Inicialização", 1)
            GoTo Sair_CR_Inicializa
        End If

        ' Verifica se o ID do usuário foi definido
        If mUsrCodigo = "" Then
            i = oErro.CR_ExibeErros(1004, "", 16, "CRSegMgr: Inicialização", 1)
            GoTo Sair_CR_Inicializa
        End If

        ' Verifica se o supervisor foi definido
        If mUsrSupervisor = -1 Then
            i = oErro.CR_ExibeErros(1008, "", 16, "CRSegMgr: Inicialização", 1)
            GoTo Sair_CR_Inicializa
        End If

        '---------------------------------------------------------------------------------------
        '   Carrega para memória as opções de acesso do usuário
        '---------------------------------------------------------------------------------------
        With oSql
            .CR_DBClasse = giBDClasse
            .CR_DBEsquema = ""
        End With
        ' Informa a variável global que o modulo é inicializado
        gsUserID = mUsrCodigo
        giSupervisor = mUsrSupervisor

        ReDim m_vEmpresa(0)
        ReDim m_vFilial(0)
        ReDim m_vLotacao(0)
        ReDim m_vTipoPessoa(0)
        m_vEmpresa(0).Codigo = ""             ' Código da empresa
        m_vEmpresa(0).LinkFil = -1            ' Filial
        ' Caso o usuário seja o Supervisor
        If giSupervisor = 0 Then
            ' Carrega todas as empresas
            sSQL = "SELECT empCodEmpresa FROM EMPRESA"
            sSQL = sSQL & " ORDER BY empCodEmpresa"
            With oSql
                If Not .CR_Traduz(sSQL, False) Then
                    i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: Inicialização", 0)
                    GoTo Sair_CR_Inicializa
                End If
                Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
            End With
            f = 0
            Do While Not Rst.EOF
                ReDim Preserve m_vEmpresa(f)
                m_vEmpresa(f).Codigo = Rst.Fields("EmpCodEmpresa").Value
                m_vEmpresa(f).LinkFil = -1
                f = f + 1
                Rst.MoveNext()
                VB6Methods.DoEvents6()
            Loop

            ' Informa a variável global que o módulo é inicializado
            gfInicializado = True

            ' Se for supervisor não há restrição por Empresa filial ou Lotação
            mRestrEmpresa = 0
            CR_Inicializa = True
            GoTo Sair_CR_Inicializa
        End If

        ' Se chegou aqui não é supervisor

        ' Carrega as empresas que o Usuário tem permissão
        sSQL = "SELECT DISTINCT PE.CodEmpresa "
        sSQL = sSQL & " FROM SIS_PERFIL_EMPRESA PE"
        sSQL = sSQL & " WHERE PE.CodPerfil IN"
        sSQL = sSQL & " (SELECT UP.CodPerfil "
        sSQL = sSQL & " FROM  SIS_USUARIO_PERFIL UP"
        sSQL = sSQL & " WHERE UP.CodUsuario=$["
        sSQL = sSQL & mUsrCodigo
        sSQL = sSQL & "]"
        sSQL = sSQL & ") ORDER BY PE.CodEmpresa"
        With oSql
            If Not .CR_Traduz(sSQL, False) Then
                i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: Inicialização", 0)
                GoTo Sair_CR_Inicializa
            End If
            Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
        End With
        f = 0
        Do While Not Rst.EOF
            ReDim Preserve m_vEmpresa(f)
            m_vEmpresa(f).Codigo = Rst.Fields("CodEmpresa").Value
            m_vEmpresa(f).LinkFil = -1
            f = f + 1
            Rst.MoveNext()
            VB6Methods.DoEvents6()
        Loop

        '-------------------------------------
        ' Carrega as filiais que podem ser acessadas
        '-------------------------------------
        f = 0
        For e = 0 To VB6ArrayMethods.UBound6(m_vEmpresa, 1)
            sSQL = "SELECT DISTINCT PF.NroFilial "
            sSQL = sSQL & " FROM SIS_PERFIL_FILIAL PF"
            sSQL = sSQL & " WHERE PF.CodEmpresa=$["
            sSQL = sSQL & m_vEmpresa(e).Codigo
            sSQL = sSQL & "]"
            sSQL = sSQL & " AND PF.CodPerfil IN"
            sSQL = sSQL & " (SELECT UP.CodPerfil "
            sSQL = sSQL & " FROM  SIS_USUARIO_PERFIL UP"
            sSQL = sSQL & " WHERE UP.CodUsuario=$["
            sSQL = sSQL & mUsrCodigo
            sSQL = sSQL & "]"
            sSQL = sSQL & ") ORDER BY PF.NroFilial"
            With oSql
                If Not .CR_Traduz(sSQL, False) Then
                    i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: Inicialização", 0)
                    GoTo Sair_CR_Inicializa
                End If
                Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
            End With
            If Not Rst.EOF Then
                m_vEmpresa(e).LinkFil = f
                oldF = -1
                Do While Not Rst.EOF
                    ReDim Preserve m_vFilial(f)
                    m_vFilial(f).CodEmp = m_vEmpresa(e).Codigo
                    m_vFilial(f).numero = Rst.Fields("NroFilial").Value
                    m_vFilial(f).LinkLot = -1
                    m_vFilial(f).Rlink = -1
                    If oldF > -1 Then
                        m_vFilial(oldF).Rlink = f
                    End If
                    oldF = f
                    f = f + 1
                    Rst.MoveNext()
                    VB6Methods.DoEvents6()
                Loop
            End If
        Next

        '-------------------------------------
        ' Carrega as lotações que podem ser acessadas
        '-------------------------------------
        f = 0
        For e = 0 To VB6ArrayMethods.UBound6(m_vFilial, 1)
            sSQL = "SELECT DISTINCT PL.CodLotacao "
            sSQL = sSQL & " FROM SIS_PERFIL_LOTACAO PL"
            sSQL = sSQL & " WHERE CodEmpresa=$["
            sSQL = sSQL & m_vFilial(e).CodEmp
            sSQL = sSQL & "]"
            sSQL = sSQL & " AND NroFilial=%"
            sSQL = sSQL & CStr(m_vFilial(e).numero)
            sSQL = sSQL & " AND PL.CodPerfil IN"
            sSQL = sSQL & " (SELECT UP.CodPerfil "
            sSQL = sSQL & " FROM  SIS_USUARIO_PERFIL UP"
            sSQL = sSQL & " WHERE UP.CodUsuario=$["
            sSQL = sSQL & mUsrCodigo
            sSQL = sSQL & "]"
            sSQL = sSQL & ") ORDER BY PL.CodLotacao"
            With oSql
                If Not .CR_Traduz(sSQL, False) Then
                    i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: Inicialização", 0)
                    GoTo Sair_CR_Inicializa
                End If
                Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
            End With
            If Not Rst.EOF Then
                m_vFilial(e).LinkLot = f
                oldF = -1
                Do While Not Rst.EOF
                    ReDim Preserve m_vLotacao(f)
                    m_vLotacao(f).Codigo = Rst.Fields("CodLotacao").Value
                    m_vLotacao(f).Rlink = -1
                    If oldF > -1 Then
                        m_vLotacao(oldF).Rlink = f
                    End If
                    oldF = f
                    f = f + 1
                    Rst.MoveNext()
                Loop
            End If
        Next

        sSQL = "SELECT COUNT(empCodEmpresa) as C FROM EMPRESA"
        With oSql
            If Not .CR_Traduz(sSQL, False) Then
                i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: Inicialização", 0)
                GoTo Sair_CR_Inicializa
            End If
            Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
        End With
        e = 0 & Rst.Fields("c").Value

        ' Tipo de Acesso por Empresa
        If e = (VB6ArrayMethods.UBound6(m_vEmpresa, 1) + 1) Then
            ' Nenhum tipo de restrição
            mRestrEmpresa = 0
        Else
            ' Restrito por Empresa Filial
            mRestrEmpresa = 1
        End If

        ' Caso o usuário tenha acesso a uma filial (Restrição por Empresa Filial)
        If m_vFilial(0).numero <> 0 Then
            ' Restrito por Empresa Filial
            mRestrEmpresa = 2
        End If
        ' Caso o usuário tenha permissão de acesso a uma lotação (Restrição por Empresa Filial Lotação)
        If m_vLotacao(0).Codigo <> "" Then
            ' Restrito por Empresa Filial Lotação
            mRestrEmpresa = 3
        End If

        ' Se tem restrição por filial, faz as verificações dos tipos de pessoa que ele pode acessar
        If mRestrEmpresa = 2 Or mRestrEmpresa = 3 Then
            ' Carrega todas os tipos de pessoa do perfil do usuário
            sSQL = "SELECT DISTINCT PTP.CodTipoPessoa  "
            sSQL = sSQL & " FROM SIS_PERFIL_TIPOPESSOA PTP"
            sSQL = sSQL & " WHERE PTP.CodPerfil IN"
            sSQL = sSQL & " (SELECT UP.CodPerfil "
            sSQL = sSQL & " FROM  SIS_USUARIO_PERFIL UP"
            sSQL = sSQL & " WHERE UP.CodUsuario=$["
            sSQL = sSQL & mUsrCodigo
            sSQL = sSQL & "]"
            sSQL = sSQL & ") ORDER BY PTP.CodTipoPessoa"
            With oSql
                If Not .CR_Traduz(sSQL, False) Then
                    i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: Inicialização", 0)
                    GoTo Sair_CR_Inicializa
                End If
                Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
            End With
            f = 0
            Do While Not Rst.EOF
                ReDim Preserve m_vTipoPessoa(f)
                m_vTipoPessoa(f).Codigo = Rst.Fields("CodTipoPessoa").Value
                m_vTipoPessoa(f).Rlink = -1
                f = f + 1
                Rst.MoveNext()
                VB6Methods.DoEvents6()
            Loop
        End If

        ' Informa a variável global que o modulo é inicializado
        gfInicializado = True

        CR_Inicializa = True

Sair_CR_Inicializa:
        Rst = Nothing
        Exit Function

Erro_CR_Inicializa:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: Inicialização", 0)
        gfInicializado = False
        Resume Sair_CR_Inicializa

    End Function

    '----------------------------------------------------------------
    ' Função: CR_TipoRestricao()
    '   Retorna o tipo de restrição de acesso do usuário
    '   Retorno: -1..3
    '         -1  = Erro
    '          0  = Não ne cessita de restrição
    '          1  = Restrito por empresa
    '          2  = Restrito por empresa/filial
    '          3  = Restritor por empresa/filial/lotação
    '----------------------------------------------------------------
    Public Function CR_TipoRestricao(ByVal pEmp As String) As Short
        On Error GoTo Erro_CR_TipoRestricao

        Dim e, f, i As Short

        CR_TipoRestricao = -1

        ' Verifica se não há erro durante a inicialização
        If Not gfInicializado Then
            i = oErro.CR_ExibeErros(1005, "", 16, "CRSegMgr: TipoRestricao", 1)
            Exit Function
        End If

        ' Inicializa retorno de erro como "Não tem restrição"
        CR_TipoRestricao = 0

        ' Caso o usuário seja o Supervisor
        If mUsrSupervisor = 0 Or mUsrSupervisor = -1 Then
            Exit Function
        End If

        ' Verifica se o usuário possui permissões para acessar a empresa
        For e = 0 To VB6ArrayMethods.UBound6(m_vEmpresa, 1)
            If m_vEmpresa(e).Codigo = pEmp Then
                'É restrito por filial?
                If m_vEmpresa(e).LinkFil = -1 Then
                    ' Se não tem filiais na Empresa, não há restrição
                    Exit Function
                End If

                ' Restrito por Empresa\Filial
                CR_TipoRestricao = 2

                ' Verifica se usuário possui permissões para acessar lotação
                For f = 0 To VB6ArrayMethods.UBound6(m_vFilial, 1)
                    If m_vFilial(f).CodEmp = pEmp AndAlso m_vFilial(f).LinkLot <> -1 Then
                        ' Restrito por Empresa\Lotação
                        CR_TipoRestricao = 3
                        Exit Function
                    End If
                Next
                Exit Function
            End If
        Next

Sair_CR_TipoRestricao:
        Exit Function

Erro_CR_TipoRestricao:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: TipoRestricao", 0)
        CR_TipoRestricao = -1
        Resume Sair_CR_TipoRestricao
    End Function

    '----------------------------------------------------------------
    ' Função: CR_GetStrRestricao()
    '   Retorna a string com as empresas/filiais/lotações
    '----------------------------------------------------------------
    Public Function CR_GetStrRestricao(ByVal pEmp As String, ByVal pFil As Short, ByVal pTipo As crEnumTipoRestricao) As String
        On Error GoTo Erro_CR_GetStrRestricao

        Dim e, i, f As Short
        Dim mLista As String
        Dim mSeparador As String

        mLista = ""
        mSeparador = ""

        CR_GetStrRestricao = ""

        ' Verifica se não há erro durante a inicialização
        If Not gfInicializado Then
            i = oErro.CR_ExibeErros(1005, "", 16, "CRSegMgr: GetStrRestricao", 1)
            Exit Function
        End If

        ' Verifica se o usuário é um supervisor
        If mUsrSupervisor = 0 Or mUsrSupervisor = -1 Then
            mLista = ""
            For e = 0 To VB6ArrayMethods.UBound6(m_vEmpresa, 1)
                mLista = mLista & mSeparador & m_vEmpresa(e).Codigo
                mSeparador = ","
            Next
            CR_GetStrRestricao = mLista
            Exit Function
        End If

        ' Verifica se o usuário tem permissões para acessar todas as empresas
        If pTipo = crEnumTipoRestricao.cr1RestricaoEmpresa Then
            mLista = ""
            For e = 0 To VB6ArrayMethods.UBound6(m_vEmpresa, 1)
                mLista = mLista & mSeparador & m_vEmpresa(e).Codigo
                mSeparador = ","
            Next
            CR_GetStrRestricao = mLista
            Exit Function
        End If

        ' Verifica se o usuário tem permissões para acessar a empresa
        If pTipo = crEnumTipoRestricao.cr2RestricaoFilial Then
            mLista = ""
            For e = 0 To VB6ArrayMethods.UBound6(m_vEmpresa, 1)
                If m_vEmpresa(e).Codigo = pEmp Then
                    mSeparador = ""
                    f = m_vEmpresa(e).LinkFil
                    While f <> -1
                        mLista = mLista & mSeparador & CStr(m_vFilial(f).numero)
                        mSeparador = ","
                        f = m_vFilial(f).Rlink
                    End While
                    'Encontrado
                    Exit For
                End If
            Next
            CR_GetStrRestricao = mLista
            Exit Function
        End If

        ' Verifica se o usuário tem permissões para acessar a lotação
        If pTipo = crEnumTipoRestricao.cr3RestricaoLotacao Then
            For e = 0 To VB6ArrayMethods.UBound6(m_vFilial, 1)
                If m_vFilial(e).CodEmp = pEmp And m_vFilial(e).numero = pFil Then
                    mSeparador = ""
                    f = m_vFilial(e).LinkLot
                    While f <> -1
                        mLista = mLista & mSeparador & m_vLotacao(f).Codigo
                        mSeparador = ","
                        f = m_vLotacao(f).Rlink
                    End While
                    'Encontrado
                    Exit For
                End If
            Next
            CR_GetStrRestricao = mLista
            Exit Function
        End If

        ' Não está sendo usado o parametro, então retorna nulo
        CR_GetStrRestricao = ""

Sair_CR_GetStrRestricao:
        Exit Function

Erro_CR_GetStrRestricao:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: GetStrRestricao", 0)
        Resume Sair_CR_GetStrRestricao
    End Function

    '----------------------------------------------------------------
    ' Função: CR_GetAcesso()
    '   Checa se o usuário tem acesso a determinada empresa
    '----------------------------------------------------------------
    Public Function CR_GetAcesso(ByVal pEmp As String, ByVal pFilial As Short, ByVal PCodLotacao As String, ByVal pTipo As crEnumTipoRestricao) As Short
        On Error GoTo Erro_CR_GetAcesso

        Dim f, i, L As Short

        CR_GetAcesso = -1

        ' Verifica se não há erro durante a inicialização
        If Not gfInicializado Then
            i = oErro.CR_ExibeErros(1005, "", 16, "CRSegMgr: GetAcesso", 1)
            Exit Function
        End If

        ' Verifica os parametros
        If pTipo < crEnumTipoRestricao.cr1RestricaoEmpresa And pTipo > crEnumTipoRestricao.cr3RestricaoLotacao Then
            i = oErro.CR_ExibeErros(1006, "", 16, "CRSegMgr: GetAcesso", 1)
            Exit Function
        End If

        ' Verifica se o usuário tem permissões para acessar empresa
        If pTipo = crEnumTipoRestricao.cr1RestricaoEmpresa Then
            CR_GetAcesso = 1
            For f = 0 To VB6ArrayMethods.UBound6(m_vEmpresa, 1)
                ' Verifica se existe permissão de acesso a empresa
                If m_vEmpresa(f).Codigo = pEmp Then
                    CR_GetAcesso = 0
                    Exit Function
                End If
            Next
            Exit Function
        End If

        ' Verifica se o usuário tem permissões para acessar filial
        If pTipo = crEnumTipoRestricao.cr2RestricaoFilial Then
            CR_GetAcesso = 1
            For f = 0 To VB6ArrayMethods.UBound6(m_vFilial, 1)
                ' Verifica se existe permissão de acesso a empresa filial
                If m_vFilial(f).CodEmp = pEmp And m_vFilial(f).numero = pFilial Then
                    CR_GetAcesso = 0
                    Exit Function
                End If
            Next
            Exit Function
        End If

        ' Verifica se o usuário tem permissões para acessar lotação
        If pTipo = crEnumTipoRestricao.cr3RestricaoLotacao Then
            CR_GetAcesso = 1
            For f = 0 To VB6ArrayMethods.UBound6(m_vFilial, 1)
                If m_vFilial(f).CodEmp = pEmp And m_vFilial(f).numero = pFilial Then
                    L = m_vFilial(f).LinkLot
                    Do While L <> -1
                        If m_vLotacao(L).Codigo = PCodLotacao Then
                            ' Encontrado
                            CR_GetAcesso = 0
                            Exit Function
                        End If
                        L = m_vLotacao(L).Rlink
                    Loop
                    Exit Function
                End If
            Next
            Exit Function
        End If
        ' Informa ao usuário que ele possui acesso
        CR_GetAcesso = 0

Sair_CR_GetAcesso:
        Exit Function

Erro_CR_GetAcesso:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: GetAcesso", 0)
        Resume Sair_CR_GetAcesso

    End Function

    '----------------------------------------------------------------
    ' Função: CR_GetSqlAplRestricao()
    '   Retorna a string do SQL com as restrições de acordo com o perfil
    '   do usuário. Será utilizado no select para aplicações
    '----------------------------------------------------------------
    Public Function CR_GetSqlAplRestricao(ByVal pEmp As String, ByVal pTxFilial As String, ByVal pTxLotacao As String, ByVal pTipo As crEnumTipoRestricao) As String
        On Error GoTo Erro_CR_GetSqlAplRestricao

        Dim e, i, oldLot As Short
        Dim mSqlEst As String
        Dim mSeparador As String
        CR_GetSqlAplRestricao = ""
        mSqlEst = ""
        mSeparador = ""

        ' Verifica se não há erro durante a inicialização
        If Not gfInicializado Then
            i = oErro.CR_ExibeErros(1005, "", 16, "CRSegMgr: GetSqlAplRestricao", 1)
            Exit Function
        End If

        mSqlEst = ""

        'Caso o usuario tenha somente acesso/consulta
        '
        ' O seguinte codigo itera sobre todas as empresa/filiais que o usuario
        ' pode acessar, caso encontre a empresa passada, crie o trech "AND (FILIAL_PEDIDO = 1 OR FILIAL_PEDIDO = 2)"
        '
        If pTipo = crEnumTipoRestricao.cr2RestricaoFilial Then
            mSqlEst = ""
            For e = 0 To VB6ArrayMethods.UBound6(m_vEmpresa, 1)
                If m_vEmpresa(e).Codigo = pEmp Then
                    oldLot = m_vEmpresa(e).LinkFil

                    ' Itera sobre todas as filiais da empresa
                    '
                    While oldLot <> -1

                        ' Verifica se o filtro ja foi iniciado
                        If mSqlEst = "" Then
                            mSqlEst = " AND ("
                        Else
                            mSqlEst = mSqlEst & " OR "
                        End If

                        ' Adiciona na string a filial pedido
                        mSqlEst = mSqlEst & pTxFilial & " = "
                        mSqlEst = mSqlEst & mSeparador & CStr(m_vFilial(oldLot).numero)
                        oldLot = m_vFilial(oldLot).Rlink
                    End While
                    mSqlEst = mSqlEst & ")"
                    Exit For
                End If
                VB6Methods.DoEvents6()
            Next

        '
        ' O seguinte codigo itera sobre todas as empresa/filiais/lotacao que o usuario
        ' pode acessar, caso encontre a empresa passada, e lotações para tal, crie no
        ' Sql que for retornado, a clausula "AND (FILIAL = 1 AND LOTACAO = 'X' OR LOTACAO = Y')
        '
        ElseIf pTipo = crEnumTipoRestricao.cr3RestricaoLotacao Then
            mSeparador = ""
            mSqlEst = ""
            For e = 0 To VB6ArrayMethods.UBound6(m_vFilial, 1)
                If m_vFilial(e).CodEmp = pEmp And Not (m_vFilial(e).LinkLot = -1) Then
                    oldLot = m_vFilial(e).LinkLot
                    'Verifica se o filtro ja foi iniciado
                    '
                    While oldLot <> -1

                        ' Verifica se o SQL ja começou a ser montado
                        If mSqlEst = "" Then
                            mSqlEst = " AND ("
                        Else
                            mSqlEst = mSqlEst & " OR "
                        End If

                        ' Monta o SQL Incluindo filial e lotação
                        mSqlEst = mSqlEst & "(" & pTxFilial & " = " & CStr(m_vFilial(e).numero)
                        mSqlEst = mSqlEst & " AND " & pTxLotacao & " = "
                        mSqlEst = mSqlEst & "'" & m_vLotacao(oldLot).Codigo & "')"
                        oldLot = m_vLotacao(oldLot).Rlink
                    End While
                End If
            Next
            mSqlEst = mSqlEst & ")"
        End If

        ' Limita o perfil do usuario se o campo direcionador existir
        If pTipo = crEnumTipoRestricao.cr2RestricaoFilial Or pTipo = crEnumTipoRestricao.cr3RestricaoLotacao Then

            ' Verifica se a tabela direcionadora é a Contrato(FICHAFINANC_HEADER)
            If UCase(pTxFilial) = "FIHNROFILIAL" Then
                ' Sim
                mSqlEst = mSqlEst & " AND (FIHTIPOPESSOA = "
            Else
                ' Não
                ' Em 12/04/2001  - Problema da Regra de Associação
                mSqlEst = mSqlEst & " AND (PESTIPOPESSOA = "
            End If

            mSeparador = ""

            ' Itera em todas as possíveis tipo de pessoa do perfil do usuario
            For e = 0 To VB6ArrayMethods.UBound6(m_vTipoPessoa, 1)
                If m_vTipoPessoa(e).Codigo <> "" Then
                    mSqlEst = mSqlEst & mSeparador & "'" & m_vTipoPessoa(e).Codigo & "'"

                    ' Verifica se a tabela direcionadora é a Contrato(FICHAFINANC_HEADER)
                    If UCase(pTxFilial) = "FIHNROFILIAL" Then
                        '.Contrato
                        mSeparador = " OR FIHTIPOPESSOA = "
                    Else
                        '.Pessoa
                        mSeparador = " OR PESTIPOPESSOA = "
                    End If
                End If
            Next
            mSqlEst = mSqlEst & ")"
        End If

        CR_GetSqlAplRestricao = mSqlEst

Sair_CR_GetSqlAplRestricao:
        Exit Function

Erro_CR_GetSqlAplRestricao:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: GetSqlAplRestricao", 0)
        Resume Sair_CR_GetSqlAplRestricao

    End Function

    '----------------------------------------------------------------
    ' Função: CR_GetSqlRelRestricao()
    '   Retorna a string do SQL com as restrições de acordo com o perfil
    '   do usuário. Será utilizado no select do Crystal Reports
    '----------------------------------------------------------------
    Public Function CR_GetSqlRelRestricao(ByVal pEmp As String, ByVal pTxFilial As String, ByVal pTxLotacao As String, ByVal pTipo As crEnumTipoRestricao) As String
        On Error GoTo Erro_CR_GetSqlRelRestricao

        Dim e, i, f As Short
        Dim mSqlEst As String
        Dim mSeparador As String
        CR_GetSqlRelRestricao = ""
        mSqlEst = ""
        mSeparador = ""

        ' Verifica se não há erro durante a inicialização
        If Not gfInicializado Then
            i = oErro.CR_ExibeErros(1005, "", 16, "CRSegMgr: GetSqlRelRestricao", 1)
            Exit Function
        End If

        mSqlEst = ""

        'Caso o usuario tenha somente acesso/consulta
        '
        ' O seguinte codigo itera sobre todas as empresa/filiais que o usuario
        ' pode acessar, caso encontre a empresa passada, crie o trech "AND ({TABELA.filial} IN [1,2])"
        '
        If pTipo = crEnumTipoRestricao.cr2RestricaoFilial Then

            mSqlEst = ""

            ' Itera na matriz de empresas do usuario conectado
            '
            For e = 0 To VB6ArrayMethods.UBound6(m_vEmpresa, 1)

                ' Verifica se existe acesso a empresa passada na demonstração
                '
                If m_vEmpresa(e).Codigo = pEmp Then
                    mSeparador = ""

                    ' Cria a string montando com o nome da tabela passada na funcao pTxFilial
                    '
                    mSqlEst = " AND " & pTxFilial & " IN ["    ' "AND ([TABELA.Filial] IN ["

                    ' Caso alguma empresa tenha filiais com acesso ela vem com a0
                    '
                    f = m_vEmpresa(e).LinkFil
                    While f <> -1

                        ' Dentro de longos testes. Foi definido a separação por VIRGULA, porem FDO carrega do
                        ' banco com ; por padrao, e nem ao menos foi retirado o FDO de algumas DLL´s.
                        '
                        mSqlEst = mSqlEst & mSeparador & CStr(m_vFilial(f).numero)
                        mSeparador = ","        ' Lê se que isso tem que ser incluso no arquivo de confg
                        f = m_vFilial(f).Rlink

                    End While
                    mSqlEst = mSqlEst & "]"
                    ' Simplifica execução do for. Criando assim uma espécie de WHILE 0 = 1
                    '
                    Exit For

                End If

            Next e

        ElseIf pTipo = crEnumTipoRestricao.cr3RestricaoLotacao Then

            mSeparador = ""
            mSqlEst = ""

            ' Itera para cada empresa do usuario logado.
            '
            For e = 0 To VB6ArrayMethods.UBound6(m_vFilial, 1)

                ' Se o codigo passado existir no array itera no proximo laço
                '
                If m_vFilial(e).CodEmp = pEmp And Not (m_vFilial(e).LinkLot = -1) Then

                    ' Verifica se o filtro ja foi iniciado
                    '
                    If mSeparador = "" Then
                        mSqlEst = " AND ("
                    Else
                        mSqlEst = mSqlEst & " OR "
                        mSeparador = ""
                    End If

                    ' Monta o SQL Incluindo filial e Lotacao que o usuario tem acesso

                    mSqlEst = mSqlEst & "(" & pTxFilial & " = " & CStr(m_vFilial(e).numero)
                    ' {TABELA.FILIAL} = 1
                    mSqlEst = mSqlEst & " AND " & pTxLotacao & " IN ["
                    ' Lotação que da qual o usuario tem acesso
                    f = m_vFilial(e).LinkLot
                    While f <> -1
                        mSqlEst = mSqlEst & mSeparador & "'" & m_vLotacao(f).Codigo & "'"
                        mSeparador = ","
                        f = m_vLotacao(f).Rlink
                    End While
                    mSqlEst = mSqlEst & "])"
                End If
            Next e
            mSqlEst = mSqlEst & ")"

        End If

        ' Caso exista algum tipo de restrição limita o perfil de pessoa
        '
        If pTipo = crEnumTipoRestricao.cr2RestricaoFilial _
                Or pTipo = crEnumTipoRestricao.cr3RestricaoLotacao Then

            ' Verifica se a tabela direcionadora é a Contrato(FICHAFINANC_HEADER)
            If UCase(pTxFilial) = "{FICHAFINANC_HEADER.FIHNROFILIAL}" Then
                ' Sim
                mSqlEst = mSqlEst & " AND {FICHAFINANC_HEADER.FIHTIPOPESSOA} IN ["
            Else
                ' Não
                ' Em 12/04/2001  - Problema da Regra de Associação
                mSqlEst = mSqlEst & " AND {PESSOA_PESS.PESTIPOPESSOA} IN ["
            End If

            mSeparador = ""

            ' Itera em todas as possíveis tipo de pessoa que o usuario pode acessar
            ' e cria as restrições no sql conforme o perfil.
            '
            For e = 0 To VB6ArrayMethods.UBound6(m_vTipoPessoa, 1)
                If m_vTipoPessoa(e).Codigo <> "" Then
                    mSqlEst = mSqlEst & mSeparador & "'" & m_vTipoPessoa(e).Codigo & "'"
                    mSeparador = ","
                End If
            Next
            mSqlEst = mSqlEst & "]"
        End If

        CR_GetSqlRelRestricao = mSqlEst

Sair_CR_GetSqlRelRestricao:
        Exit Function

Erro_CR_GetSqlRelRestricao:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: GetSqlRelRestricao", 0)
        Resume Sair_CR_GetSqlRelRestricao

    End Function

    '----------------------------------------------------------------
    ' Função: CR_GetAcessoPessoa()
    '   Checa se o usuário tem acesso a determinada pessoa
    '----------------------------------------------------------------
    Public Function CR_GetAcessoPessoa(ByVal pTipo As crEnumTipoRestricao, ByVal pCodPessoa As Integer) As Short
        On Error GoTo Erro_CR_GetAcessoPessoa

        Dim i As Short
        Dim sSQL As String
        Dim Rst As ADODB.Recordset

        ' Inicia o código na forma pessimista
        sSQL = ""

        CR_GetAcessoPessoa = 0

        ' Monta o SQL da matricula externa
        If pTipo <> 0 Then
            sSQL = "SELECT ME.*,PFU.pfuCodLotacao"
            sSQL = sSQL & " FROM MATRICULA_EXTERNA ME,PESSOA_FUNC PFU"
            sSQL = sSQL & " WHERE ME.mteCodPessoa=PFU.pffCodPessoa"
            sSQL = sSQL & " AND ME.mteCodPessoa=%" & CStr(pCodPessoa)

            With oSql
                If Not .CR_Traduz(sSQL, False) Then
                    i = oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "CRSegMgr: GetAcessoPessoa", 0)
                    GoTo Sair_CR_GetAcessoPessoa
                End If
                Rst = goBDCnx.Execute(.CR_SQLGerado, , 0)
            End With

            ' Se não foi definido uma matricula externa
            ' Em 12/12/2001 - Preparando para a gestão de segurança
            ' por instituição (COD_EMPRESA).
            If Not Rst.EOF Then
                CR_GetAcessoPessoa = CR_GetAcesso(Rst.Fields("mteCodEmpresa").Value, Rst.Fields("mteNroFilial").Value, Rst.Fields("pfuCodLotacao").Value, pTipo)
            Else
                CR_GetAcessoPessoa = 1
            End If
        End If

        ' Se é tudo como eu imagino, terminou.
Sair_CR_GetAcessoPessoa:
        Rst = Nothing
        Exit Function

Erro_CR_GetAcessoPessoa:
        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "CRSegMgr: GetAcessoPessoa", 0)
        CR_GetAcessoPessoa = -1
        Resume Sair_CR_GetAcessoPessoa
    End Function

    '----------------------------------------------------------------
    ' Função: CR_ValidaPrivilegioUsuario()
    '   Valida se o privilegio passado esta valido
    '   pUsrPriv são os 4 bytes do perfil do usuario
    '----------------------------------------------------------------
    Public Function CR_ValidaPrivilegioUsuario(ByVal pUsrPriv As String, ByVal pOper As crEnumPrivilegios) As Boolean
        On Error Resume Next
        Dim sUsrPriv As String

        sUsrPriv = ""

        CR_ValidaPrivilegioUsuario = True

        'valida o suporte
        If mUsrSupervisor = 0 Then
            Exit Function
        End If

        'Checa Operação
        If pOper < crEnumPrivilegios.cr1AcessoConsulta Or pOper > crEnumPrivilegios.cr4Executa Then
            CR_ValidaPrivilegioUsuario = False
            Exit Function
        End If
        If pUsrPriv = "*" Or pUsrPriv = "**" Then
            CR_ValidaPrivilegioUsuario = False
            Exit Function
        End If

        sUsrPriv = pUsrPriv

        ' Se não for passado o privilégio do usuário pega privilégio do perfil
        If Trim(sUsrPriv) = "" Then
            sUsrPriv = mUsrPrivPerfil
        End If

        If VB6Methods.Len6(Trim(sUsrPriv)) < 4 Then
            sUsrPriv = sUsrPriv & VB6Methods.String6((4 - VB6Methods.Len6(Trim(sUsrPriv))), "0")
        End If

        ' caso seja zero (sem direito de acesso), sai da função.
        If Mid(sUsrPriv, pOper, 1) = "0" Then
            CR_ValidaPrivilegioUsuario = False
        End If
        ' Retorna verdadeiro, usuário com o privilégio escolhido.
        Exit Function
    End Function

    '----------------------------------------------------------------
    ' Função: CR_LoginDicionario()
    '   Valida o usuário e a senha no dicionário
    '----------------------------------------------------------------
    Public Function CR_LoginDicionario(ByVal pUsrID As String, ByVal pUsrPWD As String) As Boolean
        On Error GoTo TratarErro

        Dim i As Short
        Dim sCriptografada As String
        Dim sSQL As String
        Dim oUsuario As Usuario

        sSQL = ""
        CR_LoginDicionario = False

        ' Objeto de Erros
        ' 14/03/2001 - Será utilizado a mesma instâcia de CRErro no Programa
        '
        If Not gfInicializado Then
            i = oErro.CR_ExibeErros(1005, "", 16, "SegMgr: LoginDicionario", 1)
            Exit Function
        End If

        oUsuario = New Usuario

        ' Criptografa a senha para efetuar a comparação
        If oUsuario.ChecaSenha(pUsrPWD) Then

            oUsuario.Codigo = pUsrID
            oUsuario.Busca(False)

            ' ERRO AO TENTAR INICIALIZAR O SEGURANCA
            If oUsuario.Retorno > 0 Then
                i = oErro.CR_ExibeErros(1047, "", 16, "SegMgr: LoginDicionario", 1)
                Exit Function
            ElseIf oUsuario.Retorno = -1 Then
                Exit Function
            End If

            sCriptografada = oUsuario.EncriptaSenha(pUsrPWD)

            If oUsuario.ComparaSenhas(oUsuario.Senha, sCriptografada, 0) Then
                oUsuario = Nothing
                CR_LoginDicionario = True
            Else
                Exit Function
            End If
        Else
            Exit Function
        End If

Sair_CR_LoginDicionario:
        Exit Function

TratarErro:

        i = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "SegMgr: LoginDicionario", 0)

        CR_LoginDicionario = False
        Resume Sair_CR_LoginDicionario

    End Function

    '----------------------------------------------------------------
    ' Função: Class_Initialize_VB6()
    '    Inicializa o objeto segurança
    '----------------------------------------------------------------
    Private Sub Class_Initialize_VB6()
        goBDCnx = Nothing
        giBDClasse = -1
        gfInicializado = False

        ' cache the referenced projects
        VisualBasic6_Support.EnsureVB6LibraryInitialization()
    End Sub

    '----------------------------------------------------------------
    ' Função: Class_Terminate_VB6()
    '    Destrói o objeto segurança
    '----------------------------------------------------------------
    Private Sub Class_Terminate_VB6()
        On Error Resume Next

        VB6ArrayMethods.Erase6(m_vEmpresa)
        VB6ArrayMethods.Erase6(m_vFilial)
        VB6ArrayMethods.Erase6(m_vLotacao)
    End Sub

    ' Constructor
    Public Sub New()
        MyBase.New()

        mNroModulo = -1
        mUsrCodigo = ""
        mUsrSupervisor = -1
        mUsrPrivPerfil = "0000"

        ' Constructor code from Class_Initialize_VB6
        Class_Initialize_VB6()
    End Sub

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Destructor code from Class_Terminate_VB6
        Class_Terminate_VB6()
    End Sub

#Region " IDisposable Support "

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
