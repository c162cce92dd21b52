Option Strict Off
Option Explicit On

Imports ADODB

<System.Runtime.InteropServices.ProgId("CRSegMgr80.Perfis")> _
<VBLibrary.VB6Object("CRSegMgr80.Perfis")> _
Public Class Perfis
  Implements System.Collections.IEnumerable
	'----------------------------------------------------------'
	'Módulo:    Gerencia De Segurança                          '
	'Função:    Instanciar uma Coleção de Perfis para o Usuário'
	'----------------------------------------------------------'
	
  Private mcolPerfis As New Collection

  ''' <summary>
  ''' Carrega empties the collection, then refills it with one loaded Perfil for each profile row of
  ''' the user ID, which is upper-cased before it goes into the query. It returns the count, or -1
  ''' after a runtime error with the collection emptied again. If the SQL cannot be translated, or a
  ''' Perfil sets Retorno, it exits with the default 0, keeping any profiles already added.
  ''' </summary>
  Public Function Carrega(pUsrID As String) As Integer
  Dim dsetP As Recordset, sSql As String, oPerfil As Perfil
  On Error GoTo Erro_Carrega
    '
    mcolPerfis = New Collection
    '
    sSql = "SELECT UP.* FROM SIS_USUARIO_PERFIL UP"
    '
    sSql = sSql & " WHERE UP.CodUsuario=$[" & UCase(pUsrID) & "]"
    '
    sSql = sSql & " ORDER BY UP.CodPerfil"
    '
    With oSql
      If .CR_Traduz(sSql, False) Then
        dsetP = goBDCnx.Execute(.CR_SQLGerado, , 0)
      Else
        Call oErro.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, 16, "Usuario: BuscaPerfil", 0)
        Exit Function
      End If
    End With
    '
    While Not dsetP.EOF
      '
      oPerfil = New Perfil
      oPerfil.Codigo = dsetP("CodPerfil").Value
      oPerfil.Busca(False)
      If oPerfil.Retorno Then Exit Function
      ' Each profile is keyed "P" plus its code, so CodPerfil "ADM" becomes "PADM". A repeated
      ' code raises an error, which is handled by returning -1.
      mcolPerfis.Add(oPerfil, "P" & dsetP("CodPerfil").Value)
      '
      dsetP.MoveNext()
      '
    End While
    Carrega = mcolPerfis.Count
    '
    dsetP = Nothing
    oPerfil = Nothing
    '
    Exit Function
Erro_Carrega:
    Call oErro.CR_ExibeErros(Err.Number, Err.Description, 16, "Usuario: BuscaPerfil", 0)
  '
  mcolPerfis = New Collection
  '
  Carrega = -1
  '
  End Function

  ''' <summary>
  ''' Dispatch id -4 is the standard COM enumerator id, so For Each over this class yields the
  ''' Perfil objects in CodPerfil order, as loaded by Carrega.
  ''' </summary>
  <System.Runtime.InteropServices.DispId(-4)> _
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    GetEnumerator = mcolPerfis.GetEnumerator
  End Function

End Class
