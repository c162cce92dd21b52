' Stand-in for CRLib80, the ERP's general library. The security manager creates it but calls
' none of its members.
Namespace CRLib80

  Public Class CRBiblioteca
  End Class

End Namespace
