' Stand-in for the CAD host: the Database class, which reads and saves the stand-in's own drawing
' format. A drawing file is XML:
'   <drawing version="AC1015">
'     <layer name="0" />
'     <xref name="Base" path="base.dwg" overlay="false" unloaded="false" nested="false" inserts="1" />
'     <block name="Door" inserts="2" />
'     <image name="Photo" path="photo.png" loaded="true" images="1" />
'     <pdf name="Plan" path="plan.pdf" item="2" loaded="true" references="1" />   (also dgn and dwf; item, the
'                                            page, model or sheet shown, is left out for the first one)
'     <datalink name="Sheet" connection="book.xlsx!Sheet1" adapter="Excel" targets="1" />
'   </drawing>
' Objects get their handles in the order of the file, so an unchanged file reads with the same handles.

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Imitates the host drawing database by reading and saving drawings as XML instead of DWG.
    ''' Every object gets the next handle in load order, and references are kept as plain lists and
    ''' named dictionaries. Xrefs count as resolved whenever their file exists, while the real host
    ''' loads the referenced drawing to resolve it. Several arguments that the real methods use are
    ''' ignored here.
    ''' </summary>
    Public NotInheritable Class Database
        Implements IDisposable

        Friend Const ImageDictionaryKey As String = "IMAGES"
        Private Const DataLinkDictionaryKey As String = "DATALINKS"
        Private Shared ReadOnly UnderlayKinds As New Dictionary(Of String, Type) From {
            {"pdf", GetType(PdfDefinition)}, {"dgn", GetType(DgnDefinition)}, {"dwf", GetType(DwfDefinition)}}

        Private ReadOnly mObjects As New List(Of DBObject)
        Private ReadOnly mBlocks As New List(Of BlockTableRecord)
        Private ReadOnly mNamedObjects As New DBDictionary()
        Private ReadOnly mLayers As New LayerTable()
        Private mNextHandle As Long = 1
        Private mFilename As String = ""
        Private mVersion As DwgVersion = DwgVersion.AC1032

        Public ReadOnly Property TransactionManager As New TransactionManager()
        Public ReadOnly Property DataLinkManager As New DataLinkManager()
        Public Property RetainOriginalThumbnailBitmap As Boolean

        ''' <summary>
        ''' noDocument is ignored. buildDefaultDrawing adds only layer 0 here, while the real host
        ''' also builds the other default tables and objects.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Add(mNamedObjects)
            Add(mLayers)
            If buildDefaultDrawing Then AddLayer("0")
        End Sub

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return mNamedObjects.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return mLayers.ObjectId
            End Get
        End Property

        Public ReadOnly Property DataLinkDictionaryId As ObjectId
            Get
                Return NamedDictionaryId(DataLinkDictionaryKey, False)
            End Get
        End Property

        Public ReadOnly Property OriginalFileVersion As DwgVersion
            Get
                Return mVersion
            End Get
        End Property

        Public ReadOnly Property SecurityParameters As SecurityParameters
            Get
                Return Nothing
            End Get
        End Property

        Friend ReadOnly Property Filename As String
            Get
                Return mFilename
            End Get
        End Property

        ''' <summary>The stand-in keeps no file open, so there is nothing to free.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Sub Add(obj As DBObject)
            obj.Join(Me, mNextHandle)
            mNextHandle += 1
            mObjects.Add(obj)
        End Sub

        ''' <summary>The id of a dictionary of the named-objects dictionary, made when asked for.</summary>
        Friend Function NamedDictionaryId(key As String, create As Boolean) As ObjectId
            If mNamedObjects.Contains(key) Then Return mNamedObjects.GetAt(key)
            If Not create Then Return Nothing
            Return mNamedObjects.SetAt(key, New DBDictionary())
        End Function

        ''' <summary>
        ''' The full path of a referenced file, a relative one taken from the drawing's folder (from
        ''' the working drawing's folder for an object in no drawing). Throws when there is no such file.
        ''' </summary>
        Friend Shared Function FindFile(obj As DBObject, path As String) As String
            Dim found As String = Resolve(If(obj.Database, HostApplicationServices.WorkingDatabase), path)
            If found Is Nothing Then Throw New FileNotFoundException("File not found: " & path, path)
            Return found
        End Function

        Private Shared Function Resolve(db As Database, path As String) As String
            If String.IsNullOrEmpty(path) Then Return Nothing
            path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If db IsNot Nothing AndAlso Not IO.Path.IsPathRooted(path) AndAlso db.mFilename <> "" Then
                path = IO.Path.Combine(IO.Path.GetDirectoryName(db.mFilename), path)
            End If
            path = IO.Path.GetFullPath(path)
            Return If(File.Exists(path), path, Nothing)
        End Function

        Private Function AddLayer(name As String) As LayerTableRecord
            Dim layer As New LayerTableRecord() With {.Name = name}
            Add(layer)
            layer.OwnerId = mLayers.ObjectId
            mLayers.Records.Add(layer.ObjectId)
            Return layer
        End Function

        Private Function AddEntity(Of T As {Entity, New})() As T
            Dim entity As New T()
            Add(entity)
            Return entity
        End Function

        Private Shared Function Flag(e As XElement, name As String) As Boolean
            Return String.Equals(CStr(e.Attribute(name)), "true", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function Count(e As XElement, name As String) As Integer
            Return If(e.Attribute(name) Is Nothing, 0, CInt(e.Attribute(name)))
        End Function

        ''' <summary>
        ''' shareOption is passed on to the stream, but allowCPConversion and password are ignored,
        ''' so an encrypted drawing cannot be imitated. A file without a version attribute or with
        ''' an unknown name fails in Enum.Parse.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, shareOption As FileShare, allowCPConversion As Boolean, password As String)
            Dim root As XElement
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, shareOption)
                root = XElement.Load(stream)
            End Using
            If root.Name.LocalName <> "drawing" Then Throw New InvalidDataException("Not a drawing file: " & fileName)
            mVersion = CType([Enum].Parse(GetType(DwgVersion), root.@version), DwgVersion)
            mFilename = Path.GetFullPath(fileName)
            For Each e In root.Elements()
                Dim kind As String = e.Name.LocalName
                Select Case kind
                    Case "layer"
                        AddLayer(e.@name)
                    Case "xref", "block"
                        Dim btr As New BlockTableRecord() With {.Name = e.@name, .IsXref = (kind = "xref"), .PathName = If(e.@path, ""),
                            .IsFromOverlayReference = Flag(e, "overlay"), .IsUnloaded = Flag(e, "unloaded"), .IsNested = Flag(e, "nested")}
                        Add(btr)
                        mBlocks.Add(btr)
                        For i As Integer = 1 To Count(e, "inserts")
                            Dim insert As BlockReference = AddEntity(Of BlockReference)()
                            insert.BlockId = btr.ObjectId
                            btr.References.Add(insert.ObjectId)
                        Next
                    Case "image"
                        Dim def As New RasterImageDef() With {.SourceFileName = e.@path}
                        def.SetLoaded(Flag(e, "loaded"))
                        CType(NamedDictionaryId(ImageDictionaryKey, True).Target, DBDictionary).SetAt(e.@name, def)
                        For i As Integer = 1 To Count(e, "images")
                            Dim image As RasterImage = AddEntity(Of RasterImage)()
                            image.ImageDefId = def.ObjectId
                            image.AssociateRasterDef(def)
                        Next
                    Case "pdf", "dgn", "dwf"
                        Dim def As UnderlayDefinition = CType(Activator.CreateInstance(UnderlayKinds(kind)), UnderlayDefinition)
                        def.SourceFileName = e.@path
                        def.ItemName = If(e.@item, "")
                        def.SetLoaded(Flag(e, "loaded"))
                        Dim dictionaryKey As String = UnderlayDefinition.GetDictionaryKey(UnderlayKinds(kind))
                        CType(NamedDictionaryId(dictionaryKey, True).Target, DBDictionary).SetAt(e.@name, def)
                        For i As Integer = 1 To Count(e, "references")
                            AddEntity(Of UnderlayReference)().DefinitionId = def.ObjectId
                        Next
                    Case "datalink"
                        Dim link As New DataLink() With {.Name = e.@name, .ConnectionString = If(e.@connection, ""), .DataAdapterId = If(e.@adapter, "")}
                        CType(NamedDictionaryId(DataLinkDictionaryKey, True).Target, DBDictionary).SetAt(e.@name, link)
                        For i As Integer = 1 To Count(e, "targets")
                            link.Targets.Add(AddEntity(Of Table)().ObjectId)
                        Next
                    Case Else
                        Throw New InvalidDataException("Unknown drawing element: " & kind)
                End Select
            Next
            ResolveXrefs(False, False)
        End Sub

        Private Function Entries(key As String) As IEnumerable(Of DBDictionaryEntry)
            Dim id As ObjectId = NamedDictionaryId(key, False)
            If id.IsNull Then Return Enumerable.Empty(Of DBDictionaryEntry)()
            Return CType(id.Target, DBDictionary)
        End Function

        Private Function Live(Of T As DBObject)() As IEnumerable(Of T)
            Return mObjects.OfType(Of T)().Where(Function(o) Not o.IsErased)
        End Function

        ''' <summary>
        ''' bBakAndRename and security are ignored, so no backup file is made. The version is only
        ''' written as a label and the content is not converted, unlike the real host.
        ''' </summary>
        Public Sub SaveAs(fileName As String, bBakAndRename As Boolean, version As DwgVersion, security As SecurityParameters)
            Dim root As New XElement("drawing", New XAttribute("version", version.ToString()))
            For Each id As ObjectId In mLayers
                root.Add(New XElement("layer", New XAttribute("name", CType(id.Target, LayerTableRecord).Name)))
            Next
            For Each btr In mBlocks.Where(Function(b) Not b.IsErased)
                If btr.IsXref Then
                    root.Add(New XElement("xref", New XAttribute("name", btr.Name), New XAttribute("path", btr.PathName),
                        New XAttribute("overlay", btr.IsFromOverlayReference), New XAttribute("unloaded", btr.IsUnloaded),
                        New XAttribute("nested", btr.IsNested), New XAttribute("inserts", btr.InsertCount)))
                Else
                    root.Add(New XElement("block", New XAttribute("name", btr.Name), New XAttribute("inserts", btr.InsertCount)))
                End If
            Next
            For Each entry In Entries(ImageDictionaryKey)
                Dim def = CType(entry.Value.Target, RasterImageDef)
                root.Add(New XElement("image", New XAttribute("name", entry.Key), New XAttribute("path", def.SourceFileName),
                    New XAttribute("loaded", def.IsLoaded), New XAttribute("images", Live(Of RasterImage)().Count(Function(i) i.ImageDefId.Target Is def))))
            Next
            For Each kind In UnderlayKinds
                For Each entry In Entries(UnderlayDefinition.GetDictionaryKey(kind.Value))
                    Dim def = CType(entry.Value.Target, UnderlayDefinition)
                    root.Add(New XElement(kind.Key, New XAttribute("name", entry.Key), New XAttribute("path", def.SourceFileName),
                        If(def.ItemName = "", Nothing, New XAttribute("item", def.ItemName)), New XAttribute("loaded", def.Loaded), New XAttribute("references", Live(Of UnderlayReference)().Count(Function(u) u.DefinitionId.Target Is def))))
                Next
            Next
            For Each entry In Entries(DataLinkDictionaryKey)
                Dim link = CType(entry.Value.Target, DataLink)
                root.Add(New XElement("datalink", New XAttribute("name", link.Name), New XAttribute("connection", link.ConnectionString),
                    New XAttribute("adapter", link.DataAdapterId), New XAttribute("targets", link.Targets.Where(Function(t) Not t.Target.IsErased).Count())))
            Next
            root.Save(fileName)
            mFilename = Path.GetFullPath(fileName)
        End Sub

        ''' <summary>
        ''' includeGhosts is ignored. The graph is built only from this drawing's live xref blocks,
        ''' without reading any nested drawing.
        ''' </summary>
        Public Function GetHostDwgXrefGraph(includeGhosts As Boolean) As XrefGraph
            Return New XrefGraph(mBlocks.Where(Function(b) b.IsXref AndAlso Not b.IsErased))
        End Function

        ''' <summary>An xref is resolved when it is loaded and its file is found.</summary>
        Public Sub ResolveXrefs(useThreadEngine As Boolean, doNewOnly As Boolean)
            ' useThreadEngine and doNewOnly are ignored, and every live xref is checked again.
            ' Only the file's existence counts here.
            For Each btr In mBlocks.Where(Function(b) b.IsXref AndAlso Not b.IsErased)
                btr.Resolved = Not btr.IsUnloaded AndAlso Resolve(Me, btr.PathName) IsNot Nothing
            Next
        End Sub

        ''' <summary>Reloads xrefs, and images and underlays, from their files.</summary>
        Public Sub ReloadXrefs(ids As ObjectIdCollection)
            For Each id In ids
                Dim target As DBObject = id.Target
                If TypeOf target Is BlockTableRecord Then
                    Dim btr = CType(target, BlockTableRecord)
                    btr.IsUnloaded = False
                    btr.Resolved = Resolve(Me, btr.PathName) IsNot Nothing
                ElseIf TypeOf target Is RasterImageDef Then
                    CType(target, RasterImageDef).Load()
                ElseIf TypeOf target Is UnderlayDefinition Then
                    CType(target, UnderlayDefinition).Load(Nothing)
                Else
                    Throw New ArgumentException("Not a reference: " & target.Handle.ToString())
                End If
            Next
        End Sub

        ''' <summary>
        ''' A bound xref becomes a plain block. Its layers "xref|layer" become "xref$0$layer", or with
        ''' insertBind just "layer", merged into a layer of that name when there is one.
        ''' </summary>
        Public Sub BindXrefs(ids As ObjectIdCollection, insertBind As Boolean)
            For Each id In ids
                Dim btr = CType(id.Target, BlockTableRecord)
                If Not btr.IsResolved Then Throw New InvalidOperationException("The xref is not resolved: " & btr.Name)
                btr.UpgradeOpen()
                btr.IsXref = False
                btr.PathName = ""
                Dim prefix As String = btr.Name & "|"
                For Each layerId As ObjectId In mLayers
                    Dim layer = CType(layerId.Target, LayerTableRecord)
                    If Not layer.Name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim rest As String = layer.Name.Substring(prefix.Length)
                    If Not insertBind Then
                        layer.Name = btr.Name & "$0$" & rest
                    ElseIf mLayers.Any(Function(other) CType(other.Target, LayerTableRecord).Name.Equals(rest, StringComparison.OrdinalIgnoreCase)) Then
                        layer.Erase()
                    Else
                        layer.Name = rest
                    End If
                Next
            Next
        End Sub
    End Class

End Namespace
