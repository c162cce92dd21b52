' Stand-in for CRLibFAD80, the ERP's data access functions. A module option is read from the
' environment variable CRSEG_OPCAO_<module>_<option> (module 9, option 2: months of password
' history kept); False when it is not set.
Namespace CRLibFAD80

  Public Class CRFncAccessoDados
    Public Function CR_fGetOpcaoModulo(ByVal pModulo As Integer, ByVal pOpcao As Integer, ByRef pValor As String) As Boolean
      Dim sValor As String = Environment.GetEnvironmentVariable("CRSEG_OPCAO_" & pModulo & "_" & pOpcao)
      If sValor Is Nothing Then Return False
      pValor = sValor
      Return True
    End Function
  End Class

End Namespace
