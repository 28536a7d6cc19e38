Imports Xrefs

''' <summary>Part 001's own pair, which reads and writes a drawing's references as App's pair does.</summary>
Public Class XrefsPartTests
    <Fact>
    Public Sub Collector_ListsTheReferencesAndSavesWhatWasChanged()
        Using f As New Folder()
            Dim file As String = f.Save("plan.dwg",
                <drawing version="AC1015">
                    <xref name="Base" path="base.dwg" inserts="1"/><image name="Photo" path="photo.png" images="1"/>
                    <pdf name="Survey" path="survey.pdf" references="1"/>
                </drawing>)
            Dim collector As New XrefCollector(file)
            Dim kinds = {collector.XrefRefs, collector.RasterRefs, collector.UnderlayRefs}
            Assert.Equal({"base.dwg Base", "photo.png Photo", "survey.pdf Survey"}, kinds.Select(Function(d) d.Values.Single().ResolvedPath & " " & d.Values.Single().XrefName))
            collector.RasterRefs.Values.Single().ResolvedPath = "p2.png"
            collector.UnderlayRefs.Values.Single().XrefName = "Plan"
            collector.UpdateReferences()
            Assert.Equal(Global.Strings.StringTable.GetString48(), collector.ResultMessage)
            Assert.True(XrefCollector.LoggingEnabled)
            Dim saved = f.Read("plan.dwg")
            Assert.Equal("AC1021", saved.@version)
            Assert.Equal("p2.png", Ui.Element(saved, "image", "Photo").@path)
            Assert.Equal("1", Ui.Element(saved, "pdf", "Plan").@references)
        End Using
    End Sub

    <Fact>
    Public Sub Collector_ReportsADrawingHeldByAnotherProcess()
        Using f As New Folder()
            Dim file As String = f.Save("plan.dwg", <drawing version="AC1015"><image name="Photo" path="photo.png" images="1"/></drawing>)
            Using IO.File.Open(file, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim collector As New XrefCollector(file)
                Assert.Equal(Global.Strings.StringTable.GetString37(), collector.ErrorMessage)
                Assert.Equal(0, collector.TotalReferenceCount())
            End Using
        End Using
    End Sub
End Class
