' Stand-in for CRSql80, the translator of the library's SQL notation into the database's SQL
' (here SQLite's):
'   $[text]  a string, up to the first "]"; a "'" inside is doubled
'   %n       a number, which may be negative
'   @d/m/yyyy (or yyyy-mm-dd, as dates are stored) a date as 'yyyy-mm-dd', so that dates compare
'            and sort as text; "@" with no date is NULL
'   NULL     right after a column inside a join's ON clause marks the outer side of the join;
'            the text says LEFT JOIN already, so the marker is dropped. Any other NULL stays.
Imports System.Globalization
Imports System.Text

Namespace CRSql80

  Public Class CRSql
    Public Property CR_DBClasse As Integer
    Public Property CR_DBEsquema As String = ""
    Public Property CR_SQLGerado As String = ""
    Public Property CR_MsgErro As String = ""

    Private Shared ReadOnly mPalavrasAntesDeNull As String() = {"IS", "NOT", "AND", "OR", "ON"}

    Public Function CR_Traduz(ByVal pSQL As String, Optional ByVal pOpcao As Boolean = True) As Boolean
      Dim sb As New StringBuilder
      Dim i As Integer = 0
      Dim sPalavraAnterior As String = ""
      Dim fNoOn As Boolean = False

      CR_SQLGerado = pSQL
      CR_MsgErro = ""
      While i < pSQL.Length
        Dim c As Char = pSQL(i)
        If c = "$"c AndAlso i + 1 < pSQL.Length AndAlso pSQL(i + 1) = "["c Then
          Dim iFim As Integer = pSQL.IndexOf("]"c, i + 2)
          If iFim < 0 Then Return Falha("Unterminated string $[ at position " & i + 1)
          sb.Append("'"c).Append(pSQL.Substring(i + 2, iFim - i - 2).Replace("'", "''")).Append("'"c)
          i = iFim + 1
          sPalavraAnterior = ""
        ElseIf c = "%"c Then
          Dim iIni As Integer = i + 1
          i = iIni
          If i < pSQL.Length AndAlso pSQL(i) = "-"c Then i += 1
          While i < pSQL.Length AndAlso (Char.IsDigit(pSQL(i)) OrElse pSQL(i) = "."c)
            i += 1
          End While
          Dim sNumero As String = pSQL.Substring(iIni, i - iIni)
          If Not Double.TryParse(sNumero, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing) Then Return Falha("Bad number %" & sNumero)
          sb.Append(sNumero)
          sPalavraAnterior = ""
        ElseIf c = "@"c Then
          Dim iIni As Integer = i + 1
          i = iIni
          While i < pSQL.Length AndAlso (Char.IsDigit(pSQL(i)) OrElse pSQL(i) = "/"c OrElse pSQL(i) = "-"c)
            i += 1
          End While
          Dim sData As String = pSQL.Substring(iIni, i - iIni)
          Dim dData As Date
          If sData = "" Then
            sb.Append("NULL")
          ElseIf Date.TryParseExact(sData, {"d/M/yyyy", "yyyy-M-d"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dData) Then
            sb.Append(dData.ToString("\'yyyy-MM-dd\'", CultureInfo.InvariantCulture))
          Else
            Return Falha("Bad date @" & sData)
          End If
          sPalavraAnterior = ""
        ElseIf Char.IsLetter(c) OrElse c = "_"c Then
          Dim iIni As Integer = i
          While i < pSQL.Length AndAlso (Char.IsLetterOrDigit(pSQL(i)) OrElse pSQL(i) = "_"c OrElse pSQL(i) = "."c)
            i += 1
          End While
          Dim sPalavra As String = pSQL.Substring(iIni, i - iIni)
          Dim sMaiuscula As String = sPalavra.ToUpperInvariant()
          If sMaiuscula = "NULL" AndAlso fNoOn AndAlso sPalavraAnterior <> "" AndAlso Array.IndexOf(mPalavrasAntesDeNull, sPalavraAnterior.ToUpperInvariant()) < 0 Then
            ' Outer join marker: dropped
          Else
            sb.Append(sPalavra)
          End If
          Select Case sMaiuscula
            Case "ON"
              fNoOn = True
            Case "JOIN", "WHERE", "ORDER", "GROUP"
              fNoOn = False
          End Select
          sPalavraAnterior = sPalavra
        Else
          sb.Append(c)
          i += 1
          If Not Char.IsWhiteSpace(c) Then sPalavraAnterior = ""
        End If
      End While
      CR_SQLGerado = sb.ToString()
      Return True
    End Function

    Private Function Falha(ByVal pMsg As String) As Boolean
      CR_MsgErro = pMsg
      Return False
    End Function
  End Class

End Namespace
