Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.ProgId("CRSegMgr80.Privilegio")> _
<VBLibrary.VB6Object("CRSegMgr80.Privilegio")> _
Public Class Privilegio
	'----------------------------------------------------------'
	'Módulo:    Gerencia De Segurança                          '
	'Função:    Nível e Privilégios do Usuário em um Módulo    '
	'----------------------------------------------------------'

  'Nível: 0 Supervisor, 1 Operador, 2 conforme o perfil
  Public Property Nivel As Short
  Public Property Denominacao As String = ""
  'Máscara "1111": consultar, incluir, alterar, excluir
  Public Property Opcoes As String = ""
End Class
