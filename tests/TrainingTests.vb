''' <summary>
''' Drives DNNBinaryImageClassificationTrainer end to end on generated PNGs. TrainingRun records
''' every ProgressMessage, whether training started and how it ended, and sets Completed when
''' TrainingCompleted fires. Each test blocks on that event with a timeout before asserting, so a
''' run that hangs fails the test instead of stalling it. The three cases cover a full run whose
''' saved model is reloaded and used to classify, an abort requested from a progress handler
''' together with a refused second start, and a run on a missing folder that ends with a failure
''' message.
''' </summary>
Public Class TrainingTests
    ''' <summary>
    ''' Runs each post at once on the posting thread, so ProgressMessage and TrainingCompleted
    ''' arrive in the order the worker raises them, as they would on a UI thread.
    ''' </summary>
    Private Class InlineContext
        Inherits SynchronizationContext

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            d(state)
        End Sub
    End Class

    Private Class TrainingRun
        Public ReadOnly Trainer As New DNNBinaryImageClassificationTrainer()
        Public ReadOnly Messages As New List(Of (Stage As Integer, Msg As String))
        Public ReadOnly Completed As New ManualResetEventSlim()
        Public Initiated As Boolean
        Public AbortedByUser As Boolean

        Sub New()
            ' This sets the context of the test thread, the same thread that later calls
            ' StartTraining. Any callback posted through it runs at once inside Post rather than
            ' waiting for a message loop that a test does not have.
            SynchronizationContext.SetSynchronizationContext(New InlineContext())
            AddHandler Trainer.TrainingInitiated, Sub() Initiated = True
            AddHandler Trainer.ProgressMessage, Sub(stage, msg) Messages.Add((stage, msg))
            AddHandler Trainer.TrainingCompleted, Sub(aborted)
                                                      AbortedByUser = aborted
                                                      Completed.Set()
                                                  End Sub
        End Sub
    End Class

    ''' <summary>
    ''' Writes small PNGs of three clearly different colours into label folders.
    ''' </summary>
    Private Shared Function NewImageFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For Each colour In {(Label:="blue", Channel:=0), (Label:="green", Channel:=1), (Label:="red", Channel:=2)}
            Directory.CreateDirectory(Path.Combine(folder, colour.Label))
            For i As Integer = 1 To 10
                ' 8 by 8 pixels at 4 bytes each in Bgra32 gives 256 bytes. Only one colour byte
                ' and the alpha byte of each pixel are set, so the rest stay zero.
                Dim pixels(8 * 8 * 4 - 1) As Byte
                For p As Integer = 0 To pixels.Length - 1 Step 4
                    ' Channel 0, 1 and 2 are blue, green and red in Bgra32, which matches the
                    ' labels. Values run from 201 to 210, so images of one class differ slightly
                    ' but stay far from the other classes.
                    pixels(p + colour.Channel) = CByte(200 + i)
                    pixels(p + 3) = 255
                Next
                Using image = MLImage.CreateFromPixels(8, 8, MLPixelFormat.Bgra32, pixels)
                    image.Save(Path.Combine(folder, colour.Label, $"{colour.Label}{i}.png"))
                End Using
            Next
        Next
        ' The output folder sits beside the image folder, not inside it, so it is never listed as
        ' a fourth label folder.
        Directory.CreateDirectory(folder & "-out")
        Return folder
    End Function

    <Fact>
    Public Sub TrainsSavesTheModelAndClassifiesWithIt()
        Dim images As String = NewImageFolder()
        Dim run As New TrainingRun()
        ' Five epochs are numbered 0 to 4, which is why the check below looks for an epoch 4
        ' validation line.
        run.Trainer.StartTraining(images, images & "-out", MLEpoch:=5)
        Assert.True(run.Completed.Wait(TimeSpan.FromMinutes(3)))

        Assert.True(run.Initiated)
        Assert.False(run.AbortedByUser)
        ' Stage 0 carries metric text. Every higher stage number must never go backwards and must
        ' cover exactly 1 to 9.
        Dim stages = run.Messages.Select(Function(m) m.Stage).Where(Function(s) s > 0).ToList()
        Assert.Equal(stages.OrderBy(Function(s) s), stages)
        Assert.Equal(Enumerable.Range(1, 9), stages.Distinct())
        Dim stageZero = run.Messages.Where(Function(m) m.Stage = 0).Select(Function(m) m.Msg).ToList()
        Assert.Contains(stageZero, Function(m) m.StartsWith("validation set, epoch 4: accuracy"))
        Assert.Equal(2, stageZero.Where(Function(m) m.Contains("AccuracyMacro")).Count())
        ' A successful run must end with the stage 9 save message.
        Assert.Equal((9, "*** TrainedModel.zip saved ***"), run.Messages.Last())
        Dim modelPath As String = Path.Combine(images & "-out", "TrainedModel.zip")
        Assert.True(File.Exists(modelPath))

        Dim mlContext As New MLContext()
        Dim inputSchema As DataViewSchema = Nothing
        Dim engine = mlContext.Model.CreatePredictionEngine(Of InMemoryImageData, ImagePrediction)(mlContext.Model.Load(modelPath, inputSchema))
        ' The model classifies the very images it was trained on. Every prediction must match its
        ' folder label, with one score for each of the three classes.
        For Each image In FileUtils.LoadInMemoryImagesFromDirectory(images)
            Dim prediction = engine.Predict(image)
            Assert.Equal(image.Label, prediction.PredictedLabel)
            Assert.Equal(3, prediction.Score.Length)
        Next
    End Sub

    <Fact>
    Public Sub AbortEndsTheRunWithoutSavingAndASecondStartIsRefused()
        Dim images As String = NewImageFolder()
        Dim run As New TrainingRun()
        ' This handler is added after the recording one in TrainingRun, so the stage 4 message is
        ' recorded before the abort is requested. The huge epoch count keeps the run from
        ' finishing on its own.
        AddHandler run.Trainer.ProgressMessage, Sub(stage, msg) If stage = 4 Then run.Trainer.AbortTraining()
        run.Trainer.StartTraining(images, images & "-out", MLEpoch:=100000)
        ' The second start comes straight after the first, while that run has not completed, and
        ' must be refused.
        Assert.Throws(Of InvalidOperationException)(Sub() run.Trainer.StartTraining(images, images & "-out"))
        Assert.True(run.Completed.Wait(TimeSpan.FromMinutes(3)))

        Assert.True(run.AbortedByUser)
        Assert.Equal((9, "*** Training has been aborted ***"), run.Messages.Last())
        ' There must be no stage 5 message and no model file, because the abort ended the run
        ' before either.
        Assert.DoesNotContain(run.Messages, Function(m) m.Stage = 5)
        Assert.False(File.Exists(Path.Combine(images & "-out", "TrainedModel.zip")))
    End Sub

    <Fact>
    Public Sub AFailedRunEndsWithItsErrorAsTheOutcome()
        Dim run As New TrainingRun()
        ' A random name under the temp path is a folder that does not exist. The run must still
        ' complete, with AbortedByUser false and a stage 9 failure message last.
        run.Trainer.StartTraining(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), Path.GetTempPath())
        Assert.True(run.Completed.Wait(TimeSpan.FromMinutes(1)))

        Assert.False(run.AbortedByUser)
        Assert.Equal(9, run.Messages.Last().Stage)
        Assert.StartsWith("*** Training failed: ", run.Messages.Last().Msg)
    End Sub
End Class
