' Stand-in for VBLibrary, the run-time of the VB6 to VB.NET migration: the members the library
' calls, with VB6 meanings, handed on to Microsoft.VisualBasic where it does the work.
Imports System.Globalization

Namespace VBLibrary

  <AttributeUsage(AttributeTargets.Class)>
  Public Class VB6ObjectAttribute
    Inherits Attribute

    Public Sub New(ByVal pProgId As String)
    End Sub
  End Class

  Public Module VB6Methods
    ' No message loop to pump here.
    Public Sub DoEvents6()
    End Sub

    Public Function Len6(ByVal pTexto As String) As Integer
      Return Len(pTexto)
    End Function

    Public Function String6(ByVal pQtd As Integer, ByVal pCaracter As String) As String
      Return StrDup(pQtd, pCaracter)
    End Function

    ' As in VB6, "mm" in a date pattern is the month; the result is the same in every culture.
    Public Function Format6(ByVal pValor As Object, ByVal pFormato As String, ByVal pPrimeiroDiaSemana As Integer, ByVal pPrimeiraSemanaAno As Integer) As String
      If TypeOf pValor Is Date Then pFormato = pFormato.Replace("mm", "MM").Replace("/", "\/")
      Return CType(pValor, IFormattable).ToString(pFormato, CultureInfo.InvariantCulture)
    End Function
  End Module

  Public Module VB6VariantMethods
    ' Chr of the code as a character of that number (VB6 used the ANSI code page above 127).
    Public Function Chr6(ByVal pCodigo As Integer) As String
      Return ChrW(pCodigo)
    End Function

    Public Function DateAdd6(ByVal pIntervalo As String, ByVal pNumero As Double, ByVal pData As Object) As Date
      Return DateAdd(pIntervalo, pNumero, pData)
    End Function

    Public Function IsNull6(ByVal pValor As Object) As Boolean
      Return pValor Is Nothing OrElse IsDBNull(pValor)
    End Function
  End Module

  Public Module VB6ArrayMethods
    Public Function UBound6(ByVal pArray As Array, ByVal pDimensao As Integer) As Integer
      Return UBound(pArray, pDimensao)
    End Function

    Public Sub Erase6(Of T)(ByRef pArray As T())
      pArray = Nothing
    End Sub
  End Module

  Public Module VisualBasic6_Support
    ' The stand-in has nothing to start.
    Public Sub EnsureVB6LibraryInitialization()
    End Sub
  End Module

End Namespace
