Option Explicit On
Imports VBLibrary
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

''' <summary>
''' Holds one SIS_USUARIO row in its fields and moves it to and from the database. It also handles
''' user-profile links, access masks, password history and the SYSADMIN password. Routines report
''' through Retorno or their own return value: 0 means done, 1 means no row or end of cursor, and 2
''' means failure after an error was shown through oErro. Retorno is not reset on entry, and early
''' exits on gfInicializado = False leave it as it was.
''' </summary>
<ProgId("CRSegMgr80.Usuario"), VB6Object("CRSegMgr80.Usuario")> _
Public Class Usuario
Implements IDisposable

'local variable(s) to hold property value(s)
	Private mPerfis As New Perfis
	''' <summary>
	''' Cursor shared by two walks: Busca with BuscaProximoUsuario, and BuscaPerfil with
	''' BuscaProximoPerfil. Each search replaces it, so starting one walk ends the other.
	''' </summary>
	Private mDset As ADODB.Recordset
	''' <summary>
	''' Status of the last call: 0 success, 1 not found or cursor exhausted, 2 error.
	''' </summary>
	Private mRetorno As Short
	'local variable(s) to hold property value(s)
	Private mUsrCodigo As String
	'local variable(s) to hold property value(s)
	Private musrNome As String
	'local variable(s) to hold property value(s)
	Private musrSenha As String
	'local variable(s) to hold property value(s)
	Private musrSenhaTipoValidade As Short
	'local variable(s) to hold property value(s)
	Private musrSenhaPrazoValidade As Short
	'local variable(s) to hold property value(s)
	Private musrSenhaDataAlteracao As String
	'local variable(s) to hold property value(s)
	Private musrSenhaTrocaProxAcesso As Short
	'local variable(s) to hold property value(s)
	Private musrSituacao As Short
	'local variable(s) to hold property value(s)
	Private mAdmAtualizacoes As Short
	'local variable(s) to hold property value(s)
	Private mCodPerfil As String
	'local variable(s) to hold property value(s)
	Private musrSenhaValidadeMinima As Short
	'local variable(s) to hold property value(s)
	Private musrTipoUsuario As Short
	'local variable(s) to hold property value(s)
	Private musrEmail As String
	'local variable(s) to hold property value(s)
  Private mTipoRateioProjeto As Short
  ''' <summary>
  ''' Set once in New by probing the table. It decides whether AdmAtualizacoes is read in sMoveDados
  ''' and written by Inclui and Altera, so all three match the table's actual columns.
  ''' </summary>
  Private mExisteCampoAdmAtu As Boolean
  
  ''' <summary>
  ''' Runs a database query while constructing, so the global connection must already be usable when
  ''' a Usuario is created. If the probe fails for any reason, the column is treated as absent.
  ''' </summary>
  Public Sub New()
	mUsrCodigo = ""
	musrNome = ""
	musrSenha = ""
	musrSenhaDataAlteracao = ""
	mAdmAtualizacoes = 0
	mCodPerfil = ""
	musrEmail = ""
    mExisteCampoAdmAtu = False
    If CR_f77ExisteColunaTabela("SIS_USUARIO", "AdmAtualizacoes") Then
	  mExisteCampoAdmAtu = True
	End If
  End Sub
	
''' <summary>
''' Trimmed and upper-cased on assignment, so " ab " becomes "AB"; every WHERE clause built from it
''' uses that normalized form.
''' </summary>
Public Property Codigo() As String
  Set(ByVal Value As String)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.Codigo = 5
    mUsrCodigo = UCase(Trim$(Value))
  End Set
	Get
	  Codigo = mUsrCodigo
  End Get
End Property

''' <summary>
''' Upper-cased but not trimmed.
''' </summary>
Public Property Nome() As String
  Set(ByVal Value As String)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.Nome = 5
    musrNome = UCase$(Value)
  End Set
	Get
	  Nome = musrNome
  End Get
End Property

''' <summary>
''' Upper-cased like Nome; only read from or written to the table when TipoRateioProjeto is 1.
''' </summary>
Public Property Email() As String
  Set(ByVal Value As String)
    'used when assigning a value to the property, on the left side of an assignment.
    'Syntax: X.Email = 5
    musrEmail = UCase$(Value)
  End Set
  Get
    Email = musrEmail
  End Get
End Property

''' <summary>
''' Stored exactly as given. ComparaSenhas and the history check read the layout EncriptaSenha
''' produces, so any value compared through them must be in that form.
''' </summary>
Public Property Senha() As String
  Set(ByVal Value As String)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.Senha = 5
    musrSenha = Value
  End Set
	Get
	  Senha = musrSenha
  End Get
End Property

Public Property SenhaTipoValidade() As Short
  Set(ByVal Value As Short)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.SenhaTipoValidade = 5
    musrSenhaTipoValidade = Value
  End Set
	Get
	  SenhaTipoValidade = musrSenhaTipoValidade
  End Get
End Property

Public Property TipoUsuario() As Short
  Set(ByVal Value As Short)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.TipoUsuario = 5
    musrTipoUsuario = Value
  End Set
	Get
	  TipoUsuario = musrTipoUsuario
  End Get
End Property

Public Property SenhaPrazoValidade() As Short
  Set(ByVal Value As Short)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.SenhaPrazoValidade = 5
    musrSenhaPrazoValidade = Value
  End Set
	Get
	  SenhaPrazoValidade = musrSenhaPrazoValidade
  End Get
End Property
Public Property SenhaValidadeMinima() As Short
  Set(ByVal Value As Short)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.SenhaValidadeMinima = 5
    musrSenhaValidadeMinima = Value
  End Set
	Get
	  SenhaValidadeMinima = musrSenhaValidadeMinima
  End Get
End Property

''' <summary>
''' Held as text and placed after an @ marker in the SQL handed to oSql, so it must be a date string
''' the translator accepts; TrocaSenha writes it as dd/mm/yyyy.
''' </summary>
Public Property SenhaDataAlteracao() As String
  Set(ByVal Value As String)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.SenhaDataAlteracao = 5
    musrSenhaDataAlteracao = Value
  End Set
	Get
	  SenhaDataAlteracao = musrSenhaDataAlteracao
  End Get
End Property

Public Property SenhaTrocaProxAcesso() As Short
  Set(ByVal Value As Short)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.SenhaTrocaProxAcesso = 5
    musrSenhaTrocaProxAcesso = Value
  End Set
	Get
	  SenhaTrocaProxAcesso = musrSenhaTrocaProxAcesso
  End Get
End Property


