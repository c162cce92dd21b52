Option Strict Off
Option Explicit On

Imports ADODB

<System.Runtime.InteropServices.ProgId("CRSegMgr80.RecursoSistema")> _
<VBLibrary.VB6Object("CRSegMgr80.RecursoSistema")> _
Public Class RecursoSistema
  Implements IDisposable
	'----------------------------------------------------------'
	'Módulo:    Gerencia De Segurança                          '
	'Função:    Class Módulo de Os Recursos Contidos No Sistema'
	'----------------------------------------------------------'

  Private mDset As Recordset
  ''' <summary>
  ''' Set to 0 after a row is moved into the properties, 1 when no row is found or the end is
  ''' reached, and 2 on a translation or runtime error.
  ''' </summary>
  Private mRetorno As Short 'Variável de Retorno
  Private mTipoBanco As Short
  Private mCodPerfil As String = ""
  Private mPrivilegios As String = ""
  Private mCodUsuario As String = ""

  Private mrecNroModulo As Short
  Private mrecRootKey As String = ""
  Private mrecItemKey As String = ""
  Private mrecIndentacao As Short
  Private mrecNodoFolha As Short
  Private mrecItemID As String = ""
  Private mrecDescricao As String = ""
  Private mrecTratamSeguranca As Short
  Private mrecPrivilPadrao As String = ""
  Private mrecOpcional As Short
  Private mrecCustomID As String = ""
  ''' <summary>
  ''' In user mode, mCtrlRecurso holds the ItemID of the previous row and mPrivAnterior holds that
  ''' row's merged privilege string. BuscaRecurso resets both.
  ''' </summary>
  Private mCtrlRecurso As String = ""
  Private mPrivAnterior As String = ""

  Public Property NroModulo As Short
    Get
      NroModulo = mrecNroModulo
    End Get
    Set(pValue As Short)
      mrecNroModulo = pValue
    End Set
  End Property
 
  Public Property ItemKey As String
    'O Recurso a ser tratado
    Get
      ItemKey = mrecItemKey
    End Get
    Set(pValue As String)
      mrecItemKey = pValue
    End Set
  End Property

  Public ReadOnly Property RootKey As String
    Get
      RootKey = mrecRootKey
    End Get
  End Property

  Public Property Descricao As String
    Get
      Descricao = mrecDescricao
    End Get
    Set(pValue As String)
      mrecDescricao = pValue
    End Set
  End Property

  Public Property Indentacao As Short
    Get
      Indentacao = mrecIndentacao
    End Get
    Set(pValue As Short)
      mrecIndentacao = pValue
    End Set
  End Property

  Public Property NodoFolha As Short
    'Nodo Folha é um Recurso Final, que não contém Nós Subordinados
    Get
      NodoFolha = mrecNodoFolha
    End Get
    Set(pValue As Short)
      mrecNodoFolha = pValue
    End Set
  End Property

  Public Property TratamSeguranca As Short
    'Indica se o Sistema que o Recurso REfere faz um Tratamento de Controle de Segurança especial
    Get
      TratamSeguranca = mrecTratamSeguranca
    End Get
    Set(pValue As Short)
      mrecTratamSeguranca = pValue
    End Set
  End Property

  Public Property Opcional As Short
    Get
      Opcional = mrecOpcional
    End Get
    Set(pValue As Short)
      mrecOpcional = pValue
    End Set
  End Property

  Public Property PrivilegiosPadrao As String
    Get
      PrivilegiosPadrao = mrecPrivilPadrao
    End Get
    Set(pValue As String)
      mrecPrivilPadrao = pValue
    End Set
  End Property

  Public ReadOnly Property PrivilegioIndividual As String
    Get
      PrivilegioIndividual = mPrivilegios
    End Get
  End Property

  Public ReadOnly Property Retorno As Short
    Get
      Retorno = mRetorno
    End Get
  End Property

  Public Property CustomID As String
    'Código Identificador do Recurso no Arquivo Executável do Sistema
    'Ex.: mnuFicha_Empresa
    Get
      CustomID = mrecCustomID
    End Get
    Set(pValue As String)
      ' The setter upper-cases and trims, but sMoveDados writes mrecCustomID directly, so values
      ' loaded from the table keep their stored form.
      mrecCustomID = UCase(Trim(pValue))
    End Set
  End Property

  Public Property ItemID As String
    Get
      ItemID = mrecItemID
    End Get
    Set(pValue As String)
      pValue = UCase(Trim(pValue))
      mrecItemID = pValue
    End Set
  End Property

  Public Property CodPerfil As String
    Get
      CodPerfil = mCodPerfil
    End Get
    Set(pValue As String)
      pValue = UCase(Trim(pValue))
      mCodPerfil = pValue
    End Set
  End Property

  Public WriteOnly Property CodUsuario As String
    Set(pValue As String)
      pValue = UCase(Trim(pValue))
      mCodUsuario = pValue
    End Set
  End Property

  ''' <summary>
  ''' BuscaRecurso builds the query for the mode, opens the recordset and loads its first row into
  ''' the properties. BuscaProximo must then be called with the same mode to walk the remaining
  ''' rows.
  ''' </summary>
  Public Sub BuscaRecurso(pModo As crEnumModoBusca)
  'Chama a Busca conforme o tipo de Recurso que se almeja
  'Verifica o tipo de recurso e roteia para a rotina correta
  Dim csSql As String

  On Error GoTo Erro_BuscaRecurso
     csSql = ""
     'Verifica a inicialização do Sistema de Segurança

     If Not gfInicializado Then
       ' The method exits here without touching mRetorno, so the caller still sees the value from
       ' the last search.
       oErro.CR_ExibeErros(1005, "", 16, "RecSistema: BuscaRecurso", 1)
       Exit Sub
     End If

     ' These are cleared so a privilege merge or recordset left over from an earlier search does
     ' not carry into this one.
     mCtrlRecurso = ""
     mPrivAnterior = ""
     mDset = Nothing

     If pModo = crEnumModoBusca.cr1ModoModulo Then
       csSql = "SELECT RS.* "
       csSql = csSql & " FROM SIS_RECURSO_SISTEMA RS"
       csSql = csSql & " WHERE RS.NroModulo=%" & mrecNroModulo
       csSql = csSql & " ORDER BY RS.ItemKey ASC"
     ElseIf pModo = crEnumModoBusca.cr2ModoRecurso Then
       csSql = "SELECT * FROM SIS_RECURSO_SISTEMA RS"
       csSql = csSql & " WHERE RS.NroModulo=%" & mrecNroModulo
       csSql = csSql & " AND RS.RootKey=$[" & mrecRootKey & "]"
     ElseIf pModo = crEnumModoBusca.cr3ModoRoot Then
       csSql = "SELECT * FROM SIS_RECURSO_SISTEMA RS"
       csSql = csSql & " WHERE RS.RootKey=$[ROOT]"
       csSql = csSql & " ORDER BY RS.NroModulo, RS.ItemKey ASC"
     ElseIf pModo = crEnumModoBusca.cr4ModoPerfil Then
       csSql = "SELECT RS.*, PR.Privilegio,PR.CodPerfil"
       csSql = csSql & " FROM (SIS_RECURSO_SISTEMA RS LEFT JOIN SIS_PERFIL_RECURSO PR"
       csSql = csSql & " ON (RS.ItemKey=PR.CodRecurso NULL"
       csSql = csSql & "       AND RS.NroModulo=PR.NroModulo NULL"
       csSql = csSql & "       AND PR.CodPerfil NULL =$[" & UCase(mCodPerfil) & "]))"
       csSql = csSql & " WHERE RS.NroModulo=%" & mrecNroModulo
       csSql = csSql & " ORDER BY RS.NroModulo, RS.ItemKey ASC"
     ElseIf pModo = crEnumModoBusca.cr5ModoIndividual Then
       csSql = "SELECT * FROM SIS_RECURSO_SISTEMA RS"
       csSql = csSql & " WHERE RS.NroModulo=%" & mrecNroModulo
       csSql = csSql & " AND RS.ItemKey=$[" & mrecItemKey & "]"
     Else
       csSql = "SELECT DISTINCT RS.*, PR.Privilegio,PR.CodPerfil"
       csSql = csSql & " FROM ((SIS_RECURSO_SISTEMA RS LEFT JOIN SIS_PERFIL_RECURSO PR"
       csSql = csSql & " ON RS.ItemKey=PR.CodRecurso NULL"
       csSql = csSql & "    AND RS.NroModulo=PR.NroModulo NULL)"
       csSql = csSql & " LEFT JOIN SIS_USUARIO_PERFIL UP ON PR.CodPerfil = UP.CodPerfil NULL)"
       csSql = csSql & " WHERE RS.NroModulo=%" & mrecNroModulo
       csSql = csSql & " AND UP.CodUsuario=$[" & UCase(mCodUsuario) & "]"
       csSql = csSql & " ORDER BY  RS.ItemKey ASC"
     End If

     With oSql
       If .CR_Traduz(csSql, False) Then
         mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
       Else
         Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "RecSistema: BuscaRecurso", 0)
         mRetorno = 2
         Exit Sub
       End If
     End With

     ' On an empty result, the properties keep their previous values, and only mRetorno tells the
     ' caller that nothing was found.
     If mDset.EOF Then
       mRetorno = 1
       Exit Sub
     Else
        Call sMoveDados(pModo)
     End If

    Exit Sub
Erro_BuscaRecurso:
     oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "RecSistema: BuscaRecurso", 0)
    mRetorno = 2

  End Sub

  Private Sub sMoveDados(pModo As crEnumModoBusca)
  Dim csPrivilegios As String
  Dim csPrivWK As String
  Dim inJ As Short

  On Error GoTo Erro_sMoveDados

     csPrivilegios = ""
     csPrivWK = ""
     mCodPerfil = ""
     mPrivilegios = ""

     ' These first five fields are read without the Null guards used for the fields after them.
     mrecNroModulo = mDset("NroModulo").Value
     mrecRootKey = mDset("RootKey").Value
     mrecItemKey = mDset("ItemKey").Value
     mrecDescricao = mDset("Descricao").Value
     mrecIndentacao = mDset("Indentacao").Value
     ' Prefixing "0" turns a Null field into "0", and Option Strict Off converts the text back to
     ' Short. A Null becomes 0, and a value of 1 becomes "01", which is 1.
     mrecNodoFolha = 0 & mDset("NodoFolha").Value
     mrecTratamSeguranca = 0 & mDset("TratamSeguranca").Value
     ' Concatenating with "" makes a Null field an empty string.
     mrecPrivilPadrao = "" & mDset("PrivilegioPadrao").Value
     mrecOpcional = 0 & mDset("Opcional").Value
     mrecItemID = "" & mDset("ItemID").Value
     mrecCustomID = "" & mDset("CustomFlagID").Value

     ' Only the profile and user modes fill CodPerfil and the privileges. In the other modes, both
     ' stay empty from the reset above.
     If pModo = crEnumModoBusca.cr4ModoPerfil Or pModo = crEnumModoBusca.cr6ModoUsuario Then
       mCodPerfil = "" & mDset("CodPerfil").Value
       If pModo = crEnumModoBusca.cr4ModoPerfil Then mPrivilegios = "" & mDset("Privilegio").Value

       If pModo = crEnumModoBusca.cr6ModoUsuario Then
         ' In user mode, consecutive rows with the same ItemID come from different profiles, and
         ' their four privilege positions are merged: a position is "1" if the current row has "1"
         ' there; otherwise it keeps the previous merged value. A previous "1000" and a current
         ' "0010" give "1010".
         If mCtrlRecurso = mrecItemID Then
           csPrivWK = "" & mDset("Privilegio").Value
           csPrivilegios = ""
           For inJ = 1 To 4
             If Mid(csPrivWK, inJ, 1) = "1" Then
               csPrivilegios = csPrivilegios & "1"
             Else
               csPrivilegios = csPrivilegios & Mid(mPrivAnterior, inJ, 1)
             End If
           Next inJ
           mPrivilegios = csPrivilegios
         Else
           ' For a new resource, the merge starts from its own privilege string.
           mCtrlRecurso = mrecItemID
           mPrivilegios = "" & mDset("Privilegio").Value
         End If
         ' The merged string is kept so the next row of the same resource can add to it.
         mPrivAnterior = mPrivilegios
       End If
     End If

     mRetorno = 0

     Exit Sub
Erro_sMoveDados:
     oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "RecSistema: MoveDados", 0)
     mRetorno = 2

  End Sub

  ''' <summary>
  ''' BuscaProximo returns 1 when no search was opened, when the last translation failed, or at the
  ''' end of the rows. On Error Resume Next lets a failing MoveNext pass without setting an error
  ''' code.
  ''' </summary>
  Public Sub BuscaProximo(pModo As crEnumModoBusca)
  'Chama a Busca conforme o tipo de Recurso que se almeja

  On Error Resume Next

     'Se não inicializou a pesquisa então sair
     If mDset Is Nothing Then
       mRetorno = 1
       Exit Sub
     End If

     'Posiciona no próximo registro
     mDset.MoveNext()

     'Verifica o final da tabela
     If mDset.EOF Then
       mRetorno = 1
       Exit Sub
     Else
       'Move os Dados para as propriedades
       Call sMoveDados(pModo)
     End If

  End Sub

  Private Sub Class_Terminate_VB6()
  'Libera os Objetos, antes de Destruir a Classe
    mDset = Nothing
  End Sub

  ''' <summary>
  ''' Both Dispose paths only drop the recordset reference, whatever the disposing flag says.
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    Class_Terminate_VB6()
  End Sub

End Class
