' Checks the inputs for a label print job and looks up the printer, container and optional waste
' item records through the IStoreManager that the Xamarin.Forms DependencyService resolves. It
' then passes those records to HZ5006.PrintLabelNative. Control runs top to bottom, and the first
' missing input or record returns a Msg_Action with Type 3 and a message, so later lookups run
' only after earlier checks pass. The Try block covers only the label type conversion and the
' print call, and any exception there is reported as Type 1.
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms
Imports HazMatDLL.SubRoutines

Public Class PrintLablesForWaste

    Public Async Function PrintLabels(StoarageUnit As String, PrinterSite As String, StorageUnitPrinter As String, LabelType As String,
           LabelFormatName_UnitLabel As String, NoOfLables_Unit As Integer, Printer_TrackedItemLabel As String, NoOfLabels_TrackedItem As Integer,
           TrackedItemID As String, Optional TypeOfClassification As cEnums.eTypeOfClassification = cEnums.eTypeOfClassification.DontReClassify,
           Optional PrintBatchLabel As Boolean = False, Optional LabelFormatName_BatchLabel As String = "", Optional BatchNo As String = "") _
           As Task(Of Msg_Action)

        Dim msgAction As Msg_Action = New Msg_Action
        Dim store As IStoreManager = DependencyService.Get(Of IStoreManager)()
        Dim HZP_Printers As List(Of HZP_Printers) = New List(Of HZP_Printers)
        Dim HZP_Printer As HZP_Printers = Nothing
        Dim HZP_StorageUnit As HZP_Storage_Units = Nothing
        Dim HZP_StorageUnits As List(Of HZP_Storage_Units) = New List(Of HZP_Storage_Units)
        Dim ListTrackedItemIDData As List(Of HZP_TrackingID)

        'Printer Stage 1 - Get the Printer recends and check they exist. 

        HZP_Printers = Await store.
            PrinterStore.
            GetPrinterBySiteAndPrinter(PrinterSite, StorageUnitPrinter)

        ' When several rows match the site and printer pair, only the first is used. Type 3 is the
        ' code this method uses for every validation failure.
        If HZP_Printers.Count = 0 Then
            msgAction.Type = 3
            msgAction.Message = String.Format("Print Issue - No Printer record was found for the Site ({0}) & Printer ({1}).", PrinterSite, StorageUnitPrinter)
            Return msgAction
        Else
            HZP_Printer = HZP_Printers(0)
        End If

        ' A batch label needs both a format name and a batch number, and both are checked before
        ' any container lookup runs.
        If PrintBatchLabel Then
            If String.IsNullOrWhiteSpace(LabelFormatName_BatchLabel) Then
                'error - we need to return msg
                msgAction.Type = 3
                msgAction.Message = String.Format("Print Issue - The (Label Format) for the (Batch Label) has not been specified.")
                Return msgAction
            End If

            If String.IsNullOrWhiteSpace(BatchNo) Then
                'error - we need to return msg
                msgAction.Type = 3
                msgAction.Message = String.Format("Print Issue - The (Batch #) for the (Batch Label) has not been specified.")
                Return msgAction
            End If
        End If

        ' A container ID is required only when no batch label is printed. A batch-only job can
        ' therefore pass with a blank container, and HZP_StorageUnit then stays Nothing when it is
        ' passed to the print call.
        If Not PrintBatchLabel Then
            If String.IsNullOrWhiteSpace(StoarageUnit) Then
                'error - we need to return msg
                msgAction.Type = 3
                msgAction.Message = String.Format("Print Issue - No Container ID has been specified.")
                Return msgAction
            End If
        End If

        ' On a batch job, a container ID that is not blank is still looked up and must exist, or
        ' the job stops here.
        If Not String.IsNullOrWhiteSpace(StoarageUnit) Then

            'Printer Stage 2 - Get the Container/unit recent and check they exist. 

            HZP_StorageUnits = Await store.
                      StorageUnitStore.
                      GetStorageUnitsByUnit(False, StoarageUnit, False)

            If HZP_StorageUnits.Count = 0 Then
                msgAction.Type = 3
                msgAction.Message = String.Format("Print Issue - No Container record was found for the Container ID ({0}).", StoarageUnit)
                Return msgAction
            Else
                HZP_StorageUnit = HZP_StorageUnits(0)
            End If
        End If

        Dim trackedItemIDData As HZP_TrackingID = Nothing

        ' The waste item lookup runs only when the ID, the printer and a positive label count are
        ' all given. For example, NoOfLabels_TrackedItem = 0 skips it, and trackedItemIDData is
        ' passed on as Nothing.
        If Not String.IsNullOrWhiteSpace(TrackedItemID) AndAlso Not String.IsNullOrWhiteSpace(Printer_TrackedItemLabel) AndAlso NoOfLabels_TrackedItem > 0 Then

            'Printer Stage 2.5 - If applicable, get the Waste Item recent and check they exist. 
            'Printer Stage 2.5 - Or do nothing if no TrackedItemID.

            ListTrackedItemIDData = New List(Of HZP_TrackingID)

            ListTrackedItemIDData = Await store.
                      TrackingidStore.
                      GetTrackingID(TrackedItemID)

            If ListTrackedItemIDData.Count = 0 Then
                msgAction.Type = 3
                msgAction.Message = String.Format("Print Issue - No Waste Item record was found for the Waste Item ID ({0}).", TrackedItemID)
                Return msgAction
            Else
                trackedItemIDData = ListTrackedItemIDData(0)

            End If
        End If

        Try
            Dim eIntExt As cEnums.eIntExt = cLabelFormats.IOrEToEnum(LabelType.ToString)
            Dim aResult As cRetval = Await HZ5006.PrintLabelNative(
                TypeOfClassification, HZP_StorageUnit, trackedItemIDData, HZP_Printer,
                PrinterSite.ToString, StorageUnitPrinter.ToString, eIntExt, LabelFormatName_UnitLabel.ToString, NoOfLables_Unit, False, False, cEnums.eIsSourceOrTarget.NotSpecified,
                Printer_TrackedItemLabel, NoOfLabels_TrackedItem, PrintBatchLabel, LabelFormatName_BatchLabel, BatchNo)

            ' On success the Type from cRetval is kept and only the message is replaced, so a
            ' valid result can still carry a non-zero type.
            If aResult.IsValid Then
                'MSG return is type = 0= Attention, 1 = Exception, 2 = Error
                msgAction.Type = aResult.Type
                msgAction.Message = "Label Printed"
            Else
                msgAction.Type = aResult.Type
                msgAction.Message = aResult.Message
            End If

        Catch ex As Exception
            ' Type 1 marks an exception caught from the conversion or the print call. The message
            ' names this method and adds the exception text.
            msgAction.Type = 1
            msgAction.Message = "Exception within [PrintLabels()]. Ex = " & ex.Message
        End Try

        ' Each path that reaches here returns the filled Msg_Action, and the caller reads its Type
        ' and Message to tell the outcome.
        Return msgAction
    End Function

End Class
