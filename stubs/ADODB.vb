' Stand-in for ADODB (Microsoft ActiveX Data Objects, a Windows COM library that cannot be had here).
' The connection runs over SQLite through Microsoft.Data.Sqlite; only the members the callers use.
Imports Microsoft.Data.Sqlite

Namespace ADODB

  Public Enum CommandTypeEnum
    adCmdUnspecified = -1
  End Enum

  Public Class Connection
    Private mCnx As SqliteConnection
    Private mTrans As SqliteTransaction

    Public Sub Open(ByVal ConnectionString As String)
      mCnx = New SqliteConnection(ConnectionString)
      mCnx.Open()
    End Sub

    ' Runs the text; a failing statement raises the provider's error. The rows read come back in
    ' the Recordset.
    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
      Dim oRs As New Recordset
      Using oCmd As SqliteCommand = mCnx.CreateCommand()
        oCmd.CommandText = CommandText
        oCmd.Transaction = mTrans
        Using oLeitor As SqliteDataReader = oCmd.ExecuteReader()
          oRs.Carrega(oLeitor)
          RecordsAffected = oLeitor.RecordsAffected
        End Using
      End Using
      Return oRs
    End Function

    Public Sub BeginTrans()
      mTrans = mCnx.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
      mTrans.Commit()
      mTrans = Nothing
    End Sub

    Public Sub RollbackTrans()
      mTrans.Rollback()
      mTrans = Nothing
    End Sub

    Public Sub Close()
      mCnx.Close()
    End Sub
  End Class

  Public Class Field
    Private ReadOnly mValor As Object

    Friend Sub New(ByVal pValor As Object)
      mValor = pValor
    End Sub

    ' SQL NULL comes back as DBNull.Value.
    Public ReadOnly Property Value As Object
      Get
        Return mValor
      End Get
    End Property
  End Class

  Public Class Recordset
    ' Field names match case-insensitively; with a name twice, the first column wins.
    Private ReadOnly mColunas As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mLinhas As New List(Of Object())
    Private mPosicao As Integer

    Friend Sub Carrega(ByVal pLeitor As SqliteDataReader)
      For i As Integer = 0 To pLeitor.FieldCount - 1
        mColunas.TryAdd(pLeitor.GetName(i), i)
      Next
      While pLeitor.Read()
        Dim vLinha(pLeitor.FieldCount - 1) As Object
        pLeitor.GetValues(vLinha)
        mLinhas.Add(vLinha)
      End While
    End Sub

    Public ReadOnly Property EOF As Boolean
      Get
        Return mPosicao >= mLinhas.Count
      End Get
    End Property

    Public Sub MoveNext()
      If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
      mPosicao += 1
    End Sub

    Public ReadOnly Property Fields(ByVal Name As String) As Field
      Get
        Return New Field(mLinhas(mPosicao)(mColunas(Name)))
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Name As String) As Field
      Get
        Return Fields(Name)
      End Get
    End Property
  End Class

End Namespace
