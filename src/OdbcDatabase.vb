Imports System.Data.Odbc

Class OdbcDatabase : Implements IDisposable

    Private mCon As OdbcConnection
    Private mTrans As OdbcTransaction
    Private mBolTransactional As Boolean
    Private mStrError As String
    ''' <summary>
    ''' Holds only the last error and is never cleared by a later success.
    ''' </summary>
    Friend ReadOnly Property StrError() As String
        Get
            Return mStrError
        End Get
    End Property

    Public Sub New(ByVal pBolTransactional As Boolean)
        mBolTransactional = pBolTransactional
    End Sub

    Friend Function DatabaseOpen(ByVal pStrDBServer As String, ByVal pStrDBPort As String, ByVal pStrDBUser As String, ByVal pStrDBPass As String, ByVal pStrCompanyId As String) As Boolean
        Try
            ' The database name is built from the company id, e.g. id "7" gives "lorlenexM2_7".
            mCon = New OdbcConnection("driver={MySQL ODBC 5.3 ANSI Driver};server=" & pStrDBServer &
                                      ";Port=" & pStrDBPort &
                                     ";Option=0;database=" & "lorlenexM2_" & pStrCompanyId &
                                     ";uid=" & pStrDBUser & ";pwd=" & pStrDBPass)
            mCon.Open()
            Return True
        Catch ex As Exception
            mStrError = "Error " & ex.Message & " In " & "EDB.DatabaseOpen(" & ex.Source & ")"
            Return False
        End Try
    End Function
    Friend Sub DatabaseClose()
        mCon.Close()
    End Sub

    ''' <summary>
    ''' Returns True only when at least one row with at least one column was read and no error
    ''' followed; an empty result returns False without setting StrError. Each "?" in the command
    ''' takes the next of pParams.
    ''' </summary>
    Friend Function DBSelect(ByVal pStrSQLCommand As String, ByRef pStrValues As List(Of List(Of String)), ByVal ParamArray pParams() As Object) As Boolean
        pStrValues.Clear()
        Dim lBolReturn As Boolean
        Dim lOCDReader As OdbcDataReader = Nothing
        Try
            Dim lList As List(Of String)
            Dim lInt As Integer

            ' Open Reader and read
            Dim lOCDCommand As New OdbcCommand(pStrSQLCommand)
            lOCDCommand.Connection = mCon
            AddParams(lOCDCommand, pParams)
            ' Reads join the pending transaction, if any, so they see this object's uncommitted
            ' changes.
            lOCDCommand.Transaction = mTrans
            lOCDReader = lOCDCommand.ExecuteReader()
            Do While lOCDReader.Read
                lList = New List(Of String)
                For lInt = 0 To lOCDReader.FieldCount - 1
                    ' A database NULL is read as Nothing.
                    lList.Add(If(lOCDReader.IsDBNull(lInt), Nothing, CStr(lOCDReader.Item(lInt))))
                    lBolReturn = True
                Next
                pStrValues.Add(lList)
            Loop
            lOCDReader.Close()
            Return lBolReturn
        Catch ex As Exception
            If lOCDReader IsNot Nothing Then lOCDReader.Close()
            mStrError = "Error " & ex.Message & " In " & "EDB.DBSelect(" & ex.Source & ")"
            Return False
        End Try
    End Function

    Friend Function DBExecute(ByVal pStrSQLCommand As String, ByVal ParamArray pParams() As Object) As Boolean
        Try
            ' When transactional, the transaction is begun lazily by the first command and stays
            ' open until DBCommit or a failure.
            If mBolTransactional And mTrans Is Nothing Then
                mTrans = mCon.BeginTransaction()
            End If
            Dim lOCDCommand As New OdbcCommand(pStrSQLCommand)
            lOCDCommand.Connection = mCon
            lOCDCommand.Transaction = mTrans
            AddParams(lOCDCommand, pParams)
            lOCDCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ' A failure rolls back every command run since the transaction began, not just this
            ' one, and clears it so the next call starts a fresh transaction.
            If mBolTransactional And mTrans IsNot Nothing Then
                mTrans.Rollback()
                mTrans = Nothing
            End If
            mStrError = "Error " & ex.Message & " In " & "EDB.DBExecute(" & ex.Source & ")"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Binds each value to the next "?" of the command; Nothing is written as an empty text.
    ''' </summary>
    Private Sub AddParams(ByVal pOCDCommand As OdbcCommand, ByVal pParams() As Object)
        For Each lParam As Object In pParams
            pOCDCommand.Parameters.AddWithValue("?", If(lParam, ""))
        Next
    End Sub
    Friend Function DBGetColumn(ByVal pStrTable As String, ByVal pStrField As String) As DataColumn
        ' The table's columns come from an empty select on it, inside the pending transaction.
        Dim daSchema As New System.Data.DataTable
        Dim lODAdapter As New OdbcDataAdapter(New OdbcCommand("SELECT * FROM " & pStrTable & " WHERE 1=0", mCon, mTrans))
        lODAdapter.FillSchema(daSchema, SchemaType.Source)
        Return daSchema.Columns(pStrField)
    End Function
    ''' <summary>
    ''' Always returns True; it does nothing when not transactional or when no command is pending.
    ''' </summary>
    Friend Function DBCommit() As Boolean
        If mBolTransactional And mTrans IsNot Nothing Then
            mTrans.Commit()
            mTrans = Nothing
        End If
        Return True
    End Function
    'Must be called else database could be locked, even when application are closed.
    '--------------------------------------------------------------------
#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing And mCon IsNot Nothing Then
                mCon.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
