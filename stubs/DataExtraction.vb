' Stand-in for the CAD host: data-extraction settings (Autodesk.AutoCAD.DataExtraction), with only the
' members that the plug-in calls. A .dxe settings file is XML:
'   <dataextraction>
'     <folder path="/projects/site" />
'     <file path="/projects/plan.dwg" />
'   </dataextraction>
Namespace Autodesk.AutoCAD.DataExtraction

    Public Class DxFileReference
        Private mPath As String

        Friend Sub New(path As String)
            mPath = path
        End Sub

        ''' <summary>The stand-in's format keeps the full path only, not the root given with it.</summary>
        Public Sub [Set](root As String, path As String)
            mPath = path
        End Sub

        Public Overrides Function ToString() As String
            Return mPath
        End Function
    End Class

    Public Class DxFolder
        Friend Sub New(folder As DxFileReference)
            Me.Folder = folder
        End Sub

        Public ReadOnly Property Folder As DxFileReference
    End Class

    Public Class DxFileList
        Public ReadOnly Property Folders As New List(Of DxFolder)
        Public ReadOnly Property Files As New List(Of DxFileReference)
    End Class

    Public Class DxDrawingDataExtractorSettings
        Public ReadOnly Property DrawingList As New DxFileList()
    End Class

    Public Class DxDrawingDataExtractor
        Public ReadOnly Property Settings As New DxDrawingDataExtractorSettings()
    End Class

    Public Interface IDxExtractionSettings
        ReadOnly Property DrawingDataExtractor As DxDrawingDataExtractor
    End Interface

    Public Class DxExtractionSettings
        Implements IDxExtractionSettings

        Public ReadOnly Property DrawingDataExtractor As New DxDrawingDataExtractor() Implements IDxExtractionSettings.DrawingDataExtractor

        ''' <summary>
        ''' The upgrade and readOnlyAccess arguments are ignored here, while AutoCAD takes them into
        ''' account. Only folder and file elements directly under the root are read.
        ''' </summary>
        Public Shared Function FromFile(fileName As String, upgrade As Boolean, readOnlyAccess As Boolean) As IDxExtractionSettings
            Dim root As XElement = XElement.Load(fileName)
            If root.Name.LocalName <> "dataextraction" Then Throw New IO.InvalidDataException("Not a data extraction file: " & fileName)
            Dim settings As New DxExtractionSettings()
            Dim list As DxFileList = settings.DrawingDataExtractor.Settings.DrawingList
            For Each e In root.Elements("folder")
                list.Folders.Add(New DxFolder(New DxFileReference(e.@path)))
            Next
            For Each e In root.Elements("file")
                list.Files.Add(New DxFileReference(e.@path))
            Next
            Return settings
        End Function

        Public Sub Save(fileName As String)
            Dim list As DxFileList = DrawingDataExtractor.Settings.DrawingList
            Dim root As New XElement("dataextraction",
                list.Folders.Select(Function(f) New XElement("folder", New XAttribute("path", f.Folder.ToString()))),
                list.Files.Select(Function(f) New XElement("file", New XAttribute("path", f.ToString()))))
            root.Save(fileName)
        End Sub
    End Class

End Namespace
