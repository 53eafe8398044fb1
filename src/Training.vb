' Trains an ML.NET multiclass image classifier by transfer learning on a BackgroundWorker thread
' and streams its progress as text messages tagged with a stage number. StartTraining packs the
' settings into an object array that DoWork unpacks by position. DoWork then runs these steps in
' order: list labelled image paths through FileUtils, map labels to keys, read the raw image
' bytes, split the rows, fit the ImageClassification trainer, score both splits and save
' TrainedModel.zip. AbortTraining only sets a flag, which DoWork polls between stages and which
' the trainer's metrics callback turns into an OperationCanceledException. The worker's completion
' is surfaced as TrainingCompleted.
Imports Microsoft.ML
Imports Microsoft.ML.Data
Imports Microsoft.ML.Vision
Imports System.IO


''' <summary>
''' Row type for the training data view, holding one image path and its label. The LoadColumn
''' indices only matter to text loaders, because this file builds rows with LoadFromEnumerable,
''' which matches fields by name.
''' </summary>
Public Class ImageData
    <LoadColumn(0)>
    Public ImagePath As String

    <LoadColumn(1)>
    Public Label As String
End Class

''' <summary>
''' Output shape for reading a scored row. PredictedLabel is a String because the training pipeline
''' maps the predicted key back to its original label value.
''' </summary>
Public Class ImagePrediction
    <ColumnName("Score")>
    Public Score() As Single

    <ColumnName("PredictedLabel")>
    Public PredictedLabel As String
End Class


''' <summary>
''' An image held as raw file bytes instead of a path, as produced by
''' FileUtils.LoadInMemoryImagesFromDirectory.
''' </summary>
Public Class InMemoryImageData
    Public ReadOnly Image() As Byte
    Public ReadOnly Label As String
    Public ReadOnly ImageFileName As String

    Public Sub New(image() As Byte, label As String, imageFileName As String)
        Me.Image = image
        Me.Label = label
        Me.ImageFileName = imageFileName
    End Sub

End Class

Public Class DNNBinaryImageClassificationTrainer

    ''' <summary>
    ''' Both flags must be set before RunWorkerAsync, or ReportProgress and CancelAsync throw
    ''' InvalidOperationException.
    ''' </summary>
    Sub New()
        With BackgroundTrainer
            .WorkerReportsProgress = True
            .WorkerSupportsCancellation = True
        End With
    End Sub

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to this worker's DoWork, ProgressChanged and
    ''' RunWorkerCompleted events.
    ''' </summary>
    Private WithEvents BackgroundTrainer As New System.ComponentModel.BackgroundWorker
    Private IsUserStop As Boolean
    ''' <summary>
    ''' Raised from inside DoWork, so its handlers run on the worker thread, unlike ProgressMessage
    ''' and TrainingCompleted.
    ''' </summary>
    Public Event TrainingInitiated()
    Public Event TrainingCompleted(IsTrainingAbortedByUser As Boolean)
    ''' <summary>
    ''' JobID carries the ReportProgress stage number: 0 for metrics and log lines, 1 to 8 for
    ''' pipeline steps, and 9 for the final outcome.
    ''' </summary>
    Public Event ProgressMessage(ByVal JobID As Integer, ByVal Msg As String)

    ''' <summary>
    ''' Transform is lazy, so the timed span covers both scoring and the metric pass that Evaluate
    ''' makes over the rows.
    ''' </summary>
    Private Sub EvaluateModel(mlCtx As MLContext, testDataset As IDataView, trainedModel As ITransformer)
        Dim watch = System.Diagnostics.Stopwatch.StartNew()

        Dim predictionsDataView = trainedModel.Transform(testDataset)
        Dim metrics = mlCtx.MulticlassClassification.Evaluate(predictionsDataView, "LabelAsKey", "Score", "PredictedLabel")

        PrintMultiClassClassificationMetrics("TensorFlow DNN Transfer Learning", metrics)

        watch.Stop()
        ' VB's / is floating division, so 1500 ms is reported as 1.5 seconds.
        BackgroundTrainer.ReportProgress(0, $"Predicting and Evaluation took: {watch.ElapsedMilliseconds / 1000} seconds")

    End Sub

    Private Sub PrintMultiClassClassificationMetrics(name As String, metrics As MulticlassClassificationMetrics)
        BackgroundTrainer.ReportProgress(0, $"************************************************************")
        BackgroundTrainer.ReportProgress(0, $"*    Metrics for {name} multi-class classification model   ")
        BackgroundTrainer.ReportProgress(0, $"*-----------------------------------------------------------")
        BackgroundTrainer.ReportProgress(0, $"    AccuracyMacro = {metrics.MacroAccuracy:0.####}, a value between 0 and 1, the closer to 1, the better")
        BackgroundTrainer.ReportProgress(0, $"    AccuracyMicro = {metrics.MicroAccuracy:0.####}, a value between 0 and 1, the closer to 1, the better")
        BackgroundTrainer.ReportProgress(0, $"    LogLoss = {metrics.LogLoss:0.####}, the closer to 0, the better")

        ' The confusion table is split on LF so each row becomes its own stage-0 message.
        Dim lines() As String = metrics.ConfusionMatrix.GetFormattedConfusionTable().Split(vbLf, StringSplitOptions.None)
        For i As Integer = 0 To lines.GetUpperBound(0)
            BackgroundTrainer.ReportProgress(0, $"    {lines(i)}")
        Next

        Dim index As Integer = 0
        ' Classes are numbered from 1 in the order of PerClassLogLoss, which follows the label key
        ' order.
        For Each classLogLoss As Double In metrics.PerClassLogLoss
            index += 1
            BackgroundTrainer.ReportProgress(0, $"    LogLoss for class {index} = {classLogLoss:0.####}, the closer to 0, the better")
        Next
        BackgroundTrainer.ReportProgress(0, $"************************************************************")
    End Sub

    ''' <summary>
    ''' Drops any log message whose lower-cased text contains either mapper name and forwards all
    ''' others as stage-0 progress.
    ''' </summary>
    Private Sub FilterMLContextLog(sender As Object, e As LoggingEventArgs)
        If e.Message.ToLower.Contains("valuetokeymapping") Then Exit Sub
        If e.Message.ToLower.Contains("rowtorowmapper") Then Exit Sub
        BackgroundTrainer.ReportProgress(0, e.Message)
    End Sub

    ''' <summary>
    ''' Cast by number to ImageClassificationTrainer.Architecture, so the member order here must
    ''' match that enum's underlying values.
    ''' </summary>
    Enum Architecture
        ResnetV2101
        InceptionV3
        MobilenetV2
        ResnetV250
    End Enum

    ''' <summary>
    ''' The array order below is read back by index in DoWork, so the two must change together.
    ''' RunWorkerAsync throws InvalidOperationException if a run is still busy.
    ''' </summary>
    Public Sub StartTraining(fullImagesetFolderPath As String,
                             outputMlNetModelFolder As String,
                             Optional MLSeed As Integer = 3,
                             Optional MLTestFraction As Single = 0.2F,
                             Optional MLArch As Architecture = Architecture.ResnetV250,
                             Optional MLEpoch As Integer = 500,
                             Optional MLBatchSize As Integer = 100,
                             Optional MLLearningRate As Single = 0.02F)

        BackgroundTrainer.RunWorkerAsync(New Object() {fullImagesetFolderPath,
                                                       outputMlNetModelFolder,
                                                       MLSeed,
                                                       MLTestFraction,
                                                       MLArch,
                                                       MLEpoch,
                                                       MLBatchSize,
                                                       MLLearningRate})
    End Sub

    ''' <summary>
    ''' Takes effect only at DoWork's next CancellationPending check or at the trainer's next
    ''' metrics callback, so a long stage runs on until it reaches one.
    ''' </summary>
    Public Sub AbortTraining()
        BackgroundTrainer.CancelAsync()
    End Sub


    ''' <summary>
    ''' Forwards each report with its stage number as JobID and its message text.
    ''' </summary>
    Private Sub BackgroundTrainer_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundTrainer.ProgressChanged
        RaiseEvent ProgressMessage(e.ProgressPercentage, CStr(e.UserState))
    End Sub

    ''' <summary>
    ''' Runs on a pool thread. Only OperationCanceledException is caught. Any other exception is
    ''' reported as stage 9 by RunWorkerCompleted, then ends with TrainingCompleted(False).
    ''' </summary>
    Private Sub BackgroundTrainer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundTrainer.DoWork
        Try

            ' Positions 0 to 7 follow the array built in StartTraining.
            Dim thisArg = CType(e.Argument, Object())
            Dim trainingImageSetDir As String = CType(thisArg(0), String)
            Dim OutputMlNetModelFolder As String = CType(thisArg(1), String)
            Dim Seed As Integer = CType(thisArg(2), Integer)
            Dim TestFraction As Single = CType(thisArg(3), Single)
            Dim modelArch As Architecture = CType(thisArg(4), Architecture)
            Dim Epoch As Integer = CType(thisArg(5), Integer)
            Dim BatchSize As Integer = CType(thisArg(6), Integer)
            Dim LearningRate As Single = CType(thisArg(7), Single)

            Dim OutputMlNetModelFilePath As String = Path.Combine(OutputMlNetModelFolder, "TrainedModel.zip")

            ' Each check like this reports the abort at stage 9 and sets e.Cancel, so
            ' RunWorkerCompleted sees Cancelled as True.
            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            RaiseEvent TrainingInitiated()

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            BackgroundTrainer.ReportProgress(1, "")
            BackgroundTrainer.ReportProgress(1, "*** Preparing Training ***")

            ' The seed fixes the context's randomness, including the TrainTestSplit below, which
            ' is given no seed of its own.
            Dim mlCtx As MLContext = New MLContext(seed:=Seed)

            ' A fresh context is made per run, so the handler is attached once for each run.
            AddHandler mlCtx.Log, AddressOf FilterMLContextLog

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            BackgroundTrainer.ReportProgress(2, "")
            BackgroundTrainer.ReportProgress(2, "*** Loading training images ***")

            ' Labels come from each image's parent folder name. The iterator is read only when the
            ' data view is enumerated.
            Dim images As IEnumerable(Of ImageData) = FileUtils.LoadImagesFromDirectory(trainingImageSetDir, True)

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            BackgroundTrainer.ReportProgress(3, "")
            BackgroundTrainer.ReportProgress(3, "*** Initializing training ***")

            Dim imageDataView As IDataView = mlCtx.Data.LoadFromEnumerable(images)
            ' This shuffle uses a fixed seed of 1, independent of the Seed setting, with a pool of
            ' 10000 rows.
            Dim shuffledData As IDataView = mlCtx.Data.ShuffleRows(imageDataView, seed:=1, shufflePoolSize:=10000, shuffleSource:=True)

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            ' MapValueToKey assigns one key per distinct label seen during Fit, and
            ' LoadRawImageBytes fills the Image column from each ImagePath resolved against the
            ' image folder.
            Dim preprocessingPipeline As IEstimator(Of ITransformer) = mlCtx.Transforms.Conversion.
                                                                                        MapValueToKey("LabelAsKey",
                                                                                                      "Label").
                                                                       Append(mlCtx.Transforms.LoadRawImageBytes("Image",
                                                                                                                   trainingImageSetDir,
                                                                                                                   "ImagePath"))

            ' Fitting on all rows before splitting gives the train and test splits the same
            ' label-to-key mapping.
            Dim preProcessedData As IDataView = preprocessingPipeline.Fit(shuffledData).Transform(shuffledData)

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            ' With 1000 images and a TestFraction of 0.2, roughly 200 rows go to the test split
            ' and 800 to training.
            Dim TrainTestSplit = mlCtx.Data.TrainTestSplit(preProcessedData, TestFraction)
            Dim trainSplit As IDataView = TrainTestSplit.TrainSet
            Dim testSplit As IDataView = TrainTestSplit.TestSet

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            ' testSplit also serves as the validation set, so the per-epoch validation metrics and
            ' the later evaluation at stage 6 use the same rows.
            Dim options = New ImageClassificationTrainer.Options() With {
                .FeatureColumnName = "Image",
                .LabelColumnName = "LabelAsKey",
                .Arch = CType(modelArch, ImageClassificationTrainer.Architecture),
                .Epoch = Epoch,
                .BatchSize = BatchSize,
                .LearningRate = LearningRate,
                .ValidationSet = testSplit,
            .MetricsCallback = Sub(metrics As ImageClassificationTrainer.ImageClassificationMetrics)
                                   BackgroundTrainer.ReportProgress(0, metrics.ToString())
                                   ' Throwing here is the only way to leave Fit early. When the
                                   ' exception reaches the Catch at the end of DoWork, the run is
                                   ' reported as aborted.
                                   If BackgroundTrainer.CancellationPending Then Throw New OperationCanceledException(" ")
                               End Sub
            }

            ' Converts the predicted key back to its original label string under the same column
            ' name.
            Dim trainingPipeline As Data.EstimatorChain(Of Transforms.KeyToValueMappingTransformer) =
                mlCtx.MulticlassClassification.Trainers.ImageClassification(options).
                                                            Append(mlCtx.Transforms.Conversion.
                                                            MapKeyToValue("PredictedLabel", "PredictedLabel"))

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            BackgroundTrainer.ReportProgress(4, "")
            BackgroundTrainer.ReportProgress(4, "*** Training initiated ***")
            Dim trainWatch = Stopwatch.StartNew()
            Dim trainedModel As ITransformer = trainingPipeline.Fit(trainSplit)
            trainWatch.Stop()
            BackgroundTrainer.ReportProgress(5, "")
            ' For example, 93500 ms is shown as 93.5 seconds.
            BackgroundTrainer.ReportProgress(5, $"*** Training completed: {trainWatch.ElapsedMilliseconds / 1000} seconds ***")

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            BackgroundTrainer.ReportProgress(6, "")
            BackgroundTrainer.ReportProgress(6, "*** Evaluating accuracy for validation data set***")
            EvaluateModel(mlCtx, testSplit, trainedModel)
            BackgroundTrainer.ReportProgress(6, "")

            BackgroundTrainer.ReportProgress(7, "")
            BackgroundTrainer.ReportProgress(7, "*** Evaluating accuracy for training data set***")
            ' Scoring the training rows too gives a second metrics block to set beside the
            ' validation one.
            EvaluateModel(mlCtx, trainSplit, trainedModel)
            BackgroundTrainer.ReportProgress(7, "")

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            BackgroundTrainer.ReportProgress(8, "")
            BackgroundTrainer.ReportProgress(8, "*** Saving trained model ***")
            ' The saved model holds only the trainer and the key-to-value step. Its input schema
            ' is trainSplit's, which already has the Image and LabelAsKey columns, so the
            ' preprocessing transforms are not in the file.
            mlCtx.Model.Save(trainedModel, trainSplit.Schema, OutputMlNetModelFilePath)

            If BackgroundTrainer.CancellationPending Then
                BackgroundTrainer.ReportProgress(9, "")
                BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
                e.Cancel = True
                Exit Sub
            End If

            ' Success also reports at stage 9, so stage 9 marks the end of a run whatever the
            ' outcome.
            BackgroundTrainer.ReportProgress(9, "")
            BackgroundTrainer.ReportProgress(9, "*** TrainedModel.zip saved ***")
        Catch ex As OperationCanceledException
            BackgroundTrainer.ReportProgress(9, "")
            BackgroundTrainer.ReportProgress(9, "*** Training has been aborted ***")
            e.Cancel = True
        End Try

    End Sub

    Private Sub BackgroundTrainer_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundTrainer.RunWorkerCompleted
        ' Cancelled is True only when DoWork set e.Cancel. Exceptions do not set it, so their message
        ' is the outcome.
        If e.Error IsNot Nothing Then RaiseEvent ProgressMessage(9, $"*** Training failed: {e.Error.Message} ***")
        ' Runs on the context that started the worker. TrainingCompleted also follows a failure
        ' report, with False.
        RaiseEvent TrainingCompleted(e.Cancelled)

    End Sub

