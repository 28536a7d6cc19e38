Imports Xrefs

''' <summary>The core's own pair, which reads and writes a drawing's references as App's pair does.</summary>
Public Class XrefCollectorTests
    ''' <summary>
    ''' Gives one reference of each of the four kinds a single change, then checks that
    ''' UpdateReferences writes all of them back to the drawing file.
    ''' </summary>
    <Fact>
    Public Sub Collector_ListsTheReferencesAndSavesWhatWasChanged()
        Using f As New Folder()
            ' Only base.dwg exists on disk. The drawing's own "lost/base.dwg" has no file behind
            ' it, and the new path set below points at this file.
            f.File("base.dwg")
            Dim file As String = f.Save("plan.dwg",
                <drawing version="AC1015">
                    <xref name="Base" path="lost/base.dwg" inserts="1"/><image name="Photo" path="photo.png" images="1"/>
                    <pdf name="Survey" path="survey.pdf" references="1"/><datalink name="Sheet" connection="book.xlsx" targets="1"/>
                </drawing>)
            Dim collector As New XrefCollector(file)
            ' The four dictionaries are in the same order as the expected strings. Single throws
            ' unless each one holds exactly one entry.
            Dim kinds = {collector.XrefRefs, collector.RasterRefs, collector.UnderlayRefs, collector.DataLinkRefs}
            Assert.Equal({"lost/base.dwg Base", "photo.png Photo", "survey.pdf Survey", "book.xlsx Sheet"}, kinds.Select(Function(d) d.Values.Single().ResolvedPath & " " & d.Values.Single().XrefName))
            ' The xref is given a path to the file created above and a bind request, so the saved
            ' drawing is expected to have one block named Base.
            collector.XrefRefs.Values.Single().ResolvedPath = "base.dwg"
            collector.XrefRefs.Values.Single().IsBindRequested = True
            collector.RasterRefs.Values.Single().ResolvedPath = "p2.png"
            ' The underlay is renamed rather than repathed. Its element is then looked up by the
            ' new name, with its reference count unchanged.
            collector.UnderlayRefs.Values.Single().XrefName = "Plan"
            collector.DataLinkRefs.Values.Single().ResolvedPath = "book2.xlsx"
            collector.UpdateReferences()
            Assert.Equal(Global.Strings.StringTable.GetString48(), collector.ResultMessage)
            ' UnderlayRenamed is Shared, so it is read from the class and not from the collector.
            Assert.True(XrefCollector.UnderlayRenamed)
            Dim saved = f.Read("plan.dwg")
            ' The drawing was saved as AC1015, so updating also rewrites its version.
            Assert.Equal("AC1021", saved.@version)
            Assert.Equal("p2.png", Ui.Element(saved, "image", "Photo").@path)
            Assert.Equal("1", Ui.Element(saved, "pdf", "Plan").@references)
            Assert.Equal("book2.xlsx", Ui.Element(saved, "datalink", "Sheet").@connection)
            Assert.Equal({"Base"}, saved.Elements("block").Select(Function(e) e.@name))
        End Using
    End Sub

    <Fact>
    Public Sub Collector_ReloadsAnUnderlayOfAClosedDrawingUnderItsOwnName()
        Using f As New Folder()
            f.File("site.dgn")
            ' The underlay starts unloaded, and only a reload is requested.
            Dim collector As New XrefCollector(f.Save("plan.dwg", <drawing version="AC1021"><dgn name="Site" path="site.dgn" loaded="false" references="1"/></drawing>))
            collector.UnderlayRefs.Values.Single().IsReloadRequested = True
            collector.UpdateReferences()
            Dim dgn = f.Read("plan.dwg").Element("dgn")
            ' Reloading leaves the name as it was and sets loaded to true.
            Assert.Equal({"Site", "true"}, {dgn.@name, dgn.@loaded})
        End Using
    End Sub

    <Fact>
    Public Sub Collector_ReportsADrawingHeldByAnotherProcess()
        Using f As New Folder()
            Dim file As String = f.Save("plan.dwg", <drawing version="AC1015"><image name="Photo" path="photo.png" images="1"/></drawing>)
            ' The open handle allows other readers but no writers while the collector is built
            ' inside this block.
            Using IO.File.Open(file, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim collector As New XrefCollector(file)
                Assert.Equal(Global.Strings.StringTable.GetString37(), collector.ErrorMessage)
                ' When the drawing cannot be opened, no references of any kind are collected.
                Assert.Equal(0, collector.TotalReferenceCount())
            End Using
        End Using
    End Sub
End Class
