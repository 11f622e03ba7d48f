Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Namespace GalvaRa
''' <summary>
''' Runs SQL commands with up to ten attempts, opening a new connection for each one.
''' </summary>
Public Class SQLServerAccess

  ''' <summary>
  ''' RowsAffected and NoReturn behave the same, since both return ExecuteNonQuery's count.
  ''' </summary>
  Public Enum enuReturn
    DataTable
    FirstResult
    RowsAffected
    NoReturn
  End Enum

  ''' <summary>
  ''' The runtime type of the result depends on eReturn: a scalar value, a DataTable, or an Integer
  ''' row count.
  ''' </summary>
  Public Shared Function ExecuteCommand(ByVal sConnectionString As String,
                                       ByVal sStoredProc As String,
                                       ByVal lstParameters As System.Collections.Generic.List(Of SqlParameter),
                                       ByVal eReturn As enuReturn,
                                       Optional ByVal eCommandType As CommandType = CommandType.StoredProcedure,
                                       Optional iTimeoutSec As Integer = -1) As Object


    Dim oResult As Object = Nothing

    ' Attempt counter: attempts 1 to 9 retry after failure, and the 10th rethrows.
    Dim iTries As Int16 = 0

    While True

      Using oConnect As New SqlConnection(sConnectionString),
            oCommand As New SqlCommand(sStoredProc, oConnect)
        Try
          iTries += 1

          oCommand.CommandType = eCommandType

          If iTimeoutSec = -1 Then
            ' -1 selects the larger of the connection timeout and the command's default timeout.
            oCommand.CommandTimeout = Math.Max(oConnect.ConnectionTimeout, oCommand.CommandTimeout)
          Else
            oCommand.CommandTimeout = iTimeoutSec
          End If

          If lstParameters IsNot Nothing Then
            For Each oItem As System.Data.SqlClient.SqlParameter In lstParameters
              ' The same SqlParameter objects are added again on each attempt. This works only
              ' because Finally clears the collection, since a parameter cannot belong to two
              ' collections at once.
              oCommand.Parameters.Add(oItem)
            Next
          End If

          oConnect.Open()

          Select Case eReturn
            Case enuReturn.FirstResult
              oResult = oCommand.ExecuteScalar

            Case enuReturn.DataTable
              oResult = New System.Data.DataTable
              CType(oResult, System.Data.DataTable).Load(oCommand.ExecuteReader)

            Case enuReturn.RowsAffected, enuReturn.NoReturn
              oResult = oCommand.ExecuteNonQuery()

          End Select

          Exit While
        Catch ex As Exception
          If iTries < 10 Then
            ' Each failure waits 100 ms, so ten attempts add roughly 0.9 s of delay before the
            ' final exception.
            Threading.Thread.Sleep(100)
          Else
            Throw ex
          End If
        Finally
          oConnect.Close()
          ' Detaches the caller's parameters so the next attempt, or a later call, can reuse them.
          oCommand.Parameters.Clear()
        End Try
      End Using
    End While

    Return oResult
  End Function

  ''' <summary>
  ''' Loads query results into a DataTable and binds it to objList. objList's DataSource,
  ''' DisplayMember and ValueMember are resolved at run time, so an object without them throws and
  ''' is retried like any other failure.
  ''' </summary>
  Public Shared Sub FillListUsingCommand(ByVal sConnectionString As String,
                                        ByVal sStoredProc As String,
                                        ByVal lstParameters As System.Collections.Generic.List(Of SqlParameter),
                                        ByRef objList As Object,
                                        ByVal sNameColumn As String,
                                        ByVal sKeyColumn As String,
                                        Optional ByVal eCommandType As CommandType = CommandType.StoredProcedure)

    Dim dt As New DataTable
    Dim iTries As Int16 = 0

    While True

      Using oConnect As New SqlConnection(sConnectionString),
            oCommand As New SqlCommand(sStoredProc, oConnect)
        Try
          iTries += 1

          oCommand.CommandType = eCommandType
          oCommand.CommandTimeout = 90

          If lstParameters IsNot Nothing Then
            ' This is re-added on each attempt and is detached again in Finally.
            oCommand.Parameters.AddRange(lstParameters.ToArray)
          End If

          oConnect.Open()

          ' dt is shared across attempts, so Clear discards rows left by a failed partial load
          ' before reloading.
          dt.Clear()
          dt.Load(oCommand.ExecuteReader)

          With objList
            .DataSource = dt
            .DisplayMember = sNameColumn
            .ValueMember = sKeyColumn
          End With

          Exit While
        Catch ex As Exception
          If iTries < 10 Then
            System.Threading.Thread.Sleep(100)
          Else
            ' Rethrows only after the tenth consecutive failure.
            Throw ex
          End If
        Finally
          oConnect.Close()
          oCommand.Parameters.Clear()
        End Try
      End Using
    End While

  End Sub

End Class
End Namespace
