' Maintains access profiles stored in SIS_PERFIL and their link tables for empresas, filiais,
' lotações, módulos, recursos, customizações and tipos de pessoa. Each query is written as a
' template, with $[...] around string values and % before numbers. The template is passed to
' oSql.CR_Traduz, and only the translated text in CR_SQLGerado is run on goBDCnx; Exclui is the
' exception and builds literal SQL. Read methods keep their result in the single shared cursor
' mDset and copy its current row into fields exposed by read-only properties, after which
' LeProximo or LeProximoVinculo advance that same cursor. Every operation reports through
' mRetorno, read via Retorno: 0 success, 1 no row or end of cursor, 2 error, and 3 in one
' duplication path.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VBLibrary.VB6Methods
Imports VBLibrary.VB6VariantMethods

''' <summary>
''' The ProgId attribute lets COM clients create this class by the name CRSegMgr80.Perfil.
''' </summary>
<System.Runtime.InteropServices.ProgId("CRSegMgr80.Perfil")> _
<VBLibrary.VB6Object("CRSegMgr80.Perfil")> _
Public Class Perfil
	Implements IDisposable
	'Propriedades do objeto
	Private mDset As ADODB.Recordset
	''' <summary>
	''' Status of the last call, exposed by Retorno: 0 means success, 1 means no matching row or end
	''' of the cursor, 2 means an error already shown through oErro, and DuplicaPerfilObsoleto also
	''' uses 3. Internal callers write "If mRetorno Then", so any nonzero value counts as failure
	''' there. Every method that writes it resets it, so it must be read right after the call of
	''' interest.
	''' </summary>
	Private mRetorno As Short
	''' <summary>
	''' Profile code used as the key by Busca, Salva and AlteraPrivilegio. The link readers
	''' overwrite it with the CodPerfil column of the current row. That column is empty when the
	''' LEFT JOIN found no link, so after those calls this field tells linked rows from unlinked
	''' ones and no longer holds the profile being edited.
	''' </summary>
	Private mCodigo As String = ""
	Private mDenominacao As String = ""
	Private mSupervisor As Short
	Private mPrivilegios As String = ""
	Private mCodPerfil As String = ""
	Private mCodEmpresa As String = ""
	Private mNomeEmp As String = ""
	''' <summary>
	''' This field and the other link fields below hold only the row last copied by a link reader,
	''' so their values change on every LeProximoVinculo call.
	''' </summary>
	Private mNroFilial As Short
	Private mNomeFilial As String = ""
	Private mCodLotacao As String = ""
	Private mNomeLotacao As String = ""
	Private mNroModulo As Short
	Private mCodTpPessoa As String = ""
	Private mNomeTpPessoa As String = ""
	''' <summary>
	''' Shared by the recurso and customização readers, together with mPrivRecurso and mPrivPadrao,
	''' so their meaning depends on which Busca method ran last.
	''' </summary>
	Private mCodRecurso As String = ""
	Private mPrivRecurso As String = ""
	Private mPrivPadrao As String = ""
	Private mTipoPerfil As Short
	''' <summary>
	''' Persisted only when SIS_PERFIL has a Desabilitado column, as checked by
	''' CR_f77ExisteColunaTabela on each save or load.
	''' </summary>
	Private mDesabilitado As Short
	''' <summary>
	''' Free text of up to 2500 characters, stored across the ten columns Descricao to Descricao9 in
	''' 250-character slices; Salva cuts off anything longer.
	''' </summary>
	Private mDescricao As String = ""
	
	Public Property Codigo() As String
		Get 
			Codigo = mCodigo
		End Get
		Set(Value As String)
			' Trims and upper-cases, so " adm " becomes "ADM". Busca and Salva use the stored
			' value unchanged, which keeps it in step with the upper-casing done by every link
			' writer.
			mCodigo = UCase(Trim(Value))
		End Set
	End Property
	Public Property Denominacao() As String
		Get 
			Denominacao = mDenominacao
		End Get
		Set(Value As String)
			mDenominacao = Value
		End Set
	End Property
	
	''' <summary>
	''' Copies profile pCodPerfil into a profile named pCodBase. It reads the source row into mDset,
	''' saves the copy through Salva(-1), then re-creates each of the source's empresa, filial,
	''' lotação, módulo, recurso and tipo de pessoa links under the new code. No transaction is
	''' opened, so a failure midway leaves the copy with the rows written so far. mRetorno ends as 0
	''' on success, 1 when the source does not exist, and 2 on any error.
	''' </summary>
	Public Sub DuplicaPerfil(ByVal pCodPerfil As String, ByVal pCodBase As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		Dim lset As ADODB.Recordset
		Dim lCodPerfil As String = ""
		Dim lDenominacao As String = ""
		Dim lSupervisor As Short
		Dim lPrivilegios As String = ""
		Dim lTipoPerfil As Short
		Dim lDesabilitado As Short
		Dim lDescricao As String = ""
		
		' Without initialization nothing is queried; the message is shown and the status is set to
		' 2.
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: DuplicaPerfil", 1)
			mRetorno = 2
			Exit Sub
		End If
		
		' Both codes are required; an empty one returns 2 without showing any message.
		If pCodPerfil = "" Or pCodBase = "" Then
			mRetorno = 2
			Exit Sub
		End If
		
		lSQL = "SELECT P.* FROM SIS_PERFIL P"
		' The source code is upper-cased to match how Codigo and the link writers store codes.
		lSQL = lSQL & " WHERE P.Codigo=$[" & UCase(pCodPerfil) & "]"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				' The source row lands in the shared mDset, so any cursor an earlier Busca left
				' open is replaced and LeProximo will no longer walk it.
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
				mRetorno = 2
				GoTo ProcImpressao
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			' Concatenating with an empty string turns a Null column into "" instead of raising an
			' error.
			lDenominacao = "" & mDset.Fields("Denominacao").Value
			' 0 & value turns Null into "0" and, for example, 1 into "01"; the implicit conversion
			' to Short that Option Strict Off allows then yields 0 and 1.
			lSupervisor = 0 & mDset.Fields("Supervisor").Value
			lPrivilegios = "" & mDset.Fields("Privilegios").Value
			lTipoPerfil = 0 & mDset.Fields("TipoPerfil").Value
			
			lDesabilitado = 0
			lDescricao = ""
			' Desabilitado and the Descricao columns are read only when the table has them;
			' otherwise the copy gets 0 and an empty description.
			If CR_f77ExisteColunaTabela("SIS_PERFIL", "Desabilitado") Then
				lDesabilitado = 0 & mDset.Fields("Desabilitado").Value
				' Rejoins, in order, the ten 250-character slices that Salva writes back into one
				' string.
				lDescricao = "" & mDset.Fields("Descricao").Value & mDset.Fields("Descricao1").Value & mDset.Fields("Descricao2").Value & mDset.Fields("Descricao3").Value & mDset.Fields("Descricao4").Value
				lDescricao = lDescricao & mDset.Fields("Descricao5").Value & mDset.Fields("Descricao6").Value & mDset.Fields("Descricao7").Value & mDset.Fields("Descricao8").Value & mDset.Fields("Descricao9").Value
			End If

			' Upper-cased here because mCodigo is assigned directly and so bypasses the Codigo
			' setter; surrounding spaces in pCodBase are therefore kept.
			lCodPerfil = UCase(pCodBase)
			mCodigo = lCodPerfil
			mDenominacao = lDenominacao
			mSupervisor = lSupervisor
			mPrivilegios = lPrivilegios
			mTipoPerfil = lTipoPerfil
			mDesabilitado = lDesabilitado
			mDescricao = lDescricao
			
			' Mode -1 inserts when the target code is new and updates it when it already exists.
			' Duplicating onto an existing profile therefore overwrites its header and then adds
			' the source's links to the links it already has.
			Call Salva(-1)
			' A nonzero status from Salva stops the copy before any link is written.
			If mRetorno Then GoTo ProcImpressao
			
			'Vincula Empresas
			lSQL = "SELECT * FROM SIS_PERFIL_EMPRESA"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
			
			With oSql
				If .CR_Traduz(lSQL, False) Then
					lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
					mRetorno = 2
					GoTo ProcImpressao
				End If
			End With
			
			Do While Not lset.EOF
				' Mode 1 makes ProcessaVincEmpresa insert. Each call resets mRetorno, so the check
				' that follows reflects only this insert.
				Call ProcessaVincEmpresa(lCodPerfil, lset.Fields("CodEmpresa").Value, 1)
				If mRetorno Then
					GoTo ProcImpressao
				End If
				
				DoEvents6()
				lset.MoveNext()
			Loop
			
			'Vincula Filiais
			lSQL = "SELECT * FROM SIS_PERFIL_FILIAL"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
			
			With oSql
				If .CR_Traduz(lSQL, False) Then
					lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
					mRetorno = 2
					GoTo ProcImpressao
				End If
			End With
			
			Do While Not lset.EOF
				' Inserts only the filial link; lotações are copied from their own table in the
				' next step, not derived from the filial.
				Call ProcessaVincFilial(lCodPerfil, lset.Fields("CodEmpresa").Value, lset.Fields("NroFilial").Value, 1)
				If mRetorno Then
					GoTo ProcImpressao
				End If
				
				DoEvents6()
				lset.MoveNext()
			Loop
			
			'Vincula Lotacoes
			lSQL = "SELECT * FROM SIS_PERFIL_LOTACAO"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
			
			With oSql
				If .CR_Traduz(lSQL, False) Then
					lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
					mRetorno = 2
					GoTo ProcImpressao
				End If
			End With
			
			Do While Not lset.EOF
				' ProcessaVincLotacao looks for an existing row first, so a lotação already linked
				' to the target is skipped rather than inserted twice.
				Call ProcessaVincLotacao(lCodPerfil, lset.Fields("CodEmpresa").Value, lset.Fields("NroFilial").Value, lset.Fields("CodLotacao").Value, 1)
				If mRetorno Then
					GoTo ProcImpressao
				End If
				
				DoEvents6()
				lset.MoveNext()
			Loop
			
			'Vincula Modulos
			lSQL = "SELECT * FROM SIS_PERFIL_MODULO"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
			
			With oSql
				If .CR_Traduz(lSQL, False) Then
					lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
					mRetorno = 2
					GoTo ProcImpressao
				End If
			End With
			
			Do While Not lset.EOF
				Call ProcessaVincModulo(lCodPerfil, lset.Fields("NroModulo").Value, 1)
				If mRetorno Then
					GoTo ProcImpressao
				End If
				
				DoEvents6()
				lset.MoveNext()
			Loop
			
			'Vincula Itens do Recurso
			lSQL = "SELECT * FROM SIS_PERFIL_RECURSO"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
			
			With oSql
				If .CR_Traduz(lSQL, False) Then
					lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
					mRetorno = 2
					GoTo ProcImpressao
				End If
			End With
			
			Do While Not lset.EOF
				' No mode here: ProcessaVincRecurso updates an existing row or inserts a new one,
				' so a recurso already on the target ends up with the source's privilege.
				Call ProcessaVincRecurso(lCodPerfil, lset.Fields("NroModulo").Value, lset.Fields("CodRecurso").Value, lset.Fields("Privilegio").Value)
				If mRetorno Then
					GoTo ProcImpressao
				End If
				
				DoEvents6()
				lset.MoveNext()
			Loop
			
			'Vincula Tipos de Pessoa
			lSQL = "SELECT * FROM SIS_PERFIL_TIPOPESSOA"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
			
			With oSql
				If .CR_Traduz(lSQL, False) Then
					lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
					mRetorno = 2
					GoTo ProcImpressao
				End If
			End With
			
			Do While Not lset.EOF
				' The last link table copied; reaching the end of this loop is the only path that
				' sets mRetorno to 0.
				Call ProcessaVincTipoPessoa(lCodPerfil, lset.Fields("CodTipoPessoa").Value, 1)
				If mRetorno Then
					GoTo ProcImpressao
				End If
				
				DoEvents6()
				lset.MoveNext()
			Loop
			
			' Terminou sem problemas, retorna false
			mRetorno = 0
		End If
		
' Common exit for success and failure. The outcome is left in mRetorno, and mDset still holds the
' source row.
ProcImpressao: 
		lset = Nothing
		Exit Sub
		
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: DuplicaPerfil", 0)
		mRetorno = 2
		' Resume sends runtime errors through the same exit as the normal path.
		Resume ProcImpressao
	End Sub
	
	Public Property Supervisor() As Short
		Get 
			Supervisor = mSupervisor
		End Get
		Set(Value As Short)
			mSupervisor = Value
		End Set
	End Property
	Public Property TipoPerfil() As Short
		Get 
			TipoPerfil = mTipoPerfil
		End Get
		Set(Value As Short)
			mTipoPerfil = Value
		End Set
	End Property
	Public Property Privilegios() As String
		Get 
			Privilegios = mPrivilegios
		End Get
		Set(Value As String)
			mPrivilegios = Value
		End Set
	End Property
	Public ReadOnly Property PerfilCodEmpresa() As String
		Get 
			PerfilCodEmpresa = mCodEmpresa
		End Get
	End Property
	Public ReadOnly Property PerfilNomeEmpresa() As String
		Get 
			PerfilNomeEmpresa = mNomeEmp
		End Get
	End Property
	Public ReadOnly Property PerfilNroModulo() As Short
		Get 
			PerfilNroModulo = mNroModulo
		End Get
	End Property
	Public ReadOnly Property PerfilNroFilial() As Short
		Get 
			PerfilNroFilial = mNroFilial
		End Get
	End Property
	Public ReadOnly Property PerfilCodTipoPessoa() As String
		Get 
			PerfilCodTipoPessoa = mCodTpPessoa
		End Get
	End Property
	Public ReadOnly Property PerfilNomeFilial() As String
		Get 
			PerfilNomeFilial = mNomeFilial
		End Get
	End Property
	Public ReadOnly Property PerfilCodLotacao() As String
		Get 
			PerfilCodLotacao = mCodLotacao
		End Get
	End Property
	Public ReadOnly Property PerfilNomeLotacao() As String
		Get 
			PerfilNomeLotacao = mNomeLotacao
		End Get
	End Property
	Public ReadOnly Property PerfilNomeTipoPessoa() As String
		Get 
			PerfilNomeTipoPessoa = mNomeTpPessoa
		End Get
	End Property
	Public ReadOnly Property PerfilCodRecurso() As String
		Get 
			PerfilCodRecurso = mCodRecurso
		End Get
	End Property
	Public ReadOnly Property PerfilPrivRecurso() As String
		Get 
			PerfilPrivRecurso = mPrivRecurso
		End Get
	End Property
	Public ReadOnly Property PerfilPrivPadrao() As String
		Get 
			PerfilPrivPadrao = mPrivPadrao
		End Get
	End Property
	Public ReadOnly Property Retorno() As Short
		Get 
			Retorno = mRetorno
		End Get
	End Property
	
	Public Property Desabilitado() As Short
		Get
			Desabilitado = mDesabilitado
		End Get
		Set(ByVal value As Short)
			mDesabilitado = value
		End Set
	End Property
	
	Public Property Descricao() As String
		Get
			Descricao = mDescricao
		End Get
		Set(ByVal value As String)
			mDescricao = value
		End Set
	End Property
	
	''' <summary>
	''' Loads one profile by mCodigo, or every profile ordered by code when pTodos is True, into
	''' mDset and copies the first row into the fields; LeProximo then walks the remaining rows.
	''' With pTodos the current mCodigo plays no part and is replaced by the first row's code.
	''' </summary>
	Public Sub Busca(ByVal pTodos As Boolean)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		' Only the message signals this case; mRetorno keeps the value from the previous call.
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: Busca", 1)
			Exit Sub
		End If
		
		' Released before querying, so a failed translation leaves mDset as Nothing and a
		' following LeProximo reports 1 instead of reading stale rows.
		mDset = Nothing
		
		lSQL = "SELECT P.* FROM SIS_PERFIL P"
		If Not pTodos Then
			lSQL = lSQL & " WHERE P.Codigo=$[" & mCodigo & "]"
		Else
			lSQL = lSQL & " ORDER BY P.Codigo"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: Busca", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			' sMoveDados sets mRetorno to 0; Busca itself never does.
			Call sMoveDados()
		End If
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: Busca", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Deletes a profile and its links, but only when no row in SIS_USUARIO_PERFIL refers to it;
	''' otherwise message 309 is shown and mRetorno becomes 2.
	''' </summary>
	Public Sub Exclui(ByVal pCodPerfil As String)
		On Error GoTo TrataErro
		
		Dim lset As ADODB.Recordset
		Dim lSQL As String = ""
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: Exclui", 1)
			Exit Sub
		End If
		
		lset = Nothing
		
		lSQL = "SELECT P.* FROM SIS_USUARIO_PERFIL P"
		lSQL = lSQL & " WHERE P.CodPerfil=$[" & UCase(pCodPerfil) & "]"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: Exclui", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		' Any assigned user row blocks the whole deletion; nothing is removed in that case.
		If Not lset.EOF Then
			Call oErro.CR_ExibeErros(309, "", 16, "Perfil: Exclui", 1)
			mRetorno = 2
		Else
			' These deletes are literal SQL rather than CR_Traduz templates: the code is
			' upper-cased and each single quote doubled, so O'X is written as 'O''X'. The
			' SIS_PERFIL row goes first and the link tables follow one by one. With no
			' transaction, an error midway leaves the remaining link rows in place.
			lSQL = "DELETE FROM SIS_PERFIL WHERE Codigo='" & Replace(UCase(pCodPerfil), "'", "''") & "'"
			goBDCnx.Execute(lSQL)
			
			lSQL = "DELETE FROM SIS_PERFIL_EMPRESA WHERE CodPerfil='" & Replace(UCase(pCodPerfil), "'", "''") & "'"
			goBDCnx.Execute(lSQL)
			
			lSQL = "DELETE FROM SIS_PERFIL_FILIAL WHERE CodPerfil='" & Replace(UCase(pCodPerfil), "'", "''") & "'"
			goBDCnx.Execute(lSQL)
			
			lSQL = "DELETE FROM SIS_PERFIL_LOTACAO WHERE CodPerfil='" & Replace(UCase(pCodPerfil), "'", "''") & "'"
			goBDCnx.Execute(lSQL)
			
			lSQL = "DELETE FROM SIS_PERFIL_MODULO WHERE CodPerfil='" & Replace(UCase(pCodPerfil), "'", "''") & "'"
			goBDCnx.Execute(lSQL)
			
			lSQL = "DELETE FROM SIS_PERFIL_RECURSO WHERE CodPerfil='" & Replace(UCase(pCodPerfil), "'", "''") & "'"
			goBDCnx.Execute(lSQL)
			
			lSQL = "DELETE FROM SIS_PERFIL_TIPOPESSOA WHERE CodPerfil='" & Replace(UCase(pCodPerfil), "'", "''") & "'"
			goBDCnx.Execute(lSQL)
			
			mRetorno = 0
		End If
		