''' <summary>
''' When set to 1, the Email column is included by Inclui, Altera and sMoveDados; any other value
''' leaves Email out. Set it before Busca so that Email is loaded.
''' </summary>
Public WriteOnly Property TipoRateioProjeto() As Short
  Set(ByVal Value As Short)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.TipoRateioProjeto = 5
    mTipoRateioProjeto = Value
  End Set
End Property

Public Property Situacao() As Short
  Set(ByVal Value As Short)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.Situacao = 5
    musrSituacao = Value
  End Set
	Get
	  Situacao = musrSituacao
  End Get
End Property

Public Property AdmAtualizacoes() As Short
  Set(ByVal Value As Short)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.AdmAtualizacoes = 5
    mAdmAtualizacoes = Value
  End Set
	Get
	  AdmAtualizacoes = mAdmAtualizacoes
  End Get
End Property

''' <summary>
''' Trimmed and upper-cased. BuscaPerfil(False) filters on it, and BuscaPerfil and
''' BuscaProximoPerfil overwrite it with the current link row.
''' </summary>
Public Property CodPerfil() As String
  Set(ByVal Value As String)
'used when assigning a value to the property, on the left side of an assignment.
'Syntax: X.CodPerfil = 5
    mCodPerfil = UCase$(Trim$(Value))
  End Set
	Get
	  CodPerfil = mCodPerfil
  End Get
End Property

Public ReadOnly Property Retorno() As Short
  Get
	  Retorno = mRetorno
  End Get
End Property

''' <summary>
''' Instance created with the object; this class only hands it out.
''' </summary>
Public ReadOnly Property Perfis() As Perfis
	Get
		Perfis = mPerfis
  End Get
End Property

''' <summary>
''' Loads users into mDset. With pTodos False it selects the one row matching Codigo; with True it
''' selects all rows ordered by Codigo. The first row is copied into the fields by sMoveDados, which
''' sets Retorno 0, while no row gives Retorno 1. Later rows come from BuscaProximoUsuario.
''' </summary>
Public Sub Busca(ByVal pTodos as Boolean)
  On Error GoTo ERRO_Busca
  Dim wSQL As String = ""

  If gfInicializado = False Then
    Call oErro.CR_ExibeErros(1005, "", 16, "Usuario: Busca", 1)
    Exit Sub
  End If

  ' Drops the previous cursor first, so a failed query leaves no earlier rows for
  ' BuscaProximoUsuario to walk.
  Me.mDset = Nothing

  wSQL = "SELECT U.* FROM SIS_USUARIO U"
  If pTodos = False Then
    wSQL = wSQL & " WHERE U.Codigo=$[" & Me.mUsrCodigo & "]"
  Else
    wSQL = wSQL & " ORDER BY U.Codigo"
  End If

  ' The SQL uses the translator's markers: $[...] around text, % before numbers and @ before
  ' dates. Only the translated CR_SQLGerado is executed, and a translation failure is shown as
  ' error 1019 with that text.
  With oSql
    If .CR_Traduz(wSQL) Then
      Me.mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: Busca", 0)
      Me.mRetorno = 2
      Exit Sub
    End If
  End With

  If mDset.EOF Then
    Me.mRetorno = 1
    Exit Sub
  Else
    Call sMoveDados
  End If

  Exit Sub
ERRO_Busca:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: Busca", 0)
  Me.mRetorno = 2

End Sub

''' <summary>
''' Combines the four-character Privilegio masks of every profile the user holds for one resource,
''' OR-ing each position; masks "1000" and "0110" give "1110". No matching rows give "0000", while
''' an uninitialized module, a translation failure or a runtime error give "". A mask shorter than
''' four characters counts its missing positions as "0", because Mid$ returns "" there.
''' </summary>
Public Function TemAcesso(ByVal pUsrID As String, ByVal pCodRecurso As String) As String
  On Error GoTo ERRO_TemAcesso
  Dim wSQL As String = ""
  Dim wRs As ADODB.Recordset
  ' Only indices 1 to 4 are used; index 0 stays empty.
  Dim iAcs(4) As String
  Dim wPrivilegio As String = ""

  TemAcesso = ""

  If gfInicializado = False Then
    Call oErro.CR_ExibeErros(1005, "", 16, "Usuario: TemAcesso", 1)
    Exit Function
  End If
  iAcs(1) = "0"
  iAcs(2) = "0"
  iAcs(3) = "0"
  iAcs(4) = "0"

  wSQL = "SELECT PR.*"
  wSQL = wSQL & " FROM SIS_USUARIO_PERFIL UP, SIS_PERFIL_RECURSO PR"
  wSQL = wSQL & " WHERE UP.CodPerfil= PR.CodPerfil"
  wSQL = wSQL & " AND UP.CodUsuario=$[" & UCase(pUsrID)
  wSQL = wSQL & "] AND PR.CodRecurso=$[" & pCodRecurso & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      wRs = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: TemAcesso", 0)
      GoTo TemAcesso_FIM
    End If
  End With

  While Not wRs.EOF
    wPrivilegio = wRs("Privilegio").Value
    For Col As Short = 1 To 4
      If (Mid$(wPrivilegio, Col, 1) = "1") Then
        iAcs(Col) = "1"
      End If
    Next
    wRs.MoveNext()
	DoEvents6()
  End While
  TemAcesso = iAcs(1) & iAcs(2) & iAcs(3) & iAcs(4)
TemAcesso_FIM:
  wRs = Nothing
  Exit Function
ERRO_TemAcesso:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: TemAcesso", 0)
  TemAcesso = ""
  Resume TemAcesso_FIM
End Function

''' <summary>
''' Loads the profile links of the current Codigo. With pTodos False it narrows to CodPerfil; with
''' True it lists all of them ordered by profile. The first CodPerfil is written back into the
''' CodPerfil field with Retorno 0, or Retorno is 1 when there is none. BuscaProximoPerfil walks the
''' rest.
''' </summary>
Public Sub BuscaPerfil(ByVal pTodos as Boolean)
  On Error GoTo ERRO_Busca
  Dim wSQL As String = ""

  If gfInicializado = False Then
    Call oErro.CR_ExibeErros(1005, "", 16, "Usuario: BuscaPerfil", 1)
    Exit Sub
  End If

  Me.mDset = Nothing

  wSQL = "SELECT UP.* FROM SIS_USUARIO_PERFIL UP"
  wSQL = wSQL & " WHERE UP.CodUsuario=$[" & Me.mUsrCodigo & "]"
  If pTodos = False Then
    wSQL = wSQL & " AND  UP.CodPerfil=$[" & Me.mCodPerfil & "]"
  Else
    wSQL = wSQL & " ORDER BY UP.CodPerfil"
  End If

  With oSql
    If .CR_Traduz(wSQL) Then
      Me.mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: BuscaPerfil", 0)
      Me.mRetorno = 2
      Exit Sub
    End If
  End With

  If mDset.EOF Then
    Me.mRetorno = 1
    Exit Sub
  Else
    mCodPerfil = CStr(mDset("CodPerfil").Value)
    Me.mRetorno = 0
  End If

  Exit Sub
