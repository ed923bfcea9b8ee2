Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' The Evlavel database, reached through the connection string named "Evlavel" in the program's config file.
''' A failed ExecuteStatement does not throw: it sets KHErrorCode and KHError.
''' </summary>
Public Class KHData
    Implements IDisposable

    ''' <summary>
    ''' Single connection shared by every method; it is opened on demand and stays open between
    ''' calls only while callers pass bKeepConnectionOpen as True.
    ''' </summary>
    Private ReadOnly moConnection As SqlConnection

    Public Sub New()
        ' Only builds the connection object; nothing reaches the server until a statement runs. A
        ' config without an "Evlavel" entry makes this line throw.
        moConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("Evlavel").ConnectionString)
    End Sub

    Public ReadOnly Property EvlavelServer As String
        Get
            Return moConnection.DataSource
        End Get
    End Property

    Public ReadOnly Property EvlavelDatabase As String
        Get
            Return moConnection.Database
        End Get
    End Property

    Public ReadOnly Property ConnectionIsOpen As Boolean
        Get
            Return moConnection.State = ConnectionState.Open
        End Get
    End Property

    ''' <summary>
    ''' Holds the last failure's SQL error number or -1; a later successful call does not reset it.
    ''' </summary>
    Public Property KHErrorCode As Integer = 0

    Public Property KHError As String = String.Empty

    Private Sub OpenConnection()
        ' Skipping an already open connection lets kept-open calls reuse it, since opening an open
        ' SqlConnection throws.
        If moConnection.State <> ConnectionState.Open Then
            moConnection.Open()
        End If
    End Sub

    Public Sub ExecuteStatement(ByVal sSQL As String, ByVal bKeepConnectionOpen As Boolean)
        Dim oTransaction As SqlTransaction = Nothing
        Try
            OpenConnection()
            oTransaction = moConnection.BeginTransaction()
            Using oCommand As New SqlCommand(sSQL, moConnection, oTransaction)
                oCommand.ExecuteNonQuery()
            End Using
            oTransaction.Commit()
        Catch ex As Exception
            ' Nothing here means opening the connection or BeginTransaction failed, so there is
            ' nothing to roll back.
            If oTransaction IsNot Nothing Then
                Try
                    ' Errors are swallowed so that the original failure, not the rollback's, is
                    ' the one recorded below.
                    oTransaction.Rollback()
                Catch

                End Try
            End If
            ' A refused connection is a SqlException with Number 0, so it gets -1 like any other failure.
            Dim oSqlException As SqlException = TryCast(ex, SqlException)
            If oSqlException IsNot Nothing AndAlso oSqlException.Number <> 0 Then
                KHErrorCode = oSqlException.Number
            Else
                KHErrorCode = -1
            End If
            KHError = ex.Message
        Finally
            If oTransaction IsNot Nothing Then
                oTransaction.Dispose()
            End If
            ' Runs on failure too, so a kept-open connection survives errors and ConnectionIsOpen
            ' shows its real state.
            If Not bKeepConnectionOpen Then
                CloseConnection()
            End If
        End Try
    End Sub

    Public Function FillDataSetFromStatementWithoutTransaction(ByVal sSQL As String, ByVal bKeepConnectionOpen As Boolean) As DataSet
        ' No Catch: errors reach the caller, while Finally still closes the connection unless it
        ' is kept open.
        Try
            OpenConnection()
            Dim oDS As New DataSet
            Using oAdapter As New SqlDataAdapter(sSQL, moConnection)
                oAdapter.Fill(oDS)
            End Using
            Return oDS
        Finally
            If Not bKeepConnectionOpen Then
                CloseConnection()
            End If
        End Try
    End Function

    Public Sub CloseConnection()
        moConnection.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moConnection.Dispose()
    End Sub
End Class