ProcImpressao: 
		lset = Nothing
		Exit Sub
		
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: Exclui", 0)
		mRetorno = 2
		Resume ProcImpressao
	End Sub
	
	''' <summary>
	''' Builds one new profile per lotação instead of a single copy. It takes the first filial
	''' linked to pCodPerfil and lists the lotações of the lotação company that EMPRESA_DESCRITOR
	''' maps to that filial's empresa. For each lotação it saves a profile named pCodBase plus a
	''' counter, linked to that empresa, that filial and that single lotação, and gives it the
	''' source's módulos, recursos and tipos de pessoa. mRetorno is 3 when the source has no filial
	''' link.
	''' </summary>
	Public Sub DuplicaPerfilObsoleto(ByVal pCodPerfil As String, ByVal pCodBase As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		Dim lset As ADODB.Recordset
		Dim lset2 As ADODB.Recordset
		Dim lCodPerfil As String = ""
		Dim lDenominacao As String = ""
		Dim lSupervisor As Short
		Dim lPrivilegios As String = ""
		Dim lTipoPerfil As Short
		Dim lCodEmp As String = ""
		Dim lNroFilial As Short
		Dim lContador As Short
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: DuplicaPerfil", 1)
			mRetorno = 2
			Exit Sub
		End If
		
		If pCodPerfil = "" Or pCodBase = "" Then
			mRetorno = 2
			Exit Sub
		End If
		
		lSQL = "SELECT P.* FROM SIS_PERFIL P"
		lSQL = lSQL & " WHERE P.Codigo=$[" & UCase(pCodPerfil) & "]"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
				mRetorno = 2
				GoTo ProcImpressao
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			lDenominacao = "" & mDset.Fields("Denominacao").Value
			lSupervisor = 0 & mDset.Fields("Supervisor").Value
			lPrivilegios = "" & mDset.Fields("Privilegios").Value
			lTipoPerfil = 0 & mDset.Fields("TipoPerfil").Value
			
			'Busca as lotacoes selecionadas
			lSQL = "SELECT * FROM SIS_PERFIL_FILIAL"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
			
			With oSql
				If .CR_Traduz(lSQL, False) Then
					lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
					mRetorno = 2
					GoTo ProcImpressao
				End If
			End With
			
			If lset.EOF Then
				mRetorno = 3
			Else
				' Only the first filial row is used; any other filiais linked to the source are
				' ignored.
				lCodEmp = lset.Fields("CodEmpresa").Value
				lNroFilial = lset.Fields("NroFilial").Value
				
				'Busca todas as lotações da filial selecionada
				lSQL = "SELECT lotCodLotacao FROM LOTACAO, EMPRESA_DESCRITOR"
				lSQL = lSQL & " WHERE lotCodEmpresa=dcrCodEmpLotac"
				lSQL = lSQL & " AND dcrCodEmpresa=$[" & lCodEmp & "]"
				' Keeps only lotações whose lotHabilitado is 0. The ORDER BY fixes which lotação
				' receives which counter, so repeated runs number them the same way.
				lSQL = lSQL & " AND lotHabilitado=%0"
				lSQL = lSQL & " ORDER BY lotCodLotacao"
				
				With oSql
					If .CR_Traduz(lSQL, False) Then
						lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
					Else
						Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
						mRetorno = 2
						GoTo ProcImpressao
					End If
				End With
				
				'Grava o novo perfil para cada lotação da filial selecionada
				lContador = 0
				Do While Not lset.EOF
					lContador = lContador + 1
					' The counter is appended with the "00#" pattern. Under VB6 Format rules, base
					' "ADM" with three lotações gives ADM001, ADM002 and ADM003. lContador is a
					' Short and restarts at 1 on every call.
					lCodPerfil = UCase(pCodBase) & Format6(lContador, "00#", 0, 0)
					mCodigo = lCodPerfil
					mDenominacao = lDenominacao
					mSupervisor = lSupervisor
					mPrivilegios = lPrivilegios
					mTipoPerfil = lTipoPerfil
					' Desabilitado and Descricao are not taken from the source in this method, so
					' Salva writes whatever values the object already holds. Mode -1 also means an
					' existing generated code is updated rather than rejected.
					Call Salva(-1)
					If mRetorno <> 0 Then
						GoTo ProcImpressao
					End If
					Call ProcessaVincEmpresa(lCodPerfil, lCodEmp, 1)
					If mRetorno <> 0 Then
						GoTo ProcImpressao
					End If
					
					Call ProcessaVincFilial(lCodPerfil, lCodEmp, lNroFilial, 1)
					If mRetorno <> 0 Then
						GoTo ProcImpressao
					End If
					
					' Each generated profile gets exactly one lotação, the current row of the
					' outer cursor.
					Call ProcessaVincLotacao(lCodPerfil, lCodEmp, lNroFilial, lset.Fields("lotCodLotacao").Value, 1)
					If mRetorno <> 0 Then
						GoTo ProcImpressao
					End If
					
					'Vincula Modulos
					lSQL = "SELECT * FROM SIS_PERFIL_MODULO"
					' The source's link tables are queried again for every lotação, into lset2, so
					' the outer cursor in lset stays positioned.
					lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
					
					With oSql
						If .CR_Traduz(lSQL, False) Then
							lset2 = goBDCnx.Execute(.CR_SQLGerado, , 0)
						Else
							Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
							mRetorno = 2
							GoTo ProcImpressao
						End If
					End With
					
					Do While Not lset2.EOF
						Call ProcessaVincModulo(lCodPerfil, lset2.Fields("NroModulo").Value, 1)
						If mRetorno <> 0 Then
							GoTo ProcImpressao
						End If
						
						DoEvents6()
						lset2.MoveNext()
					Loop
					
					'Vincula Itens do Recurso
					lSQL = "SELECT * FROM SIS_PERFIL_RECURSO"
					lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
					
					With oSql
						If .CR_Traduz(lSQL, False) Then
							lset2 = goBDCnx.Execute(.CR_SQLGerado, , 0)
						Else
							Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
							mRetorno = 2
							GoTo ProcImpressao
						End If
					End With
					
					Do While Not lset2.EOF
						Call ProcessaVincRecurso(lCodPerfil, lset2.Fields("NroModulo").Value, lset2.Fields("CodRecurso").Value, lset2.Fields("Privilegio").Value)
						If mRetorno <> 0 Then
							GoTo ProcImpressao
						End If
						
						DoEvents6()
						lset2.MoveNext()
					Loop
					
					'Vincula Tipos de Pessoa
					lSQL = "SELECT * FROM SIS_PERFIL_TIPOPESSOA"
					lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil) & "]"
					
					With oSql
						If .CR_Traduz(lSQL, False) Then
							lset2 = goBDCnx.Execute(.CR_SQLGerado, , 0)
						Else
							Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: DuplicaPerfil", 0)
							mRetorno = 2
							GoTo ProcImpressao
						End If
					End With
					
					Do While Not lset2.EOF
						Call ProcessaVincTipoPessoa(lCodPerfil, lset2.Fields("CodTipoPessoa").Value, 1)
						If mRetorno <> 0 Then
							GoTo ProcImpressao
						End If
						
						DoEvents6()
						lset2.MoveNext()
					Loop
					' The outer cursor moves on only after all copies for this lotação have
					' succeeded. Any failure jumps out and leaves the profiles already created in
					' place.
					lset.MoveNext()
					DoEvents6()
				Loop
				
				' Terminou sem problemas, retorna false
				mRetorno = 0
			End If
		End If
		
