' Stand-in for Microsoft.ML.Vision, which no package registry here serves (nor TensorFlow.NET, nor the
' pretrained networks that it downloads at run time). It holds only the members that DNNTrainer calls
' and hands the work on to ML.NET: each image's bytes are decoded with MLImage and scaled to a small
' grid of pixel values, and ML.NET's L-BFGS maximum-entropy classifier is trained on them, one
' warm-started pass per epoch. Arch, BatchSize and LearningRate are taken and not used.

Public Class ImageClassificationTrainer
    Implements IEstimator(Of ITransformer)

    Enum Architecture
        ResnetV2101
        InceptionV3
        MobilenetV2
        ResnetV250
    End Enum

    Public Class Options
        Public FeatureColumnName As String
        Public LabelColumnName As String
        Public Arch As Architecture
        Public Epoch As Integer
        Public BatchSize As Integer
        Public LearningRate As Single
        Public ValidationSet As IDataView
        Public MetricsCallback As Action(Of ImageClassificationMetrics)
    End Class

    ''' <summary>
    ''' Unlike the library's ImageClassificationMetrics, which exposes Train and Bottleneck metric
    ''' objects, this class keeps its values private and shows them only through ToString, filled
    ''' from ML.NET's micro-accuracy and log-loss.
    ''' </summary>
    Public Class ImageClassificationMetrics
        Private ReadOnly DatasetName As String
        Private ReadOnly Epoch As Integer
        Private ReadOnly Accuracy As Double
        Private ReadOnly CrossEntropy As Double

        Friend Sub New(datasetName As String, epoch As Integer, metrics As MulticlassClassificationMetrics)
            Me.DatasetName = datasetName
            Me.Epoch = epoch
            Me.Accuracy = metrics.MicroAccuracy
            Me.CrossEntropy = metrics.LogLoss
        End Sub

        Public Overrides Function ToString() As String
            Return $"{DatasetName} set, epoch {Epoch}: accuracy {Accuracy:0.####}, cross-entropy {CrossEntropy:0.####}"
        End Function
    End Class

    Private ReadOnly mlContext As New MLContext(seed:=1)
    Private ReadOnly trainerOptions As Options
    Private ReadOnly featurizer As IEstimator(Of ITransformer)
    Private ReadOnly trainer As LbfgsMaximumEntropyMulticlassTrainer

    Friend Sub New(options As Options)
        trainerOptions = options
        featurizer = mlContext.Transforms.CopyColumns(NameOf(RawImage.ImageBytes), options.FeatureColumnName).
            Append(mlContext.Transforms.CustomMapping(New PixelGridFactory().GetMapping(), PixelGridFactory.ContractName))
        trainer = mlContext.MulticlassClassification.Trainers.LbfgsMaximumEntropy(
            New LbfgsMaximumEntropyMulticlassTrainer.Options() With {
                .LabelColumnName = options.LabelColumnName,
                .FeatureColumnName = NameOf(PixelGrid.Features),
                .MaximumNumberOfIterations = 1})
    End Sub

    Public Function Fit(input As IDataView) As ITransformer Implements IEstimator(Of ITransformer).Fit
        Dim featurizerModel As ITransformer = featurizer.Fit(input)
        Dim trainFeatures As IDataView = mlContext.Data.Cache(featurizerModel.Transform(input))
        Dim validationFeatures As IDataView = Nothing
        If trainerOptions.ValidationSet IsNot Nothing Then validationFeatures = mlContext.Data.Cache(featurizerModel.Transform(trainerOptions.ValidationSet))

        Dim model As MulticlassPredictionTransformer(Of MaximumEntropyModelParameters) = Nothing
        For epoch As Integer = 0 To trainerOptions.Epoch - 1
            model = trainer.Fit(trainFeatures, model?.Model)
            ReportMetrics("train", epoch, model, trainFeatures)
            If validationFeatures IsNot Nothing Then ReportMetrics("validation", epoch, model, validationFeatures)
        Next
        ' The library's Fit returns a single multiclass prediction transformer, while this one
        ' returns a chain of the pixel-grid featurizer and the last epoch's L-BFGS transformer.
        Return New TransformerChain(Of ITransformer)(featurizerModel, model)
    End Function

    Private Sub ReportMetrics(datasetName As String, epoch As Integer, model As ITransformer, features As IDataView)
        If trainerOptions.MetricsCallback Is Nothing Then Exit Sub
        Dim metrics = mlContext.MulticlassClassification.Evaluate(model.Transform(features), trainerOptions.LabelColumnName)
        trainerOptions.MetricsCallback(New ImageClassificationMetrics(datasetName, epoch, metrics))
    End Sub

    Public Function GetOutputSchema(inputSchema As SchemaShape) As SchemaShape Implements IEstimator(Of ITransformer).GetOutputSchema
        Return trainer.GetOutputSchema(featurizer.GetOutputSchema(inputSchema))
    End Function
End Class

Public Class RawImage
    Public ImageBytes As Byte()
End Class

Public Class PixelGrid
    Public Const Size As Integer = 16

    <VectorType(Size * Size * 3)>
    Public Features As Single()
End Class

''' <summary>
''' Decodes an image and samples its blue, green and red values, scaled to 0..1, on a Size by Size
''' grid. The contract name lets a saved model find this mapping again when it is loaded.
''' </summary>
<CustomMappingFactoryAttribute(PixelGridFactory.ContractName)>
Public Class PixelGridFactory
    Inherits CustomMappingFactory(Of RawImage, PixelGrid)

    Public Const ContractName As String = "DNNTrainerPixelGrid"

    Public Overrides Function GetMapping() As Action(Of RawImage, PixelGrid)
        Return Sub(input As RawImage, output As PixelGrid)
                   Using image = MLImage.CreateFromStream(New IO.MemoryStream(input.ImageBytes))
                       Dim bgr As Byte() = image.GetBGRPixels
                       output.Features = New Single(PixelGrid.Size * PixelGrid.Size * 3 - 1) {}
                       For y As Integer = 0 To PixelGrid.Size - 1
                           For x As Integer = 0 To PixelGrid.Size - 1
                               Dim source As Integer = ((y * image.Height \ PixelGrid.Size) * image.Width + x * image.Width \ PixelGrid.Size) * 3
                               For channel As Integer = 0 To 2
                                   output.Features((y * PixelGrid.Size + x) * 3 + channel) = bgr(source + channel) / 255.0F
                               Next
                           Next
                       Next
                   End Using
               End Sub
    End Function
End Class

Public Module VisionCatalog
    <Extension>
    Public Function ImageClassification(catalog As MulticlassClassificationCatalog.MulticlassClassificationTrainers,
                                        options As ImageClassificationTrainer.Options) As ImageClassificationTrainer
        Return New ImageClassificationTrainer(options)
    End Function
End Module
