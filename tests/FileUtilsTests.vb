''' <summary>
''' Builds a temporary tree with a cats and a dogs folder holding empty .jpg and .png files plus a
''' .txt, then checks LoadImagesFromDirectory both ways. With True each label is its parent folder's
''' name; with False it comes from the file name, so tom12.jpg gives tom. The .txt file appears in
''' neither result. Results are sorted by label before comparing because the listing order is not
''' asserted.
''' </summary>
Public Class FileUtilsTests
    <Fact>
    Public Sub ListsImagesWithTheirLabelsAndSkipsOtherFiles()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "cats"))
        Directory.CreateDirectory(Path.Combine(folder, "dogs"))
        File.WriteAllBytes(Path.Combine(folder, "cats", "tom12.jpg"), {})
        File.WriteAllBytes(Path.Combine(folder, "dogs", "rex.png"), {})
        File.WriteAllBytes(Path.Combine(folder, "dogs", "notes.txt"), {})

        Dim byFolder = FileUtils.LoadImagesFromDirectory(folder, True).
            Select(Function(i) (Path.GetFileName(i.ImagePath), i.Label)).OrderBy(Function(i) i.Label)
        Assert.Equal({("tom12.jpg", "cats"), ("rex.png", "dogs")}, byFolder)
        Dim byFileName = FileUtils.LoadImagesFromDirectory(folder, False).Select(Function(i) i.Label).OrderBy(Function(l) l)
        Assert.Equal({"rex", "tom"}, byFileName)
    End Sub
End Class