ERRO_Busca:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: BuscaPerfil", 0)
  Me.mRetorno = 2

End Sub

''' <summary>
''' Inserts the current fields as a new user. An existing row with the same Codigo shows error 15
''' and sets Retorno 2 without writing. After a successful insert the password is recorded in the
''' history through SalvaHistSenha.
''' </summary>
Public Sub Inclui()
  On Error GoTo ERRO_Inclui
  Dim wSQL As String = ""
  Dim wRs As ADODB.Recordset

  If gfInicializado = False Then
    Call oErro.CR_ExibeErros(1005, "", 16, "Usuario: Inclui", 1)
    Exit Sub
  End If

  wSQL = "SELECT U.Codigo FROM SIS_USUARIO U WHERE U.Codigo=$[" & mUsrCodigo & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      wRs = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: Inclui", 0)
      Me.mRetorno = 2
      Exit Sub
    End If
  End With

  If wRs.EOF Then
    wSQL = "INSERT INTO SIS_USUARIO"
    wSQL = wSQL & "(Codigo,Nome,Senha,SenhaTipoValidade,SenhaPrazoValidade,"
    ' The column list built here and the VALUES list below must switch on the same two conditions
    ' in the same order, or values land in the wrong columns. With TipoRateioProjeto 1 and the
    ' column present, the tail is TipoUsuario, Email, AdmAtualizacoes.
    If mTipoRateioProjeto = 1 Then
      wSQL = wSQL & " SenhaDataAlteracao,SenhaTrocaProxAcesso, Situacao, SenhaValidadeMinima, TipoUsuario, Email"
    Else
      wSQL = wSQL & " SenhaDataAlteracao,SenhaTrocaProxAcesso, Situacao, SenhaValidadeMinima, TipoUsuario"
    End If
	 
	If mExisteCampoAdmAtu Then
      wSQL = wSQL & ", AdmAtualizacoes"
    End If
	
    wSQL = wSQL & ") VALUES ("
    wSQL = wSQL & "$[" & mUsrCodigo
    wSQL = wSQL & "],$[" & musrNome
    wSQL = wSQL & "],$[" & musrSenha
    wSQL = wSQL & "],%" & CStr(musrSenhaTipoValidade)
    wSQL = wSQL & ",%" & CStr(musrSenhaPrazoValidade)
    wSQL = wSQL & ",@" & musrSenhaDataAlteracao
    wSQL = wSQL & ",%" & CStr(musrSenhaTrocaProxAcesso)
    wSQL = wSQL & ",%" & CStr(musrSituacao)
    wSQL = wSQL & ",%" & CStr(musrSenhaValidadeMinima)
    If mTipoRateioProjeto = 1 Then
      wSQL = wSQL & ",%" & CStr(musrTipoUsuario)
      wSQL = wSQL & ",$[" & musrEmail & "]"
    Else
      wSQL = wSQL & ",%" & CStr(musrTipoUsuario)
    End If
	If mExisteCampoAdmAtu Then
      wSQL = wSQL & ",%" & CStr(mAdmAtualizacoes)
	End If
      wSQL = wSQL & ")"
  Else
    Call oErro.CR_ExibeErros(15, "", 16, "Usuario: Inclui", 1)
    Me.mRetorno = 2
    GoTo Inclui_FIM
  End If

  With oSql
    If .CR_Traduz(wSQL) Then
      wRs = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: Inclui", 0)
      Me.mRetorno = 2
      Exit Sub
    End If
  End With
  ' Reached only after the INSERT ran. A history failure is shown by SalvaHistSenha but never
  ' reaches here, so Retorno still becomes 0.
  Call SalvaHistSenha(UCase$(Me.mUsrCodigo), musrSenha)

  Me.mRetorno = 0
Inclui_FIM:
  wRs = Nothing
  Exit Sub
ERRO_Inclui:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: Inclui", 0)
  Me.mRetorno = 2
  Resume Inclui_FIM
End Sub

''' <summary>
''' Links a user to a profile. It first checks that both codes are non-empty (errors 517 and 738)
''' and that the link does not already exist (error 15). The user code is upper-cased, while
''' pCodPerfil is used exactly as passed. Exits on empty arguments leave Retorno unchanged.
''' </summary>
Public Sub IncluiPerfil(ByVal pUsrID As String, ByVal pCodPerfil As String)
  On Error GoTo ERRO_IncluiPerfil
  Dim wSQL As String = ""
  Dim wRs As ADODB.Recordset

  If gfInicializado = False Then
    Call oErro.CR_ExibeErros(1005, "", 16, "Usuario: IncluiPerfil", 1)
    Exit Sub
  End If

  If pUsrID = "" Then
    Call oErro.CR_ExibeErros(517, "", 16, "Usuario: IncluiPerfil", 1)
    Exit Sub
  End If

  If pCodPerfil = "" Then
    Call oErro.CR_ExibeErros(738, "", 16, "Usuario: IncluiPerfil", 1)
    Exit Sub
  End If

  wSQL = "SELECT UP.CodPerfil FROM SIS_USUARIO_PERFIL UP" _
          & " WHERE UP.CodUsuario=$[" & UCase(pUsrID) _
          & "] AND UP.CodPerfil=$[" & pCodPerfil & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      wRs = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: IncluiPerfil", 0)
      Me.mRetorno = 2
      Exit Sub
    End If
  End With

  If wRs.EOF Then
    wSQL = "INSERT INTO SIS_USUARIO_PERFIL"
    wSQL = wSQL & "(CodUsuario,CodPerfil) VALUES ("
    wSQL = wSQL & "$[" & UCase(pUsrID)
    wSQL = wSQL & "],$[" & pCodPerfil & "])"

    With oSql
      If .CR_Traduz(wSQL) Then
        goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
        Me.mRetorno = 0
      Else
        Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: IncluiPerfil", 0)
        Me.mRetorno = 2
      End If
    End With
  Else
    Call oErro.CR_ExibeErros(15, "", 16, "Usuario: IncluiPerfil", 1)
    mRetorno = 2
  End If

IncluiPerfil_FIM:
  wRs = Nothing
  Exit Sub
ERRO_IncluiPerfil:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: IncluiPerfil", 0)
  Me.mRetorno = 2
  Resume IncluiPerfil_FIM
