Imports HazMat.DataStore.Abstractions

''' <summary>
''' Batch lookups through the batch store.
''' </summary>
Public Class cBatch

    ''' <summary>
    ''' The batch's row, Nothing with Invalid when no batch has that number.
    ''' </summary>
    Public Shared Async Function GetBatchInfoObject(BatchNo As String) As Task(Of Tuple(Of cRetval, HZP_Batch_Info))
        Try
            Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
            Dim batch As HZP_Batch_Info = (Await storeManager.Batch_InfoStore.GetBatchByBatchNo(BatchNo)).FirstOrDefault()
            If batch Is Nothing Then Return New Tuple(Of cRetval, HZP_Batch_Info)(New cRetval(eRetval.Invalid, String.Format("No Batch was found for the Batch Number ({0}).", BatchNo)), Nothing)
            Return New Tuple(Of cRetval, HZP_Batch_Info)(New cRetval(eRetval.Valid), batch)
        Catch ex As Exception
            Return New Tuple(Of cRetval, HZP_Batch_Info)(New cRetval(eRetval.Error, "Exception within cBatch.GetBatchInfoObject(). Ex = " & ex.Message), Nothing)
        End Try
    End Function

End Class