ProcImpressao: 
		lset = Nothing
		lset2 = Nothing
		Exit Sub
		
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: DuplicaPerfil", 0)
		mRetorno = 2
		Resume ProcImpressao
	End Sub
	
	''' <summary>
	''' Detects a column by running "SELECT column FROM table". If execution raises an error, the
	''' handler returns False; otherwise it returns True. The rows are discarded, and the query runs
	''' over the whole table on every call. A translation failure also returns False but sets
	''' mRetorno to 2, which then becomes the status seen by the calling method.
	''' </summary>
	Function CR_f77ExisteColunaTabela(ByVal pTabela As String, ByVal pColuna As String) As Boolean
		Dim lSQL As String = ""
		
		' Testa se coluna ja existe nesta tabela
		On Error GoTo Erro_Coluna_Existe
		lSQL = "SELECT " & pColuna & " FROM " & pTabela
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: CR_f77ExisteColunaTabela", 0)
				mRetorno = 2
				Exit Function
			End If
		End With
		
		CR_f77ExisteColunaTabela = True
Sair: 
		Exit Function
		
Erro_Coluna_Existe: 
		CR_f77ExisteColunaTabela = False
		Resume Sair
	End Function
	
	''' <summary>
	''' Writes the current fields to SIS_PERFIL. pModo sets the rule: 1 inserts only and shows
	''' message 15 when the code already exists, -1 inserts or updates, and any other value updates
	''' only and shows message 45 when the code is missing.
	''' </summary>
	Public Sub Salva(ByVal pModo As Short)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		Dim lset As ADODB.Recordset
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: Salva", 1)
			Exit Sub
		End If
		
		' Checks whether mCodigo exists, which decides between INSERT and UPDATE below.
		lSQL = "SELECT P.Codigo FROM SIS_PERFIL P WHERE P.Codigo=$[" & mCodigo & "]"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: Salva", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		If lset.EOF Then
			If pModo = 1 Or pModo = -1 Then
				' The INSERT names no columns, so values are matched by position in the order
				' written here: Codigo, Denominacao, Supervisor, Privilegios, TipoPerfil, then
				' Desabilitado and the ten Descricao slices when that column exists.
				lSQL = "INSERT INTO SIS_PERFIL VALUES("
				lSQL = lSQL & "$[" & mCodigo
				lSQL = lSQL & "],$[" & mDenominacao
				lSQL = lSQL & "],%" & CStr(mSupervisor)
				lSQL = lSQL & ",$[" & mPrivilegios
				lSQL = lSQL & "],%" & CStr(mTipoPerfil)
				If CR_f77ExisteColunaTabela("SIS_PERFIL", "Desabilitado") Then
					lSQL = lSQL & ",%" & CStr(mDesabilitado)
					' Mid cuts mDescricao into ten 250-character slices. A 600-character text puts
					' characters 1 to 250 in the first slice, 251 to 500 in the second and 501 to
					' 600 in the third, and Mid returns empty strings for the other seven. Text
					' past 2500 characters is dropped.
					lSQL = lSQL & ",$[" & Mid(mDescricao, 1, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 251, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 501, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 751, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 1001, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 1251, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 1501, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 1751, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 2001, 250)
					lSQL = lSQL & "],$[" & Mid(mDescricao, 2251, 250)
					lSQL = lSQL & "])"
				Else
					lSQL = lSQL & ")"
				End If
			Else
				Call oErro.CR_ExibeErros(45, "", 16, "Perfil: Salva", 1)
				mRetorno = 2
				GoTo ProcImpressao
			End If
		Else
			' The code exists; every mode except insert-only updates it.
			If pModo <> 1 Then
				lSQL = "UPDATE SIS_PERFIL"
				lSQL = lSQL & " SET Denominacao=$[" & mDenominacao
				lSQL = lSQL & "],Supervisor=%" & CStr(mSupervisor)
				lSQL = lSQL & ",Privilegios=$[" & mPrivilegios
				lSQL = lSQL & "],TipoPerfil=%" & CStr(mTipoPerfil)
				If CR_f77ExisteColunaTabela("SIS_PERFIL", "Desabilitado") Then
					lSQL = lSQL & ",Desabilitado=%" & CStr(mDesabilitado)
					lSQL = lSQL & ",Descricao=$[" & Mid(mDescricao, 1, 250)
					lSQL = lSQL & "],Descricao1=$[" & Mid(mDescricao, 251, 250)
					lSQL = lSQL & "],Descricao2=$[" & Mid(mDescricao, 501, 250)
					lSQL = lSQL & "],Descricao3=$[" & Mid(mDescricao, 751, 250)
					lSQL = lSQL & "],Descricao4=$[" & Mid(mDescricao, 1001, 250)
					lSQL = lSQL & "],Descricao5=$[" & Mid(mDescricao, 1251, 250)
					lSQL = lSQL & "],Descricao6=$[" & Mid(mDescricao, 1501, 250)
					lSQL = lSQL & "],Descricao7=$[" & Mid(mDescricao, 1751, 250)
					lSQL = lSQL & "],Descricao8=$[" & Mid(mDescricao, 2001, 250)
					lSQL = lSQL & "],Descricao9=$[" & Mid(mDescricao, 2251, 250)
					lSQL = lSQL & "]"
				End If
				' Codigo serves only as the key and is never changed by this UPDATE.
				lSQL = lSQL & " WHERE Codigo=$[" & mCodigo & "]"
			Else
				Call oErro.CR_ExibeErros(15, "", 16, "Perfil: Salva", 1)
				mRetorno = 2
				GoTo ProcImpressao
			End If
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: Salva", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		'Terminou sem problemas, retorna false
		mRetorno = 0
		
' Reached on success and after the mode errors above; lset is released on both paths.
ProcImpressao: 
		lset = Nothing
		Exit Sub
		
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: Salva", 0)
		mRetorno = 2
		Resume ProcImpressao
	End Sub
	
	''' <summary>
	''' Lists every empresa, with CodPerfil filled in where it is linked to the profile, through a
	''' LEFT JOIN. The caller can show all empresas and mark the linked ones, since CodPerfil reads
	''' back as "" for unlinked rows. A translation failure reports 1 here, the same as an empty
	''' result, while a runtime error reports 2.
	''' </summary>
	Public Sub BuscaVincEmpresa(ByVal pCodPerfil As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: BuscaVincEmpresa", 1)
			Exit Sub
		End If
		
		lSQL = "SELECT DISTINCT E.empCodEmpresa, E.empRazaoSocial,PE.CodPerfil "
		lSQL = lSQL & " FROM (EMPRESA E LEFT JOIN SIS_PERFIL_EMPRESA PE "
		lSQL = lSQL & "   ON  (E.empCodEmpresa=PE.CodEmpresa NULL"
		lSQL = lSQL & "   AND PE.CodPerfil NULL=$[" & UCase(pCodPerfil) & "]))"
		lSQL = lSQL & " ORDER BY E.empCodEmpresa ASC"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: BuscaVincEmpresa", 0)
				mRetorno = 1
				Exit Sub
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			Call sMoveDadosVincEmp()
		End If
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: BuscaVincEmpresa", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Same pattern, restricted to the filiais of empresa pEmp and joined on both empresa and
	''' filial number; pEmp is used as given, without upper-casing.
	''' </summary>
	Public Sub BuscaVincFilial(ByVal pCodPerfil As String, ByVal pEmp As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: BuscaVincFilial", 1)
			Exit Sub
		End If
		
		lSQL = "SELECT F.filNroFilial, F.filNomeFilial, PF.CodPerfil "
		lSQL = lSQL & " FROM (FILIAL F LEFT JOIN SIS_PERFIL_FILIAL PF "
		lSQL = lSQL & " ON (F.filCodEmpresa=PF.CodEmpresa NULL"
		lSQL = lSQL & "     AND F.filNroFilial=PF.NroFilial NULL"
		lSQL = lSQL & "     AND PF.CodPerfil NULL=$[" & UCase(pCodPerfil) & "]))"
		lSQL = lSQL & " WHERE F.filCodEmpresa=$[" & pEmp
		lSQL = lSQL & "] ORDER BY F.filNroFilial ASC"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: BuscaVincFilial", 0)
				mRetorno = 1
				Exit Sub
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			Call sMoveDadosVincFilial()
		End If
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: BuscaVincFilial", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Unlike the empresa and filial readers, this is an inner join, so only lotações already
	''' linked to the profile for that empresa and filial are returned. Lotações are tied to the
	''' empresa through EMPRESA_DESCRITOR.dcrCodEmpLotac.
	''' </summary>
	Public Sub BuscaVincLotacao(ByVal pCodPerfil As String, ByVal pEmp As String, ByVal pNroFilial As Short)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: BuscaVincLotacao", 1)
			Exit Sub
		End If
		
		lSQL = "SELECT DISTINCT L.lotCodLotacao, L.lotDenominacao, PL.CodPerfil "
		lSQL = lSQL & " FROM  LOTACAO L, EMPRESA_DESCRITOR ED, SIS_PERFIL_LOTACAO PL"
		lSQL = lSQL & " WHERE L.lotCodEmpresa=ED.dcrCodEmpLotac"
		lSQL = lSQL & " AND L.lotCodLotacao=PL.CodLotacao"
		lSQL = lSQL & " AND PL.CodEmpresa = ED.dcrCodEmpresa"
		lSQL = lSQL & " AND PL.NroFilial =%" & CStr(pNroFilial)
		lSQL = lSQL & " AND PL.CodPerfil =$[" & UCase(pCodPerfil)
		lSQL = lSQL & "] AND ED.dcrCodEmpresa=$[" & pEmp
		lSQL = lSQL & "] ORDER BY L.lotCodLotacao ASC"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: BuscaVincLotacao", 0)
				mRetorno = 1
				Exit Sub
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			Call sMoveDadosVincLot()
		End If
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: BuscaVincLotacao", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Returns only the módulos linked to the profile, ordered by number; sMoveDadosVincMod copies
	''' nothing but NroModulo, so mCodigo is left untouched here.
	''' </summary>
	Public Sub BuscaVincModulo(ByVal pCodPerfil As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: BuscaVincModulo", 1)
			Exit Sub
		End If
		
		lSQL = "SELECT DISTINCT PM.*"
		lSQL = lSQL & " FROM SIS_PERFIL_MODULO PM"
		lSQL = lSQL & " WHERE PM.CodPerfil=$[" & UCase(pCodPerfil)
		lSQL = lSQL & "] ORDER BY PM.NroModulo ASC"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: BuscaVincModulo", 0)
				mRetorno = 1
				Exit Sub
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			Call sMoveDadosVincMod()
		End If
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: BuscaVincModulo", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Lists the system recursos of module pModulo with the profile's privilege for each, or a
	''' single recurso when pCodRecurso is given. The fields are cleared first, so a failed or empty
	''' search leaves no values from an earlier row.
	''' </summary>
	Public Sub BuscaVincRecurso(ByVal pCodPerfil As String, ByVal pModulo As Short, ByVal pCodRecurso As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: BuscaVincRecurso", 0)
			mRetorno = 2
			Exit Sub
		End If
		
		mDset = Nothing
		mCodRecurso = ""
		mPrivRecurso = ""
		mPrivPadrao = ""
		mCodigo = ""
		
		If pCodRecurso = "" Then
			' PrivilegioPadrao comes from SIS_RECURSO_SISTEMA and Privilegio from the link row, so
			' an unlinked recurso yields an empty privilege next to its default.
			lSQL = "SELECT DISTINCT RS.ItemKey, RS.PrivilegioPadrao, R.Privilegio, R.CodPerfil "
			lSQL = lSQL & " FROM (SIS_RECURSO_SISTEMA RS LEFT JOIN SIS_PERFIL_RECURSO R"
			lSQL = lSQL & " ON (RS.NroModulo =R.NroModulo NULL"
			lSQL = lSQL & " AND RS.ItemKey = R.CodRecurso NULL"
			lSQL = lSQL & " AND R.CodPerfil NULL=$[" & UCase(pCodPerfil) & "]))"
			lSQL = lSQL & " WHERE RS.NroModulo=%" & CStr(pModulo)
			lSQL = lSQL & " ORDER BY RS.ItemKey"
		Else
			lSQL = "SELECT PR.*, RS.*"
			lSQL = lSQL & " FROM (SIS_RECURSO_SISTEMA RS LEFT JOIN SIS_PERFIL_RECURSO PR"
			lSQL = lSQL & " ON (RS.NroModulo=PR.NroModulo NULL"
			lSQL = lSQL & " AND RS.ItemKey=PR.CodRecurso NULL"
			lSQL = lSQL & " AND PR.CodPerfil NULL=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "])) WHERE RS.NroModulo=%" & CStr(pModulo)
			lSQL = lSQL & " AND RS.ItemKey=$[" & pCodRecurso & "]"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: BuscaVincRecurso", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			Call sMoveDadosVincRecurso()
		End If
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: BuscaVincRecurso", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Same shape as BuscaVincRecurso, for SIS_CUSTOMIZACAO and SIS_PERFIL_CUSTOM. It reuses the
	''' recurso fields: Identificacao fills the recurso code and PrivilegiosPadrao the default
	''' privilege. The two searches therefore cannot be read side by side.
	''' </summary>
	Public Sub BuscaVincCustomizacao(ByVal pCodPerfil As String, ByVal pModulo As Short, ByVal pCodCustom As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: BuscaVincCustomizacao", 0)
			mRetorno = 2
			Exit Sub
		End If
		
		mDset = Nothing
		mCodRecurso = ""
		mPrivRecurso = ""
		mPrivPadrao = ""
		mCodigo = ""
		
		If pCodCustom = "" Then
			lSQL = "SELECT DISTINCT C.*, PC.CodPerfil,PC.Privilegio "
			lSQL = lSQL & " FROM (SIS_CUSTOMIZACAO C LEFT JOIN SIS_PERFIL_CUSTOM PC"
			lSQL = lSQL & " ON (C.Modulo =PC.NroModulo NULL"
			lSQL = lSQL & " AND C.Identificacao = PC.CodRecurso NULL"
			lSQL = lSQL & " AND PC.CodPerfil NULL=$[" & UCase(pCodPerfil) & "]))"
			lSQL = lSQL & " WHERE C.Modulo=%" & CStr(pModulo)
			lSQL = lSQL & " ORDER BY C.Identificacao"
		Else
			lSQL = "SELECT DISTINCT C.*, PC.CodPerfil,PC.Privilegio "
			lSQL = lSQL & " FROM (SIS_CUSTOMIZACAO C LEFT JOIN SIS_PERFIL_CUSTOM PC"
			lSQL = lSQL & " ON  (C.Modulo =PC.NroModulo NULL"
			lSQL = lSQL & " AND C.Identificacao = PC.CodRecurso NULL"
			lSQL = lSQL & " AND PC.CodPerfil NULL =$[" & UCase(pCodPerfil)
			lSQL = lSQL & "])) WHERE C.Modulo=%" & CStr(pModulo)
			lSQL = lSQL & " AND C.identificacao=$[" & pCodCustom & "]"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: BuscaVincCustomizacao", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			Call sMoveDadosVincCustom()
		End If
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: BuscaVincCustomizacao", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Lists every tipo de pessoa, or the one given, with CodPerfil filled in where it is linked to
	''' the profile; unlinked rows come back with an empty code.
	''' </summary>
	Public Sub BuscaVincTipoPessoa(ByVal pCodPerfil As String, ByVal pCodTpPessoa As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: BuscaVincTipoPessoa", 0)
			mRetorno = 2
			Exit Sub
		End If
		
		mDset = Nothing
		mCodTpPessoa = ""
		mNomeTpPessoa = ""
		mCodigo = ""
		
		If pCodTpPessoa = "" Then
			lSQL = "SELECT DISTINCT TP.*, PT.CodPerfil "
			lSQL = lSQL & " FROM (TIPO_PESSOA TP LEFT JOIN SIS_PERFIL_TIPOPESSOA PT"
			lSQL = lSQL & " ON (TP.tppCodTipoPessoa =PT.CodTipoPessoa NULL"
			lSQL = lSQL & " AND PT.CodPerfil NULL=$[" & UCase(pCodPerfil) & "]))"
			lSQL = lSQL & " ORDER BY TP.tppCodTipoPessoa"
		Else
			lSQL = "SELECT DISTINCT TP.*, PT.CodPerfil "
			lSQL = lSQL & " FROM (TIPO_PESSOA TP LEFT JOIN SIS_PERFIL_TIPOPESSOA PT"
			lSQL = lSQL & " ON (TP.tppCodTipoPessoa =PT.CodTipoPessoa NULL"
			lSQL = lSQL & " AND PT.CodPerfil NULL=$[" & UCase(pCodPerfil) & "]))"
			lSQL = lSQL & " WHERE TP.tppCodTipoPessoa=$[" & pCodTpPessoa & "]"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				mDset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: BuscaVincTipoPessoa", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		If mDset.EOF Then
			mRetorno = 1
		Else
			Call sMoveDadosVincTpPessoa()
		End If
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: BuscaVincTipoPessoa", 0)
		mRetorno = 2
	End Sub
	
	Private Sub sMoveDadosVincEmp()
		On Error GoTo TrataErro
		
		' The empresa code is read without the "" & guard, so a Null value raises and ends in the
		' handler with mRetorno 2; the name and CodPerfil turn Null into "".
		mCodEmpresa = mDset.Fields("EmpCodEmpresa").Value
		mNomeEmp = "" & mDset.Fields("empRazaoSocial").Value
		mCodigo = "" & mDset.Fields("CodPerfil").Value
		mRetorno = 0
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: MoveDadosVincEmp", 0)
		mRetorno = 2
	End Sub
	
	Private Sub sMoveDadosVincLot()
		On Error GoTo TrataErro
		
		' As with empresas, only the key column is read without a Null guard.
		mCodLotacao = mDset.Fields("lotCodLotacao").Value
		mNomeLotacao = "" & mDset.Fields("lotDenominacao").Value
		mCodigo = "" & mDset.Fields("CodPerfil").Value
		
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: sMoveDadosVincLot", 0)
		mRetorno = 2
	End Sub
	
	Private Sub sMoveDadosVincFilial()
		On Error GoTo TrataErro
		
		' Assigning the filial number to a Short relies on the implicit conversion that Option
		' Strict Off allows.
		mNroFilial = mDset.Fields("FilNroFilial").Value
		mNomeFilial = "" & mDset.Fields("filNomeFilial").Value
		mCodigo = "" & mDset.Fields("CodPerfil").Value
		mRetorno = 0
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: sMoveDadosVincFil", 0)
		mRetorno = 2
	End Sub
	
	Private Sub sMoveDadosVincMod()
		On Error GoTo TrataErro
		
		mNroModulo = mDset.Fields("NroModulo").Value
		
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: MoveDadosVincModulo", 0)
		mRetorno = 2
	End Sub
	
	Private Sub sMoveDadosVincTpPessoa()
		On Error GoTo TrataErro
		
		' The tipo de pessoa code is read without the Null guard used for the name and profile
		' columns.
		mCodTpPessoa = mDset.Fields("tppCodTipoPessoa").Value
		mNomeTpPessoa = "" & mDset.Fields("tppDenominacao").Value
		mCodigo = "" & mDset.Fields("CodPerfil").Value
		
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: MoveDadosVincTpPessoa", 0)
		mRetorno = 2
	End Sub
	
	Private Sub sMoveDadosVincRecurso()
		On Error GoTo TrataErro
		
		mCodRecurso = mDset.Fields("ItemKey").Value
		mPrivRecurso = "" & mDset.Fields("Privilegio").Value
		mPrivPadrao = "" & mDset.Fields("PrivilegioPadrao").Value
		mCodigo = "" & mDset.Fields("CodPerfil").Value
		
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: MoveDadosVincRecurso", 0)
		mRetorno = 2
	End Sub
	
	Private Sub sMoveDadosVincCustom()
		On Error GoTo TrataErro
		
		' Column names here differ from the recurso reader: Identificacao instead of ItemKey and
		' PrivilegiosPadrao instead of PrivilegioPadrao.
		mCodRecurso = mDset.Fields("Identificacao").Value
		mPrivRecurso = "" & mDset.Fields("Privilegio").Value
		mPrivPadrao = "" & mDset.Fields("PrivilegiosPadrao").Value
		mCodigo = "" & mDset.Fields("CodPerfil").Value
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: MoveDadosVincCustom", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' pModo 0 deletes the módulo link; any other value inserts it without first checking for an
	''' existing row.
	''' </summary>
	Public Sub ProcessaVincModulo(ByVal pCodPerfil As String, ByVal pModulo As Short, ByVal pModo As Short)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If pModo = 0 Then
			lSQL = "DELETE FROM SIS_PERFIL_MODULO "
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND NroModulo=%" & CStr(pModulo)
		Else
			lSQL = "INSERT INTO SIS_PERFIL_MODULO"
			lSQL = lSQL & "(CodPerfil,NroModulo)"
			lSQL = lSQL & " VALUES ($[" & UCase(pCodPerfil) & "],%" & CStr(pModulo) & ")"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincModulo", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: ProcessaVincModulo", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' pModo 0 deletes the tipo de pessoa link; any other value inserts it without checking for an
	''' existing row. pCodTpPessoa is used as given.
	''' </summary>
	Public Sub ProcessaVincTipoPessoa(ByVal pCodPerfil As String, ByVal pCodTpPessoa As String, ByVal pModo As Short)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If pModo = 0 Then
			lSQL = "DELETE FROM SIS_PERFIL_TIPOPESSOA"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND CodTipoPessoa=$[" & pCodTpPessoa & "]"
		Else
			lSQL = "INSERT INTO SIS_PERFIL_TIPOPESSOA"
			lSQL = lSQL & "(CodPerfil,CodTipoPessoa)"
			lSQL = lSQL & " VALUES ($[" & UCase(pCodPerfil) & "],$[" & pCodTpPessoa & "])"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincTipoPessoa", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: ProcessaVincTipoPessoa", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Upserts a recurso privilege: a SELECT on profile, module and recurso decides between UPDATE
	''' and INSERT. Calling it twice with different privileges leaves one row holding the second
	''' value.
	''' </summary>
	Public Sub ProcessaVincRecurso(ByVal pCodPerfil As String, ByVal pModulo As Short, ByVal pCodRecurso As String, ByVal pPrivilegio As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		Dim lset As ADODB.Recordset
		
		lSQL = "SELECT CodRecurso FROM SIS_PERFIL_RECURSO"
		lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
		lSQL = lSQL & "] AND NroModulo=%" & CStr(pModulo)
		lSQL = lSQL & " AND CodRecurso=$[" & pCodRecurso & "]"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincRecurso", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		If Not lset.EOF Then
			lSQL = "UPDATE SIS_PERFIL_RECURSO "
			lSQL = lSQL & " SET Privilegio=$[" & pPrivilegio
			lSQL = lSQL & "] WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND NroModulo=%" & CStr(pModulo)
			lSQL = lSQL & " AND CodRecurso=$[" & pCodRecurso & "]"
		Else
			lSQL = "INSERT INTO SIS_PERFIL_RECURSO"
			lSQL = lSQL & " (CodPerfil,NroModulo,CodRecurso,Privilegio)"
			lSQL = lSQL & " VALUES ($[" & UCase(pCodPerfil) & "],%" & CStr(pModulo) & ",$[" & pCodRecurso & "],$[" & pPrivilegio & "])"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincRecurso", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		'Terminou sem problemas, retorna false
		mRetorno = 0
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: ProcessaVincRecurso", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Same upsert as ProcessaVincRecurso, applied to SIS_PERFIL_CUSTOM.
	''' </summary>
	Public Sub ProcessaVincCustom(ByVal pCodPerfil As String, ByVal pModulo As Short, ByVal pCodRecurso As String, ByVal pPrivilegio As String)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		Dim lset As ADODB.Recordset
		
		lSQL = "SELECT CodRecurso FROM SIS_PERFIL_CUSTOM"
		lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
		lSQL = lSQL & "] AND NroModulo=%" & CStr(pModulo)
		lSQL = lSQL & " AND CodRecurso=$[" & pCodRecurso & "]"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincCustom", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		If Not lset.EOF Then
			lSQL = "UPDATE SIS_PERFIL_CUSTOM "
			lSQL = lSQL & " SET Privilegio=$[" & pPrivilegio
			lSQL = lSQL & "] WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND NroModulo=%" & CStr(pModulo)
			lSQL = lSQL & " AND CodRecurso=$[" & pCodRecurso & "]"
		Else
			lSQL = "INSERT INTO SIS_PERFIL_CUSTOM"
			lSQL = lSQL & " (CodPerfil,NroModulo,CodRecurso,Privilegio)"
			lSQL = lSQL & " VALUES ($[" & UCase(pCodPerfil) & "],%" & CStr(pModulo) & ",$[" & pCodRecurso & "],$[" & pPrivilegio & "])"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincCustom", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		'Terminou sem problemas, retorna false
		mRetorno = 0
		
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: ProcessaVincCustom", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' pModo 0 deletes one lotação link. Any other value inserts only when that profile, empresa,
	''' filial and lotação row is absent, and returns 0 without writing when it is present.
	''' </summary>
	Public Sub ProcessaVincLotacao(ByVal pCodPerfil As String, ByVal pEmp As String, ByVal pFilial As Short, ByVal pLot As String, ByVal pModo As Short)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		Dim lset As ADODB.Recordset
		
		If pModo = 0 Then
			lSQL = "DELETE FROM SIS_PERFIL_LOTACAO"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND CodEmpresa=$[" & pEmp
			lSQL = lSQL & "] AND NroFilial=%" & CStr(pFilial)
			lSQL = lSQL & " AND CodLotacao=$[" & pLot & "]"
		Else
			lSQL = "SELECT CodPerfil FROM SIS_PERFIL_LOTACAO"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND CodEmpresa=$[" & pEmp
			lSQL = lSQL & "] AND NroFilial=%" & CStr(pFilial)
			lSQL = lSQL & " AND CodLotacao=$[" & pLot & "]"

			With oSql
				If .CR_Traduz(lSQL, False) Then
					lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincLotacao", 0)
					mRetorno = 2
					GoTo ProcImpressao
				End If
			End With
			
			' An existing link counts as success, so a repeated call with pModo 1 never fails on
			' this row.
			If Not lset.EOF Then
				mRetorno = 0
				GoTo ProcImpressao
			Else
				lSQL = "INSERT INTO SIS_PERFIL_LOTACAO "
				lSQL = lSQL & "(CodPerfil,CodEmpresa,NroFilial,CodLotacao)"
				lSQL = lSQL & " VALUES ("
				lSQL = lSQL & "$[" & UCase(pCodPerfil)
				lSQL = lSQL & "],$[" & pEmp & "],%" & CStr(pFilial) & ",$[" & pLot & "])"
			End If
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincLotacao", 0)
				mRetorno = 2
				GoTo ProcImpressao
			End If
		End With
		
		mRetorno = 0
		
ProcImpressao: 
		lset = Nothing
		Exit Sub
		
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: ProcessaVincLotacao", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' pModo 0 removes the filial link and then every lotação link for the same profile, empresa
	''' and filial, so no lotação stays linked under an unlinked filial. Any other value inserts
	''' only the filial link.
	''' </summary>
	Public Sub ProcessaVincFilial(ByVal pCodPerfil As String, ByVal pEmp As String, ByVal pFilial As Short, ByVal pModo As Short)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If pModo = 0 Then
			lSQL = "DELETE FROM SIS_PERFIL_FILIAL"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND CodEmpresa=$[" & pEmp
			lSQL = lSQL & "] AND NroFilial=%" & CStr(pFilial)
			
			With oSql
				If .CR_Traduz(lSQL, False) Then
					goBDCnx.Execute(.CR_SQLGerado)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincFilial", 0)
					mRetorno = 2
					Exit Sub
				End If
			End With
			
			' This second delete is only assembled here and is run by the shared block below.
			lSQL = "DELETE FROM SIS_PERFIL_LOTACAO"
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND CodEmpresa=$[" & pEmp
			lSQL = lSQL & "] AND NroFilial=%" & CStr(pFilial)
		Else
			lSQL = "INSERT INTO SIS_PERFIL_FILIAL "
			lSQL = lSQL & "(CodPerfil,CodEmpresa,NroFilial)"
			lSQL = lSQL & " VALUES ("
			lSQL = lSQL & "$[" & UCase(pCodPerfil)
			lSQL = lSQL & "],$[" & pEmp & "],%" & CStr(pFilial) & ")"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincFilial", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: ProcessaVincFilial", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' pModo 0 deletes only the empresa link; filial and lotação links under that empresa are left
	''' as they are.
	''' </summary>
	Public Sub ProcessaVincEmpresa(ByVal pCodPerfil As String, ByVal pEmp As String, ByVal pModo As Short)
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		
		If pModo = 0 Then
			lSQL = "DELETE FROM SIS_PERFIL_EMPRESA "
			lSQL = lSQL & " WHERE CodPerfil=$[" & UCase(pCodPerfil)
			lSQL = lSQL & "] AND CodEmpresa=$[" & pEmp & "]"
		Else
			lSQL = "INSERT INTO SIS_PERFIL_EMPRESA "
			lSQL = lSQL & "(CodPerfil,CodEmpresa)"
			lSQL = lSQL & " VALUES ("
			lSQL = lSQL & "$[" & UCase(pCodPerfil)
			lSQL = lSQL & "],$[" & pEmp & "])"
		End If
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				goBDCnx.Execute(.CR_SQLGerado)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: ProcessaVincEmpresa", 0)
				mRetorno = 2
				Exit Sub
			End If
		End With
		
		mRetorno = 0
		Exit Sub
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: ProcessaVincEmpresa", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Applies one privilege to every recurso of module pModulo whose RootKey equals pCodRecurso,
	''' for the profile in mCodigo. mCodigo must therefore hold the profile code, set through Codigo
	''' or Busca, rather than a value left by a link reader. Returns True once every row is written;
	''' success leaves mRetorno unchanged.
	''' </summary>
	Public Function AlteraPrivilegio(ByVal pModulo As Short, ByVal pCodRecurso As String, ByVal pPrivilegio As String) As Boolean
		On Error GoTo TrataErro
		
		Dim lSQL As String = ""
		Dim lset As ADODB.Recordset
		
		AlteraPrivilegio = False
		
		If Not gfInicializado Then
			Call oErro.CR_ExibeErros(1005, "", 16, "Perfil: AlteraPrivilegio", 1)
			Exit Function
		End If
		
		lSQL = "SELECT PR.*, RS.*"
		lSQL = lSQL & " FROM (SIS_RECURSO_SISTEMA RS LEFT JOIN SIS_PERFIL_RECURSO PR"
		lSQL = lSQL & " ON (RS.NroModulo=PR.NroModulo NULL"
		lSQL = lSQL & " AND RS.ItemKey=PR.CodRecurso NULL"
		lSQL = lSQL & " AND PR.CodPerfil NULL=$[" & mCodigo
		lSQL = lSQL & "])) WHERE RS.NroModulo=%" & CStr(pModulo)
		lSQL = lSQL & " AND RS.RootKey=$[" & pCodRecurso & "]"
		
		With oSql
			If .CR_Traduz(lSQL, False) Then
				lset = goBDCnx.Execute(.CR_SQLGerado, , 0)
			Else
				Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: AlteraPrivilegio", 0)
				mRetorno = 2
				Exit Function
			End If
		End With
		
		Do While Not lset.EOF
			' A Null CodRecurso means the LEFT JOIN found no link for this recurso, so a row is
			' inserted keyed by ItemKey; otherwise the existing link's privilege is updated.
			If Not IsNull6(lset.Fields("CodRecurso").Value) Then
				lSQL = "UPDATE SIS_PERFIL_RECURSO "
				lSQL = lSQL & " SET Privilegio=$[" & pPrivilegio
				lSQL = lSQL & "] WHERE CodPerfil=$[" & mCodigo
				lSQL = lSQL & "] AND NroModulo=%" & CStr(pModulo)
				lSQL = lSQL & " AND CodRecurso=$[" & lset.Fields("CodRecurso").Value & "]"
			Else
				lSQL = "INSERT INTO SIS_PERFIL_RECURSO"
				lSQL = lSQL & " (CodPerfil,NroModulo,CodRecurso,Privilegio)"
				lSQL = lSQL & " VALUES ($[" & mCodigo & "],%" & CStr(pModulo) & ",$[" & lset.Fields("ItemKey").Value & "],$[" & pPrivilegio & "])"
			End If
			With oSql
				If .CR_Traduz(lSQL, False) Then
					goBDCnx.Execute(.CR_SQLGerado)
				Else
					Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbNewLine & .CR_SQLGerado, 16, "Perfil: AlteraPrivilegio", 0)
					mRetorno = 2
					' Exiting here returns False, and the rows already processed stay written.
					Exit Function
				End If
			End With
			
			lset.MoveNext()
			DoEvents6()
		Loop 
		AlteraPrivilegio = True
		
		Exit Function
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: AlteraPrivilegio", 0)
		AlteraPrivilegio = False
	End Function
	
	''' <summary>
	''' Advances mDset and copies the new row with the reader that matches pModo: 0 empresa, 1
	''' módulo, 2 filial, 3 lotação, 4 recurso, 5 customização, and any other value tipo de pessoa.
	''' pModo must match the Busca method that filled mDset, because each reader expects its own
	''' column names.
	''' </summary>
	Public Sub LeProximoVinculo(ByVal pModo As Short)
		' Resume Next lets a failing MoveNext fall through without a message; the row readers
		' still report their own errors through their handlers.
		On Error Resume Next
		
		' Nothing means no search ran, or the last one released the cursor and then failed before
		' a new one was opened.
		If mDset Is Nothing Then
			mRetorno = 1
		Else
			mDset.MoveNext()
		
			If mDset.EOF Then
				mRetorno = 1
			Else
				If pModo = 0 Then
					Call sMoveDadosVincEmp()
				ElseIf pModo = 1 Then 
					Call sMoveDadosVincMod()
				ElseIf pModo = 2 Then 
					Call sMoveDadosVincFilial()
				ElseIf pModo = 3 Then 
					Call sMoveDadosVincLot()
				ElseIf pModo = 4 Then 
					Call sMoveDadosVincRecurso()
				ElseIf pModo = 5 Then 
					Call sMoveDadosVincCustom()
				Else
					Call sMoveDadosVincTpPessoa()
				End If
			End If
		End If
	End Sub
	
	''' <summary>
	''' Copies the current SIS_PERFIL row into the fields and sets mRetorno to 0 before handling the
	''' optional columns. A table without a Desabilitado column therefore still counts as success.
	''' </summary>
	Private Sub sMoveDados()
		On Error GoTo TrataErro
		
		mCodigo = "" & mDset.Fields("Codigo").Value
		mDenominacao = "" & mDset.Fields("Denominacao").Value
		mSupervisor = 0 & mDset.Fields("Supervisor").Value
		mPrivilegios = "" & mDset.Fields("Privilegios").Value
		mTipoPerfil = 0 & mDset.Fields("TipoPerfil").Value
		
		mRetorno = 0
		
		mDesabilitado = 0
		mDescricao = ""
		' Without the Desabilitado column, the optional fields keep the 0 and empty values set
		' just above.
		If Not CR_f77ExisteColunaTabela("SIS_PERFIL", "Desabilitado") Then Exit Sub
		
		mDesabilitado = 0 & mDset.Fields("Desabilitado").Value
		mDescricao = "" & mDset.Fields("Descricao").Value & mDset.Fields("Descricao1").Value & mDset.Fields("Descricao2").Value & mDset.Fields("Descricao3").Value & mDset.Fields("Descricao4").Value
		mDescricao = mDescricao & mDset.Fields("Descricao5").Value & mDset.Fields("Descricao6").Value & mDset.Fields("Descricao7").Value & mDset.Fields("Descricao8").Value & mDset.Fields("Descricao9").Value
		
		Exit Sub
		
TrataErro: 
		Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Perfil: MoveDados", 0)
		mRetorno = 2
	End Sub
	
	''' <summary>
	''' Moves to the next row of the cursor opened by Busca and loads it. At the end of the rows
	''' mRetorno becomes 1, which is the signal for a listing loop to stop.
	''' </summary>
	Public Sub LeProximo()
		On Error Resume Next
		
		If mDset Is Nothing Then
			mRetorno = 1
		Else
			mDset.MoveNext()
		
			If mDset.EOF Then
				mRetorno = 1
			Else
				Call sMoveDados()
			End If
		End If
	End Sub
	
	''' <summary>
	''' Releases the shared cursor reference; Dispose calls it.
	''' </summary>
	Private Sub Class_Terminate_VB6()
		On Error Resume Next
		
		mDset = Nothing
	End Sub
	
	Public Sub Dispose() Implements System.IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
	
	''' <summary>
	''' The disposing flag is not consulted; both paths release mDset the same way.
	''' </summary>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		Class_Terminate_VB6()
	End Sub
End Class