End Sub

''' <summary>
''' Deletes the link with both codes upper-cased. It does not check whether a row existed, so
''' Retorno is 0 whenever the statement runs, even if nothing matched. There is no gfInicializado
''' check here.
''' </summary>
Public Sub RemovePerfil(ByVal pUsrID As String, ByVal pCodPerfil As String)
  On Error GoTo ERRO_RemovePerfil
  Dim wSQL As String = "DELETE FROM SIS_USUARIO_PERFIL"

  wSQL = wSQL & " WHERE CodUsuario=$[" & UCase(pUsrID)
  wSQL = wSQL & "] AND CodPerfil=$[" & UCase(pCodPerfil) & "]"
  With oSql
    If .CR_Traduz(wSQL) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
      Me.mRetorno = 0
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: RemovePerfil", 0)
      Me.mRetorno = 2
    End If
  End With
RemovePerfil_FIM:
  Exit Sub
ERRO_RemovePerfil:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: RemovePerfil", 0)
  Me.mRetorno = 2
  Resume RemovePerfil_FIM
End Sub

''' <summary>
''' Rewrites the stored user from the current fields, and a missing Codigo shows error 45. When
''' Senha differs from the stored value and SenhaJaFoiUsada finds it in the recent history, nothing
''' is written and Retorno is 2; SenhaJaFoiUsada shows the message itself.
''' </summary>
Public Sub Altera()
  On Error GoTo ERRO_Altera
  Dim wSQL As String = ""
  Dim wRs As ADODB.Recordset

  wSQL = "SELECT U.Codigo, U.Senha FROM SIS_USUARIO U WHERE U.Codigo=$[" & mUsrCodigo & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      wRs = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: Altera", 0)
      Me.mRetorno = 2
      Exit Sub
    End If
  End With

  If wRs.EOF Then
    Call oErro.CR_ExibeErros(45, "", 16, "Usuario: Altera", 1)
    Me.mRetorno = 2
    GoTo Altera_FIM
  Else
    ' A Senha kept as read is no change of password; a password set again is encrypted anew.
    If "" & wRs("Senha").Value <> musrSenha AndAlso Me.SenhaJaFoiUsada(mUsrCodigo, musrSenha) Then
      Me.mRetorno = 2
      GoTo Altera_FIM
    End If
    wSQL = "UPDATE SIS_USUARIO "
    wSQL = wSQL & " SET Nome=$[" & musrNome
    wSQL = wSQL & "],Senha=$[" & musrSenha
    wSQL = wSQL & "],SenhaTipoValidade=%" & CStr(musrSenhaTipoValidade)
    wSQL = wSQL & ",SenhaPrazoValidade=%" & CStr(musrSenhaPrazoValidade)
    wSQL = wSQL & ",SenhaDataAlteracao=@" & musrSenhaDataAlteracao
    wSQL = wSQL & ",SenhaTrocaProxAcesso=%" & CStr(musrSenhaTrocaProxAcesso)
    wSQL = wSQL & ",Situacao=%" & CStr(musrSituacao)
    wSQL = wSQL & ",SenhaValidadeMinima=%" & CStr(musrSenhaValidadeMinima)
    wSQL = wSQL & ",TipoUsuario=%" & CStr(musrTipoUsuario)
	' Optional columns follow the same switches as Inclui: AdmAtualizacoes only when the column
	' exists, and Email only when TipoRateioProjeto is 1. Otherwise those stored values are left
	' untouched.
	If mExisteCampoAdmAtu Then
      wSQL = wSQL & ",AdmAtualizacoes=%" + CStr(mAdmAtualizacoes)
	End If
    If mTipoRateioProjeto = 1 Then
      wSQL = wSQL & ",Email=$[" & musrEmail & "]"
	End If
    wSQL = wSQL & " WHERE Codigo=$[" & mUsrCodigo & "]"
  End If

  With oSql
    If .CR_Traduz(wSQL) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: Altera", 0)
      Me.mRetorno = 2
      Exit Sub
    End If
  End With
  ' Runs after every successful update, even when the password did not change, so the history row
  ' for today is refreshed with the current Senha.
  Call SalvaHistSenha(UCase$(Me.mUsrCodigo), musrSenha)

  Me.mRetorno = 0
Altera_FIM:
  wRs = Nothing
  Exit Sub
ERRO_Altera:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: Altera", 0)
  Me.mRetorno = 2
  Resume Altera_FIM
End Sub

''' <summary>
''' Copies the current mDset row into the fields. Text columns use "" &amp; value, so Null becomes
''' "". Numeric columns use 0 &amp; value, so 5 becomes "05" and converts to 5, while Null becomes
''' "0" and converts to 0. Email keeps its previous value unless TipoRateioProjeto is 1. Retorno
''' becomes 0, or 2 if a column is missing or cannot be converted.
''' </summary>
Private Sub sMoveDados()
  On Error GoTo ERRO_MoveDados

  mUsrCodigo = "" & mDset("Codigo").Value
  musrNome = "" & mDset("Nome").Value
  musrSenha = "" & mDset("Senha").Value
  musrSenhaTipoValidade = 0 & mDset("SenhaTipoValidade").Value
  musrSenhaPrazoValidade = 0 & mDset("SenhaPrazoValidade").Value
  musrSenhaValidadeMinima = 0 & mDset("SenhaValidadeMinima").Value
  musrSenhaDataAlteracao = "" & mDset("SenhaDataAlteracao").Value
  musrSenhaTrocaProxAcesso = 0 & mDset("SenhaTrocaProxAcesso").Value
  musrSituacao = 0 & mDset("Situacao").Value
  musrTipoUsuario = 0 & mDset("TipoUsuario").Value
  If mTipoRateioProjeto = 1 Then
    musrEmail = "" & mDset("Email").Value
  End If
	
  ' Reset first, so a table without the column never leaves the previous row's value behind.
  mAdmAtualizacoes = 0
  If mExisteCampoAdmAtu Then
	mAdmAtualizacoes = 0 & mDset("AdmAtualizacoes").Value
  End If
  Me.mRetorno = 0
  Exit Sub
ERRO_MoveDados:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: MoveDados (usuário)", 0)
  Me.mRetorno = 2
  Exit Sub
  Resume
End Sub

