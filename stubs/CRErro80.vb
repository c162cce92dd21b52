' Stand-in for CRErro80, the error manager that shows the library's messages in a message box.
' Here the message is one line on standard error (origin, number, text); the box's only button,
' OK (1), is the answer. No message texts are made up for the numbers.
Namespace CRErro80

  Public Class CRGerenciadorDeErros
    Public Function CR_ExibeErros(ByVal pNumero As Integer, ByVal pTexto As String, ByVal pEstilo As Integer, ByVal pOrigem As String, ByVal pTipo As Integer) As Short
      Console.Error.WriteLine((pOrigem & ": " & pNumero & " " & pTexto.Replace(vbCr, " ").Replace(vbLf, " ")).TrimEnd())
      Return 1
    End Function
  End Class

End Namespace