End Class

Public Class FileUtils
    ''' <summary>
    ''' Built lazily: each file's bytes are read only as the sequence is enumerated, and again on
    ''' every new enumeration.
    ''' </summary>
    Public Shared Function LoadInMemoryImagesFromDirectory(folder As String,
                                                           Optional useFolderNameAsLabel As Boolean = True) As IEnumerable(Of InMemoryImageData)

        Return (From imageItem In LoadImagesFromDirectory(folder, useFolderNameAsLabel)
                Select New InMemoryImageData(File.ReadAllBytes(imageItem.ImagePath), imageItem.Label, Path.GetFileName(imageItem.ImagePath)))

    End Function

    Public Shared Iterator Function LoadImagesFromDirectory(folder As String,
                                                            Optional useFolderNameAsLabel As Boolean = True) As IEnumerable(Of ImageData)

        ' GetFiles walks the whole tree at once on the first MoveNext, then yields matching files
        ' one at a time.
        For Each filePath As String In System.IO.Directory.GetFiles(folder, "*", System.IO.SearchOption.AllDirectories)
            ' The comparison is case-sensitive, so "photo.JPG" is skipped.
            If Path.GetExtension(filePath) <> ".jpg" AndAlso Path.GetExtension(filePath) <> ".png" Then Continue For

            Dim label As String = Path.GetFileName(filePath)

            If useFolderNameAsLabel Then
                ' Only the immediate folder counts: for root/cats/a/x.jpg the label is "a".
                label = Directory.GetParent(filePath).Name
            Else
                ' Keeps the leading run of letters in the file name: "dog12.jpg" gives "dog", and
                ' "1dog.jpg" gives an empty label. The dot before the extension always ends the
                ' run.
                Dim i As Integer = 0
                Do While i < label.Length
                    If Not Char.IsLetter(label(i)) Then
                        label = label.Substring(0, i)
                        Exit Do
                    End If
                    i += 1
                Loop

            End If

            Yield New ImageData() With {
                .ImagePath = filePath,
                .Label = label}

        Next

    End Function

End Class