''' <summary>
''' Deletes the user row and then its profile links. Unless giBDClasse is 2, both deletes run in one
''' transaction that is rolled back on any failure and committed only after both succeed. With
''' giBDClasse 2 no transaction is opened, so a failure after the first delete keeps that delete.
''' </summary>
Public Sub Remove()
  On Error GoTo ERRO_REMOVE
  Dim wSQL As String = ""


  Me.mDset = Nothing
  If giBDClasse <> 2 Then goBDCnx.BeginTrans()
  wSQL = "DELETE FROM SIS_USUARIO WHERE Codigo=$[" & mUsrCodigo & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: Remove", 0)
      Me.mRetorno = 2
      If giBDClasse <> 2 Then goBDCnx.RollbackTrans()
      Exit Sub
    End If
  End With

  wSQL = "DELETE FROM SIS_USUARIO_PERFIL WHERE CodUsuario =$[" & mUsrCodigo & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: Remove", 0)
      Me.mRetorno = 2
      If giBDClasse <> 2 Then goBDCnx.RollbackTrans()
      Exit Sub
    End If
  End With

  If giBDClasse <> 2 Then goBDCnx.CommitTrans()
  Me.mRetorno = 0
  Exit Sub
ERRO_REMOVE:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: Remove", 0)
  If giBDClasse <> 2 Then goBDCnx.RollbackTrans()
  mRetorno = 2
End Sub

''' <summary>
''' Advances the cursor left by Busca and loads the next user. Retorno is 1 when there is no cursor
''' or it is exhausted; otherwise sMoveDados sets it. Errors are swallowed by On Error Resume Next,
''' so Retorno can keep an earlier value if MoveNext fails.
''' </summary>
Public Sub BuscaProximoUsuario()
  On Error Resume Next
  If mDset Is Nothing Then
    mRetorno = 1
    Exit Sub
  End If
  Me.mDset.MoveNext()
  If mDset.EOF Then
    Me.mRetorno = 1
  Else
    Call sMoveDados
  End If
End Sub

''' <summary>
''' Same walk over the cursor, but it copies only CodPerfil. Because it reads the CodPerfil column,
''' it expects the cursor left by BuscaPerfil, not by Busca.
''' </summary>
Public Sub BuscaProximoPerfil()
  On Error Resume Next
  If mDset Is Nothing Then
    mRetorno = 1
    Exit Sub
  End If
  Me.mDset.MoveNext()
  If mDset.EOF Then
    Me.mRetorno = 1
  Else
    mCodPerfil = CStr(mDset("CodPerfil").Value)
    Me.mRetorno = 0
  End If
End Sub

''' <summary>
''' Keeps one history row per user per day. Module option (9,2) gives a count N, and a blank or 0
''' value turns history off entirely. An existing row for today has its SenhaAnterior overwritten;
''' otherwise a row is inserted. Rows dated before today minus 30*N days are then deleted, so with N
''' = 3 the cut-off is 90 days back. Errors are shown but never reach the caller.
''' </summary>
Private Sub SalvaHistSenha(ByVal pUserID As String, ByVal pSenha As String)
  On Error GoTo ErroSalvaHist
  Dim iSql As String = ""
  Dim iRs As ADODB.Recordset
  Dim ln_MaxSenhas As String = ""
  Dim li_MaxSenhas As Short = 0
  Dim ls_data_init As String = ""


  If CRSegMgrLib.oFAD.CR_fGetOpcaoModulo(9, 2, ln_MaxSenhas) Then
    ' Val reads only a leading number, so text without leading digits yields 0 and disables the
    ' history.
    If Trim(ln_MaxSenhas) <> "" Then li_MaxSenhas = CShort(Val(ln_MaxSenhas))
  End If
  If li_MaxSenhas = 0 Then Exit Sub

  iSql = "SELECT * FROM SIS_USUARIO_HIST_SENHA "
  iSql = iSql & " WHERE Codigo=$[" & UCase(pUserID)
  iSql = iSql & "] AND DataAlteracao=@" & VB6Methods.Format6(Today(), "dd/mm/yyyy", 0, 0)
  With oSql
    If .CR_Traduz(iSql, False) Then
      iRs = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: SalvaHistSenha", 0)
      GoTo FimSalvaHist
    End If
  End With
  If iRs.EOF Then
    ' The INSERT names no columns, so it relies on the table's column order being Codigo,
    ' DataAlteracao, SenhaAnterior.
    iSql = "INSERT INTO SIS_USUARIO_HIST_SENHA VALUES("
    iSql = iSql & "$[" & UCase(pUserID)
    iSql = iSql & "],@" & VB6Methods.Format6(Today(), "dd/mm/yyyy", 0, 0)
    iSql = iSql & ",$[" & pSenha & "])"
  Else
    iSql = "UPDATE SIS_USUARIO_HIST_SENHA "
    iSql = iSql & " SET SenhaAnterior=$[" & pSenha & "]"
    iSql = iSql & " WHERE Codigo=$[" & UCase(pUserID)
    iSql = iSql & "] AND DataAlteracao=@" & VB6Methods.Format6(Today(), "dd/mm/yyyy", 0, 0)
  End If
  With oSql
    If .CR_Traduz(iSql) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
    Else
      oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: SalvaHistSenha", 0)
      GoTo FimSalvaHist
    End If
  End With

  'Apaga Histórico de Senhas mais velhas do que a opção, da tabela
  ls_data_init = VB6Methods.Format6(VB6VariantMethods.DateAdd6("d", 30 * li_MaxSenhas * -1, Today()), "dd/mm/yyyy", 0, 0)

  iSql = "DELETE FROM  SIS_USUARIO_HIST_SENHA"
  ' pUserID is not upper-cased here, unlike in the queries above; every caller in this class
  ' already passes it upper-cased.
  iSql = iSql & " WHERE Codigo=$[" & pUserID
  iSql = iSql & "] AND DataAlteracao < @" & ls_data_init

  With oSql
    If .CR_Traduz(iSql) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
    Else
      oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: SalvaHistSenha", 0)
      GoTo FimSalvaHist
    End If
  End With
FimSalvaHist:
  iRs = Nothing
  Exit Sub

ErroSalvaHist:
  oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: SalvaHistSenha", 0)
  Resume FimSalvaHist
  Resume
