' Trains a classifier on a folder of labelled images, then classifies images with the saved model.
' Usage: dotnet run --project example -- <images> <output> [<to classify>]
Module Program
    ''' <summary>
    ''' Runs each post at once on the posting thread, so messages print in the order the trainer
    ''' sends them, as they would on a UI thread.
    ''' </summary>
    Private Class InlineContext
        Inherits SynchronizationContext

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            d(state)
        End Sub
    End Class

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("Usage: dotnet run --project example -- <images> <output> [<to classify>]")
            Return
        End If
        ' StartTraining takes a full path: the image paths it lists are joined to it.
        Dim imagesFolder As String = Path.GetFullPath(args(0))
        Dim outputFolder As String = Path.GetFullPath(args(1))
        Dim classifyFolder As String = If(args.Length > 2, args(2), imagesFolder)
        Directory.CreateDirectory(outputFolder)

        SynchronizationContext.SetSynchronizationContext(New InlineContext())
        Dim trainer As New DNNBinaryImageClassificationTrainer()
        Dim completed As New ManualResetEventSlim()
        Dim aborted As Boolean
        AddHandler trainer.TrainingInitiated, Sub() Console.WriteLine("Training initiated")
        AddHandler trainer.ProgressMessage, Sub(stage, msg) Console.WriteLine($"[{stage}] {msg}")
        AddHandler trainer.TrainingCompleted, Sub(abortedByUser)
                                                  Console.WriteLine($"Training completed (aborted: {abortedByUser})")
                                                  aborted = abortedByUser
                                                  completed.Set()
                                              End Sub
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               trainer.AbortTraining()
                                           End Sub
        trainer.StartTraining(imagesFolder, outputFolder)
        completed.Wait()
        If aborted Then Return

        Dim mlContext As New MLContext()
        Dim inputSchema As DataViewSchema = Nothing
        Dim model As ITransformer = mlContext.Model.Load(Path.Combine(outputFolder, "TrainedModel.zip"), inputSchema)
        Dim engine = mlContext.Model.CreatePredictionEngine(Of InMemoryImageData, ImagePrediction)(model)
        For Each image In FileUtils.LoadInMemoryImagesFromDirectory(classifyFolder)
            Dim prediction = engine.Predict(image)
            Console.WriteLine($"{image.ImageFileName}: label {image.Label}, predicted {prediction.PredictedLabel}, score {prediction.Score.Max():0.####}")
        Next
    End Sub
End Module
