Module CRSegMgrLib
    ''' <summary>
    ''' Each helper below is a single instance shared by every caller in this project.
    ''' </summary>
    Public oLib As New CRLib80.CRBiblioteca
    Public oSql As New CRSql80.CRSql
    Public oErro As New CRErro80.CRGerenciadorDeErros
    Public oFAD As New CRLibFAD80.CRFncAccessoDados
    '
    Public goBDCnx As ADODB.Connection
    '
    Public giBDClasse As Short
    '
    Public gsUserID As String = ""
    '
    'Define se o sistema foi inicializado
    Public gfInicializado As Boolean
    '
    'Indica se o usuário é supervisor
    Public giSupervisor As Short
End Module