End Sub
''' <summary>
''' Tells whether pSenha matches any history entry of the user dated within the last 30*N days, with
''' N from module option (9,2). The result starts as True, so a translation failure or runtime error
''' counts as already used and blocks the change. N = 0 means no history and returns False. A match
''' shows error 1051. pUserID is matched as passed.
''' </summary>
Public Function SenhaJaFoiUsada(ByVal pUserID As String, ByVal pSenha As String) As Boolean
  Dim iSql As String = ""
  Dim iRs As ADODB.Recordset
  Dim ln_MaxSenhas As String = ""
  Dim li_MaxSenhas As Short = 0
  Dim ls_data_init As String = ""

  On Error GoTo ErroSenhaJaFoiUsada
  SenhaJaFoiUsada = True
  If CRSegMgrLib.oFAD.CR_fGetOpcaoModulo(9, 2, ln_MaxSenhas) Then
    If Trim(ln_MaxSenhas) <> "" Then li_MaxSenhas = CShort(Val(ln_MaxSenhas))
  End If
  If li_MaxSenhas = 0 Then
    SenhaJaFoiUsada = False
    Exit Function
  End If
  ls_data_init = VB6Methods.Format6(VB6VariantMethods.DateAdd6("d", 30 * li_MaxSenhas * -1, Today()), "dd/mm/yyyy", 0, 0)
  Dim ls_data_fim As String
  ls_data_fim = VB6Methods.Format6(Today(), "dd/mm/yyyy", 0, 0)
  iSql = "SELECT SenhaAnterior "
  iSql = iSql & " FROM  SIS_USUARIO_HIST_SENHA"
  iSql = iSql & " WHERE Codigo=$[" & pUserID
  iSql = iSql & "] AND DataAlteracao" _
          & " between @" & ls_data_init & " AND @" & ls_data_fim
  With oSql
    If .CR_Traduz(iSql, False) Then
      iRs = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuário: SenhaJaFoiUsada", 0)
      GoTo FimSenhaJaFoiUsada
    End If
  End With

  ' Checa Senha por Senha
  SenhaJaFoiUsada = False
  While Not iRs.EOF
    ' Quiet mode 1 keeps ComparaSenhas from showing its own mismatch message for every entry that
    ' does not match.
    If Me.ComparaSenhas(CStr(iRs("SenhaAnterior").Value), pSenha, 1) Then
      oErro.CR_ExibeErros(1051, "", 16, "Usuário: SenhaJaFoiUsada", 1)
      SenhaJaFoiUsada = True
      Exit Function
    End If
    iRs.MoveNext()
	DoEvents6()
  End While


FimSenhaJaFoiUsada:
  iRs = Nothing
  Exit Function

ErroSenhaJaFoiUsada:
  oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuário: SenhaJaFoiUsada", 0)
  SenhaJaFoiUsada = True
  Resume FimSenhaJaFoiUsada
End Function
''' <summary>
''' Compares two values in the layout EncriptaSenha produces, ignoring the random filler. The first
''' character encodes the length as Chr(71 - length). For example, "D" (68) gives the limit
''' (71-68)*2+1 = 7, so the characters at positions 3, 5 and 7 are taken. The two extracted strings
''' must be equal. With pQuiet 0 a mismatch shows error 1032, and an empty input makes Asc fail so
''' the result is False.
''' </summary>
Public Function ComparaSenhas(ByVal pSenha1 As String, ByVal pSenha2 As String, Optional ByVal pQuiet As Short = 0) As Boolean
  On Error GoTo Compara_ERRO
  Dim wPos As Short, wLimite As Short, wIni As String, wSenha1 As String, wSenha2 As String
  ComparaSenhas = False
  wSenha1 = ""
  wSenha2 = ""
  wIni = Left$(pSenha1, 1)
  wLimite = ((71 - Asc(wIni)) * 2) + 1
  For wPos = 3 To wLimite Step 2
    wSenha1 = wSenha1 & Mid$(pSenha1, wPos, 1)
  Next wPos
  DoEvents6()

  wIni = Left$(pSenha2, 1)
  wLimite = ((71 - Asc(wIni)) * 2) + 1
  wSenha2 = ""
  For wPos = 3 To wLimite Step 2
    wSenha2 = wSenha2 & Mid$(pSenha2, wPos, 1)
  Next wPos
  DoEvents6()
  If pQuiet = 0 Then
    If wSenha1 <> wSenha2 Then
      wPos = oErro.CR_ExibeErros(1032, "", 16, "Login: ComparaSenhas", 1)
      Exit Function
    End If
  Else
    If wSenha1 <> wSenha2 Then Exit Function
  End If
  ComparaSenhas = True
  Exit Function

Compara_ERRO:
  wPos = oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Login: ComparaSenhas", 0)
  ComparaSenhas = False
End Function
''' <summary>
''' Turns a password into a string of at least 24 characters. Each character is found in the
''' 62-character alphabet and replaced by the character at the same position in the second table; a
''' character outside the alphabet makes the whole result "". Slot 1 holds Chr(71 - length), odd
''' slots from 3 hold the substituted characters, and the rest are random capitals. Two encryptions
''' of one password therefore differ, and only ComparaSenhas relates them.
''' </summary>
Public Function EncriptaSenha(ByVal pSenha As String) As String
  On Error GoTo ERRO_ENC
  Dim wSenha As String = ""
  Dim wChave As String = ""
  Dim wQt As Short
  Dim wLetra As String = ""
  Dim wPosicao As Short
  Dim wSenh As String = ""
  Dim wVez As Short
  Dim wL() As String
  Dim ei As Short
  Dim wOk As Boolean

  EncriptaSenha = ""
  If pSenha = "" Then
    EncriptaSenha = ""
    Exit Function
  End If
  ' The upper bound is at least 25 and always leaves room for slots 3, 5, ..., 2*length+1; index 0
  ' is never used. For a 3-character password the bound is 25: slots 2 to 24 get filler, slot 25
  ' stays empty, and the result has 24 characters.
  ReDim wL(Math.Max(25, 2 * Len(pSenha) + 1))
  wQt = Len(pSenha)
  ' Length marker read back by ComparaSenhas; a length of 3 gives Chr(68) = "D".
  wL(1) = VB6VariantMethods.Chr6(71 - wQt)
  wSenha = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
  wChave = "wZAn0jYaB9oXxCb1WkpD8cVyEq2UldF7rTzGe3SmsH6fRIt4QgJ5uPKhOLvNMi"
  wSenh = ""

  For ei = 1 To Len(pSenha)
    wLetra = Mid$(pSenha, ei, 1)
    wPosicao = 0
    For k As Short = 1 To Len(wSenha)
      If Mid$(wSenha, k, 1) = wLetra Then
        wSenh = wSenh & Mid$(wChave, k, 1)
        wPosicao = 1
        ' Pushing k past the end stops the inner search after the first match.
        k = Len(wSenha) + 1
      End If
	  DoEvents6()
    Next k
    ' A character missing from the alphabet clears the partial result and stops the loop, so the
    ' function returns "".
    If wPosicao = 0 Then
      wSenh = ""
      Exit For
    End If
	DoEvents6()
  Next ei

  wVez = 3
  If wSenh <> "" Then
    Randomize()
    For ei = 2 To UBound(wL) - 1
      wOk = False
      Do While Not wOk
        ' Rnd returns a value from 0 up to below 1, so wVez falls between 64 and 164. Values
        ' outside "A" to "Z" are drawn again.
        wVez = CShort(64 + Rnd() * 100)
        If VB6VariantMethods.Chr6(wVez) >= "A" And VB6VariantMethods.Chr6(wVez) <= "Z" Then
          wL(ei) = VB6VariantMethods.Chr6(wVez)
          wOk = True
        End If
      Loop
	  DoEvents6()
    Next ei

    ' The substituted characters overwrite every second slot from 3 onward, replacing the filler
    ' placed there.
    wVez = 3
    For ei = 1 To Len(wSenh)
      wL(wVez) = Mid$(wSenh, ei, 1)
      wVez = wVez + 2
    Next ei

    wSenh = ""
    For ei = 1 To UBound(wL)
      wSenh = wSenh & wL(ei)
    Next ei
  End If

  EncriptaSenha = wSenh
FimEncriptaSenha:
  Exit Function

ERRO_ENC:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: EncriptaSenha", 0)
  Resume FimEncriptaSenha
End Function

''' <summary>
''' Returns True only when every character of pSenha is in the same 62-character alphabet
''' EncriptaSenha accepts, and an empty password passes. The first other character shows error 1021
''' and returns False. A non-empty password that passes here never makes EncriptaSenha return "".
''' </summary>
Public Function ChecaSenha(ByVal pSenha As String) As Boolean
  On Error GoTo ERRO_Verifica
  Dim wConta As Short
  Dim wLetra As String = ""
  Dim wSenha As String = ""
  Dim wVal As Boolean
  Dim wY As Short

  wSenha = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
  For wConta = 1 To Len(pSenha)
    wLetra = Mid$(pSenha, wConta, 1)
    wVal = False
    For wY = 1 To Len(wSenha)
      If Mid$(wSenha, wY, 1) = wLetra Then wVal = True
    Next wY
    ' The message call's result lands in the loop counter, but Exit Function follows at once, so
    ' the loop does not resume.
    If Not wVal Then wConta = oErro.CR_ExibeErros(1021, "", 16, "Login: Verifica Senha", 1) : Exit Function
    DoEvents6()
  Next wConta
  ChecaSenha = True
FimChecaSenha:
  Exit Function
ERRO_Verifica:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Login: Verifica Senha", 0)
  Resume FimChecaSenha
End Function

''' <summary>
''' Writes pSenha directly, with today's date in SenhaDataAlteracao and SenhaTrocaProxAcesso set to
''' 0, then records it in the history. It does not call SenhaJaFoiUsada, so a caller that needs the
''' reuse check must make it first. Returns False on a translation failure or runtime error.
''' </summary>
Public Function TrocaSenha(ByVal pUsrID As String, ByVal pSenha As String) As Boolean
  On Error GoTo ERRO_TROCASENHA
  Dim wSQL As String

  wSQL = "UPDATE SIS_USUARIO "
  TrocaSenha = False
  wSQL = wSQL & " SET Senha=$[" & pSenha & "]"
  wSQL = wSQL & ",SenhaDataAlteracao=@" & VB6Methods.Format6(Today(), "dd/mm/yyyy", 0, 0)
  wSQL = wSQL & ", SenhaTrocaProxAcesso=%" & "0"
  wSQL = wSQL & " WHERE Codigo=$[" & UCase(pUsrID) & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Login: Troca Senha do Usuário", 0)
      Exit Function
    End If
  End With
  Call SalvaHistSenha(UCase$(pUsrID), pSenha)
  TrocaSenha = True
FimTrocaSenha:
  Exit Function

ERRO_TROCASENHA:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Login: Troca Senha do Usuário", 0)
  TrocaSenha = False
  Resume FimTrocaSenha
End Function

''' <summary>
''' Builds the user's Privilegio, starting at Nivel 1, "Operador", "0000". Any profile with
''' Supervisor 0 makes it Nivel 0, "Supervisor", "1111" and skips the mask query, while Supervisor 2
''' only raises Nivel to 2 and keeps the name. Otherwise the Privilegios masks of the user's
''' profiles linked to module pNroModulo (0 means every module) are OR-ed per position, so "1100"
''' and "0011" give "1111". A runtime error returns Nothing.
''' </summary>
Public Function BuscaPrivPerfil(ByVal pUserID As String, ByVal pNroModulo As Short) As Privilegio
  On Error GoTo ERRO_BPP
  Dim wSQL As String = ""
  Dim wRS As ADODB.Recordset
  Dim iAcs(4) As String
  Dim wPrivilegio As String = ""

  BuscaPrivPerfil = New Privilegio

  iAcs(1) = "0"
  iAcs(2) = "0"
  iAcs(3) = "0"
  iAcs(4) = "0"

  'Privilégios default: Nível 1
  With BuscaPrivPerfil
    .Nivel = 1 : .Denominacao = "Operador" : .Opcoes = "0000"
  End With

  wSQL = "SELECT P.* FROM SIS_USUARIO_PERFIL UP, SIS_PERFIL P"
  wSQL = wSQL & " WHERE UP.CodPerfil = P.Codigo"
  wSQL = wSQL & " AND UP.CodUsuario=$[" & UCase$(pUserID) & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      wRS = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Login: BuscaPrivPerfil", 0)
      GoTo BPP_FIM
    End If
  End With

  Do While Not wRS.EOF
    If wRS("Supervisor").Value = 0 Then
      With BuscaPrivPerfil
        .Nivel = 0 : .Opcoes = "1111" : .Denominacao = "Supervisor"
      End With
      Exit Do
    Else
      ' Tested only on rows before any Supervisor 0 row, since that row ends the loop.
      If wRS("Supervisor").Value = 2 Then BuscaPrivPerfil.Nivel = 2
    End If
    wRS.MoveNext()
  Loop

  'Privilégios nos recursos
  'Se não tem direitos de supervisor, busca os privilégios nos módulos e recursos

  If BuscaPrivPerfil.Nivel = 0 Then GoTo BPP_FIM

  'Busca a máscara que define cada acesso
  ' "1111" -> consultar, includir, alterar , excluir

  wSQL = "SELECT P.* FROM SIS_USUARIO_PERFIL UP, SIS_PERFIL P, SIS_PERFIL_MODULO PM"
  wSQL = wSQL & " WHERE UP.CodPerfil = P.Codigo"
  wSQL = wSQL & " and UP.CodPerfil = PM.CodPerfil"
  wSQL = wSQL & " AND UP.CodUsuario=$[" & UCase$(pUserID) & "]"
  If pNroModulo <> 0 Then
    wSQL = wSQL & " AND PM.NroModulo=%" & CStr(pNroModulo)
  End If

  With oSql
    If .CR_Traduz(wSQL) Then
      wRS = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Login: BuscaPrivPerfil", 0)
      GoTo BPP_FIM
    End If
  End With

  Do While Not wRS.EOF

    wPrivilegio = wRS("Privilegios").Value

    For Col As Short = 1 To 4

      If (Mid$(wPrivilegio, Col, 1) = "1") Then
        iAcs(Col) = "1"
      End If
    Next
    wRS.MoveNext()
  Loop

  With BuscaPrivPerfil
    .Opcoes = iAcs(1) & iAcs(2) & iAcs(3) & iAcs(4)
  End With
BPP_FIM:
  wRS = Nothing
  Exit Function
ERRO_BPP:
  ' Callers receive Nothing here, so they must test the result before reading Nivel or Opcoes.
  BuscaPrivPerfil = Nothing
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Login: BuscaPrivPerfil", 0)
  Resume BPP_FIM
  Resume
End Function

''' <summary>
''' Returns the Senha of the first SIS_ADMIN row, or "" when the table is empty or on error. The
''' translation result only decides whether the query runs; the text actually executed is wSQL as
''' written.
''' </summary>
Public Function BuscaSysAdmin() As String
  On Error GoTo ERRO_BuscaSysAdmin
  Dim wSQL As String
  Dim iRs As ADODB.Recordset

  wSQL = "SELECT * FROM SIS_ADMIN "

  With oSql
    If .CR_Traduz(wSQL) Then
      iRs = goBDCnx.Execute(wSQL, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuário: Busca SysAdmin", 0)
      GoTo FimBuscaSysAdmin
    End If
  End With

  If iRs.EOF Then
    BuscaSysAdmin = ""
  Else
    BuscaSysAdmin = "" & iRs("Senha").Value
  End If

FimBuscaSysAdmin:
  iRs = Nothing
  Exit Function

ERRO_BuscaSysAdmin:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuário: Busca SysAdmin", 0)
  BuscaSysAdmin = ""
  Resume FimBuscaSysAdmin
End Function

''' <summary>
''' Stores pSenha for the SYSADMIN row, updating it when present and inserting it otherwise. The
''' INSERT names no columns, so it depends on the table's column order UserID, Senha. Returns True
''' only after the write has run.
''' </summary>
Public Function GravaSenhaSysAdmin(ByVal pSenha As String) As Boolean
  On Error GoTo ERRO_GravaSenha
  Dim wSQL As String
  Dim iRs As ADODB.Recordset

  wSQL = "SELECT * FROM SIS_ADMIN"
  wSQL = wSQL & " WHERE UserID=$[SYSADMIN]"
  With oSql
    If .CR_Traduz(wSQL) Then
      iRs = goBDCnx.Execute(.CR_SQLGerado, , 0)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuário: Grava Senha do SysAdmin", 0)
      Exit Function
    End If
  End With

  If iRs.EOF Then
    wSQL = "INSERT INTO SIS_ADMIN "
    wSQL = wSQL & " VALUES ($[SYSADMIN],$[" & pSenha & "])"
  Else
    wSQL = "UPDATE SIS_ADMIN "
    wSQL = wSQL & " SET Senha=$[" & pSenha
    wSQL = wSQL & "] WHERE UserID=$[SYSADMIN]"
  End If

  With oSql
    If .CR_Traduz(wSQL) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuário: Grava Senha do SysAdmin", 0)
      Exit Function
    End If
  End With

  GravaSenhaSysAdmin = True

FimGravaSenhaSysAdmin:
  Exit Function

ERRO_GravaSenha:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuário: Grava Senha do SysAdmin", 0)
  GravaSenhaSysAdmin = False
  Resume FimGravaSenhaSysAdmin
End Function

''' <summary>
''' Sets Situacao to 1 for the given user code, upper-cased. It returns True once the statement
''' runs, whether or not a row matched.
''' </summary>
Public Function DesabilitaAcesso(ByVal pUsrID As String) As Boolean
  On Error GoTo ERRO_DesabilitaAcesso
  Dim wSQL As String

  wSQL = "UPDATE SIS_USUARIO "
  DesabilitaAcesso = False
  wSQL = wSQL & " SET Situacao=%" & "1"
  wSQL = wSQL & " WHERE Codigo=$[" & UCase(pUsrID) & "]"

  With oSql
    If .CR_Traduz(wSQL) Then
      goBDCnx.Execute(.CR_SQLGerado, , ADODB.CommandTypeEnum.adCmdUnspecified)
    Else
      Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Login: Desabilita acesso do Usuário", 0)
      Exit Function
    End If
  End With
  DesabilitaAcesso = True
FimDesabilitaAcesso:
  Exit Function

ERRO_DesabilitaAcesso:
  Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Login: Desabilita acesso do Usuário", 0)
  DesabilitaAcesso = False
  Resume FimDesabilitaAcesso
End Function
  ''' <summary>
  ''' Releases the shared cursor; called from Dispose.
  ''' </summary>
  Private Sub Class_Terminate_VB6()
	On Error Resume Next
	mDset = Nothing
  End Sub
#Region "IDisposable Support"
  ' Do not change or add Overridable to these methods.
  ' Put cleanup code in Dispose(ByVal disposing As Boolean).
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  ''' <summary>
  ''' Runs the same release whether or not disposing is True.
  ''' </summary>
  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
    Class_Terminate_VB6()
  End Sub
#End Region
  ''' <summary>
  ''' Probes for a column by selecting it from the table; if the query runs, the column exists. Any
  ''' runtime error, such as an unknown column, lands in the handler and returns False. A
  ''' translation failure also returns False and sets Retorno 2.
  ''' </summary>
  Private Function CR_f77ExisteColunaTabela(ByVal pTabela As String, ByVal pColuna As String) As Boolean
    Dim wSQL As String = ""

    On Error GoTo ERRO_CR_f77ExisteColunaTabela

    wSQL = "SELECT " & pColuna & " FROM " & pTabela
    With oSql
      If .CR_Traduz(wSQL) Then
        goBDCnx.Execute(.CR_SQLGerado, , 0)
      Else
        Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: CR_f77ExisteColunaTabela", 0)
        Me.mRetorno = 2
        GoTo FimCR_f77ExisteColunaTabela
      End If
    End With
    CR_f77ExisteColunaTabela = True
FimCR_f77ExisteColunaTabela:
    Exit Function

ERRO_CR_f77ExisteColunaTabela:
    CR_f77ExisteColunaTabela = False
    Resume FimCR_f77ExisteColunaTabela
  End Function
End Class
