' Gathers a drawing database's external references: xref block records, raster image definitions,
' PDF/DGN/DWF underlay definitions and data links. It also counts the entities that use each one,
' and relinks those users when a raster or underlay definition is renamed. AllRasterImageDefs,
' AllXrefs, AllUnderLays and AllDataLinks reuse the shared AmbientTransaction when it is set and
' not disposed; otherwise each starts a transaction of its own and disposes it on both the normal
' and the exception path. ReferencesGet and RenameTo instead use the database's top transaction,
' so a transaction must already be open when they are called. RenameTo creates a new definition,
' repoints every reference to it, and only then unloads and erases the old one through Detach.
Imports Teigha
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface
Imports Teigha.Colors
Imports System.Windows.Forms

Namespace Global.FENROTOR.FixRefs.Core
Public Class AllXPaths

    ''' <summary>
    ''' Caller-supplied transaction shared by the collector methods. They only read through it and
    ''' never dispose it, so whoever assigns it remains responsible for ending it.
    ''' </summary>
    Friend Shared AmbientTransaction As Transaction
    ''' <summary>
    ''' Zwraca listę wszystkich Xrefów w obecnej bazie.
    ''' </summary>
    ''' <param name="dwgdata"></param>
    ''' <returns></returns>
    Public Shared Function AllXrefGraphNodes(dwgdata As Database) As List(Of XrefGraphNode)
        ' Nodes found by the depth-first walk from the root come first, in nesting order, followed
        ' by any nodes that only the flat index loop reaches.
        Dim allXFSnodes As New List(Of XrefGraphNode) 'lista nodes
        Dim graphx As XrefGraph = dwgdata.GetHostDwgXrefGraph(True)
        AddNestedNodes(graphx.RootNode, allXFSnodes)
        ' Loop through the graph's XREF nodes, collecting each one not yet in the list
        For i As Integer = 0 To graphx.NumNodes - 1
            Dim node As XrefGraphNode = graphx.GetXrefNode(i)
            ' The root node stands for the host drawing itself rather than an attached xref, so it
            ' is left out of the result.
            If node = graphx.RootNode Then
            Else
                ' The flat pass adds only nodes the recursive walk did not reach, so each node
                ' appears once even though most are visited twice.
                If allXFSnodes.Contains(node) Then 'già cè
                Else
                    allXFSnodes.Add(node)
                End If
            End If
        Next
        Return allXFSnodes
    End Function

    ''' <summary>
    ''' Depth-first walk over outgoing edges. The Contains test prevents duplicates when one xref is
    ''' nested under several parents. It also stops the walk at a node already collected, so a
    ''' circular reference cannot recurse forever.
    ''' </summary>
    Private Shared Sub AddNestedNodes(node As GraphNode, allXFSnodes As List(Of XrefGraphNode))
        ' Loop through the graph node's children nodes recursively, collecting each
        For i As Integer = 0 To node.NumOut - 1
            ' DirectCast expects every child to be an XrefGraphNode; any other node type raises
            ' InvalidCastException and aborts the whole collection.
            Dim graphnod As XrefGraphNode = DirectCast(node.Out(i), XrefGraphNode)
            If allXFSnodes.Contains(graphnod) Then 'già cè
            Else
                allXFSnodes.Add(graphnod)
                AddNestedNodes(graphnod, allXFSnodes) ' Recursively call AddNestedNodes() for nested XREFs
            End If
        Next
    End Sub
    ''' <summary>
    ''' Raster
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public Shared Function AllRasterImageDefs(data As Database) As Dictionary(Of DictionaryEntry, RasterImageDef)
        ' Keyed by the image dictionary entry, so the caller keeps each image's name next to its
        ' definition.
        Dim dicout As New Dictionary(Of DictionaryEntry, RasterImageDef)

        Dim tr As Transaction
        ' A disposed ambient transaction is treated like a missing one, so a stale reference left
        ' in the field falls back to a private transaction instead of failing.
        If AmbientTransaction Is Nothing OrElse AmbientTransaction.IsDisposed Then
            tr = data.TransactionManager.StartTransaction()
        Else
            tr = AmbientTransaction
        End If
        Try
            Dim imageDictId As ObjectId = RasterImageDef.GetImageDictionary(data)
            ' A null id means the drawing has no image dictionary yet, in which case an empty
            ' dictionary is returned.
            If imageDictId.IsNull = False Then
                Dim imageDictionary As DBDictionary = TryCast(tr.GetObject(imageDictId, OpenMode.ForRead), DBDictionary)
                ' For each entry in the dictionary, get the raster image definition and
                ' collect data from it
                For Each entry As DBDictionaryEntry In imageDictionary
                    Dim imageDef As RasterImageDef = TryCast(tr.GetObject(entry.Value, OpenMode.ForRead), RasterImageDef)
                    ' Entries that are not raster image definitions are skipped rather than
                    ' raising an error.
                    If imageDef IsNot Nothing Then
                        dicout.Add(entry, imageDef)
                    End If
                Next
            End If
        Catch ex As System.Exception
            ' Only a transaction started here is disposed before rethrowing; the ambient one stays
            ' open for its owner.
            If Not tr Is AmbientTransaction Then tr.Dispose()
            Throw ex
        End Try
        If Not tr Is AmbientTransaction Then tr.Dispose()
        Return dicout
    End Function
    ''' <summary>
    ''' Nullable Xref
    ''' </summary>
    ''' <param name="dwgdata"></param>
    ''' <returns></returns>
    Public Shared Function AllXrefs(dwgdata As Database, Optional WithNested As Boolean = False) As List(Of BlockTableRecord)
        Dim xbtrL As New List(Of BlockTableRecord)
        Dim tr As Transaction
        If AmbientTransaction Is Nothing OrElse AmbientTransaction.IsDisposed Then
            tr = dwgdata.TransactionManager.StartTransaction()
        Else
            tr = AmbientTransaction
        End If
        Try

            Dim lxgn As List(Of XrefGraphNode) = AllXrefGraphNodes(dwgdata) ' devono essere tutti i Xrefs
            For Each xnode As XrefGraphNode In lxgn
                ' With WithNested False, only xrefs attached directly to the host drawing are
                ' returned; nested ones are skipped before their records are opened.
                If WithNested = False And xnode.IsNested Then
                    Continue For
                End If
                ' A node whose block table record cannot be opened is silently dropped, so the
                ' result can be shorter than the graph's node list.
                Try
                    Dim xbtr As BlockTableRecord = tr.GetObject(xnode.BlockTableRecordId, OpenMode.ForRead)
                    ' Keeps each record once if two graph nodes lead to the same object.
                    If xbtrL.Contains(xbtr) Then
                        Continue For
                    Else
                        xbtrL.Add(xbtr)
                    End If
                Catch ex As System.Exception
                End Try
            Next
        Catch ex As System.Exception
            If Not tr Is AmbientTransaction Then tr.Dispose()
            Throw ex
        End Try
        If Not tr Is AmbientTransaction Then tr.Dispose()
        Return xbtrL
    End Function

    ''' <summary>
    ''' Dictionary Entry=PDF-> PdfDefinition 
    ''' </summary>
    ''' <param name="dwgdata"></param>
    ''' <returns></returns>
    Public Shared Function AllUnderLays(dwgdata As Database) As Dictionary(Of DictionaryEntry, UnderlayDefinition)
        Dim dicout As New Dictionary(Of DictionaryEntry, UnderlayDefinition)

        Dim tr As Transaction
        If AmbientTransaction Is Nothing OrElse AmbientTransaction.IsDisposed Then
            tr = dwgdata.TransactionManager.StartTransaction()
        Else
            tr = AmbientTransaction
        End If
        Try
            Dim nod As DBDictionary =
                tr.GetObject(dwgdata.NamedObjectsDictionaryId, OpenMode.ForRead)
            Dim underlayDefDict As DBDictionary
            Dim DictLmain As New List(Of DBDictionary)
            Dim key As String
            Dim value As ObjectId
            ' Each of the three blocks looks up one underlay kind. A kind with no dictionary in
            ' the named objects dictionary is skipped, so a drawing holding only PDFs yields only
            ' PDF definitions.
            If True Then
                ' GetDictionaryKey supplies the named-objects-dictionary key under which
                ' definitions of the given type are stored.
                key = UnderlayDefinition.GetDictionaryKey(GetType(PdfDefinition))
                If nod.Contains(key) Then
                    value = nod.GetAt(key)
                    underlayDefDict = DirectCast(tr.GetObject(value, OpenMode.ForRead), DBDictionary)
                    DictLmain.Add(underlayDefDict)
                End If
            End If
            If True Then
                key = UnderlayDefinition.GetDictionaryKey(GetType(DgnDefinition))
                If nod.Contains(key) Then
                    value = nod.GetAt(key)
                    underlayDefDict = DirectCast(tr.GetObject(value, OpenMode.ForRead), DBDictionary)
                    DictLmain.Add(underlayDefDict)
                End If
            End If
            If True Then
                key = UnderlayDefinition.GetDictionaryKey(GetType(DwfDefinition))
                If nod.Contains(key) Then
                    value = nod.GetAt(key)
                    underlayDefDict = DirectCast(tr.GetObject(value, OpenMode.ForRead), DBDictionary)
                    DictLmain.Add(underlayDefDict)
                End If
            End If
            ' Entries of all found dictionaries are merged into one result, PDF first, then DGN,
            ' then DWF.
            For Each underlayDefDict In DictLmain
                For Each entry As DBDictionaryEntry In underlayDefDict
                    Dim oid As ObjectId = entry.Value
                    Dim ud As UnderlayDefinition = tr.GetObject(oid, OpenMode.ForRead)
                    dicout.Add(entry, ud)
                Next
            Next
        Catch ex As System.Exception
            If Not tr Is AmbientTransaction Then tr.Dispose()
            Throw ex
        End Try
        If Not tr Is AmbientTransaction Then tr.Dispose()
        Return dicout
    End Function
    ''' <summary>
    ''' Every data link of the drawing
    ''' </summary>
    ''' <param name="dwgdata"></param>
    ''' <returns></returns>
    Public Shared Function AllDataLinks(dwgdata As Database) As List(Of DataLink)
        Dim listout As New List(Of DataLink)

        Dim tr As Transaction
        If AmbientTransaction Is Nothing OrElse AmbientTransaction.IsDisposed Then
            tr = dwgdata.TransactionManager.StartTransaction()
        Else
            tr = AmbientTransaction
        End If
        Try
            ' A drawing without data links has no data link dictionary.
            If dwgdata.DataLinkDictionaryId.IsNull = False Then
                Dim linkDict As DBDictionary = tr.GetObject(dwgdata.DataLinkDictionaryId, OpenMode.ForRead)
                For Each entry As DBDictionaryEntry In linkDict
                    Dim dl As DataLink = TryCast(tr.GetObject(entry.Value, OpenMode.ForRead), DataLink)
                    If dl IsNot Nothing Then
                        listout.Add(dl)
                    End If
                Next
            End If
        Catch ex As System.Exception
            If Not tr Is AmbientTransaction Then tr.Dispose()
            Throw ex
        End Try
        If Not tr Is AmbientTransaction Then tr.Dispose()
        Return listout
    End Function
    ''' <summary>
    ''' return référence
    ''' </summary>
    ''' <param name="raster"></param>
    ''' <returns></returns>
    Public Shared Function ReferencesGet(raster As Teigha.DatabaseServices.RasterImageDef) As List(Of RasterImage)
        ' Relies on an already open transaction: TopTransaction is Nothing when none is active,
        ' and the GetObject calls then fail, which ReferenceCount turns into 0.
        Dim tr As Transaction = raster.Database.TransactionManager.TopTransaction
        Dim refs As New List(Of RasterImage)
        ' Each persistent reactor is opened and then its owner is tested. Only a RasterImage whose
        ' ImageDefId equals this definition's id is kept, so an image owning a reactor but
        ' pointing to a different definition is dropped.
        For Each idEnt As ObjectId In raster.GetPersistentReactorIds
            Dim imageRef As RasterImage
            Dim oid As ObjectId
            Dim dbo As DBObject = tr.GetObject(idEnt, OpenMode.ForRead)
            dbo = tr.GetObject(dbo.OwnerId, OpenMode.ForRead)
            imageRef = TryCast(dbo, RasterImage)
            If imageRef IsNot Nothing Then
                oid = imageRef.ImageDefId
                If oid.Equals(raster.Id) Then
                    refs.Add(imageRef)
                End If
            End If
        Next idEnt
        Return refs

    End Function
    ''' <summary>
    ''' return référence
    ''' </summary>
    ''' <param name="underlay"></param>
    ''' <returns></returns>
    Public Shared Function ReferencesGet(underlay As UnderlayDefinition) As List(Of UnderlayReference)

        Dim tr As Transaction = underlay.Database.TransactionManager.TopTransaction
        Dim refs As New List(Of UnderlayReference)
        ' Unlike the raster overload, the reactor object itself is tested as an UnderlayReference,
        ' with no hop to its owner.
        For Each idEnt As ObjectId In underlay.GetPersistentReactorIds
            Dim imageRef As UnderlayReference
            imageRef = TryCast(tr.GetObject(idEnt, OpenMode.ForRead), UnderlayReference)
            If imageRef IsNot Nothing Then
                Dim oid As ObjectId = imageRef.DefinitionId
                If oid.Equals(underlay.Id) Then
                    refs.Add(imageRef)
                End If
            End If
        Next idEnt
        Return refs

    End Function
    ''' <summary>
    ''' return refences
    ''' </summary>
    ''' <param name="dataL"></param>
    ''' <returns></returns>
    Public Shared Function ReferencesGet(dataL As Teigha.DatabaseServices.DataLink) As List(Of Entity)
        Dim tr As Transaction = dataL.Database.TransactionManager.TopTransaction
        Dim refs As New List(Of Entity)
        ' GetTargets yields the ids of objects linked to this data link; targets that are not
        ' entities are not returned.
        For Each oid As ObjectId In dataL.GetTargets
            Dim dat1 As Entity = TryCast(tr.GetObject(oid, OpenMode.ForRead), Entity)
            If dat1 IsNot Nothing Then
                refs.Add(dat1)
            End If
        Next
        Return refs
    End Function

    ''' <summary>
    ''' return count ref
    ''' </summary>
    ''' <param name="Xref"></param>
    ''' <returns></returns>
    Public Shared Function ReferenceCount(Xref As BlockTableRecord) As Integer
        Try
            ' The first argument limits the count to direct references, so inserts found only
            ' inside other blocks are not counted.
            Dim ids As ObjectIdCollection = Xref.GetBlockReferenceIds(True, True)
            Return ids.Count

        Catch ex As System.Exception
            ' Any failure yields 0, so a result of 0 cannot distinguish "no references" from
            ' "could not count".
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' return count ref
    ''' </summary>
    ''' <param name="UnderlayDef">pdf dwg dgn</param>
    ''' <returns></returns>
    Public Shared Function ReferenceCount(UnderlayDef As UnderlayDefinition) As Integer
        Try

            ' Errors from ReferencesGet, such as no open transaction, end up as 0 here.
            Dim ids As List(Of UnderlayReference) = ReferencesGet(UnderlayDef)
            Return ids.Count

        Catch ex As System.Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' return count ref
    ''' </summary>
    ''' <param name="Raster"></param>
    ''' <returns></returns>
    Public Shared Function ReferenceCount(Raster As RasterImageDef) As Integer
        Try

            Dim ids As List(Of RasterImage) = ReferencesGet(Raster)
            Return ids.Count

        Catch ex As System.Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' conta
    ''' </summary>
    ''' <param name="DataL"></param>
    ''' <returns></returns>
    Public Shared Function ReferenceCount(DataL As Teigha.DatabaseServices.DataLink) As Integer
        Try

            Dim ids As List(Of Entity) = ReferencesGet(DataL)
            Return ids.Count

        Catch ex As System.Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Leaves referencing images untouched; RenameTo moves them to the new definition before
    ''' calling this.
    ''' </summary>
    Public Shared Sub Detach(raster As RasterImageDef, dictItem As DictionaryEntry)
        raster.Unload(True)
        raster.Erase()
    End Sub
    Public Shared Sub Detach(UnderlayDef As UnderlayDefinition, dictItem As DictionaryEntry)
        UnderlayDef.Unload()
        UnderlayDef.Erase()
    End Sub
    ''' <summary>
    ''' aggiorna i riferimenti e quindi elimina il vecchio
    ''' deve essere chiamato da OXpaths item
    ''' </summary>
    ''' <param name="newName"></param>
    ''' <param name="underlay"></param>
    Public Shared Sub RenameTo(newName As String, ByRef underlay As UnderlayDefinition)


        ' Like ReferencesGet, this needs an open top transaction, and all new and modified objects
        ' belong to it.
        Dim tr As Transaction = underlay.Database.TransactionManager.TopTransaction
        Dim PdfDef As PdfDefinition
        Dim pc As UnderlayDefinition
        Dim udic As DBDictionary
        Dim id As ObjectId
        Dim key As String
        Dim dgnDef As DgnDefinition
        Dim dwfDef As DwfDefinition
        ' The concrete type decides both the dictionary key and which new definition object is
        ' built.
        PdfDef = TryCast(underlay, PdfDefinition)
        dgnDef = TryCast(underlay, DgnDefinition)
        dwfDef = TryCast(underlay, DwfDefinition)
        If PdfDef IsNot Nothing Then
            key = UnderlayDefinition.GetDictionaryKey(GetType(PdfDefinition))
            pc = New PdfDefinition()
        ElseIf dgnDef IsNot Nothing Then
            key = UnderlayDefinition.GetDictionaryKey(GetType(DgnDefinition))
            pc = New DgnDefinition()
        ElseIf dwfDef IsNot Nothing Then
            key = UnderlayDefinition.GetDictionaryKey(GetType(DwfDefinition))
            pc = New DwfDefinition()
        Else
            ' Any other definition type leaves the drawing and the caller's variable unchanged.
            Exit Sub
        End If
        ' The per-type definition dictionary is located through the named objects dictionary and
        ' reopened for write so the new entry can be added.
        id = DirectCast(tr.GetObject(underlay.Database.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary).GetAt(key)
        udic = DirectCast(tr.GetObject(id, OpenMode.ForWrite), DBDictionary)

        ' Source file and item name are copied so the new definition points at the same file and
        ' sheet under the new key.
        pc.SourceFileName = underlay.SourceFileName
        pc.ItemName = underlay.ItemName
        Try
            ' A failed load is ignored, so the rename still completes when the file cannot be
            ' found or read.
            pc.Load(Nothing)
        Catch
        End Try
        ' SetAt hands the new object to the dictionary before AddNewlyCreatedDBObject registers it
        ' with the transaction.
        udic.SetAt(newName, pc)
        tr.AddNewlyCreatedDBObject(pc, True)



        'ricollego i riferimenti alle immagini
        Dim lista As List(Of UnderlayReference) = ReferencesGet(underlay)
        For Each rifriev As UnderlayReference In lista
            ' ReferencesGet opened them for read; UpgradeOpen is needed before changing
            ' DefinitionId.
            rifriev.UpgradeOpen()
            rifriev.DefinitionId = pc.ObjectId
        Next

        ' The old definition is erased only after every reference points to the new one. The ByRef
        ' argument is then replaced so the caller continues with the new definition.
        Detach(underlay, Nothing)
        underlay = pc
    End Sub
    ''' <summary>
    ''' aggiorna i riferimenti e quindi elimina il vecchio
    ''' deve essere chiamato da OXpaths item
    ''' </summary>
    ''' <param name="newName"></param>
    ''' <param name="raster"></param>
    Public Shared Sub RenameTo(newName As String, ByRef raster As RasterImageDef)
        'When renaming a reference, the relative path to the reference is retained. The full path is updated in the reference itself, but the relative path is not.
        ' Vedi Rinominare: permette di modificare il nome della figura senza indicare dove si trova. Il rinominare mantiene il percorso
        ' bisogna creare  Raster
        Dim tr As Transaction = raster.Database.TransactionManager.TopTransaction
        ' The image dictionary is opened for write because the duplicate is added to it under the
        ' new name.
        Dim imageDictId As ObjectId = RasterImageDef.GetImageDictionary(raster.Database)
        Dim imageDictionary As DBDictionary = DirectCast(tr.GetObject(imageDictId, OpenMode.ForWrite), DBDictionary)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''WRITE raster
        Dim rimDup As RasterImageDef = New RasterImageDef
        ' Each file name is copied in its own Try, so a failure on one leaves only that property
        ' at its default while the rename continues.
        Try
            rimDup.SourceFileName = raster.SourceFileName
        Catch
        End Try
        Try
            rimDup.ActiveFileName = raster.ActiveFileName
        Catch
        End Try
        ' SetAt returns the new entry's id, which is then assigned to every image below.
        Dim copyId As ObjectId = imageDictionary.SetAt(newName, rimDup)
        tr.AddNewlyCreatedDBObject(rimDup, True)


        'I precedenti riferimenti si rimuovono tramite erase quelli validi devono essere aggiornati
        'ricollego i riferimenti alle immagini
        Dim lista As List(Of RasterImage) = ReferencesGet(raster)
        For Each rifriev As RasterImage In lista
            rifriev.UpgradeOpen()
            ' The image is both associated with the new definition object and given its id.
            rifriev.AssociateRasterDef(rimDup)
            rifriev.ImageDefId = copyId
        Next
        ' Erasing happens last; if an exception occurs earlier, the old definition remains in the
        ' drawing.
        Detach(raster, Nothing)
        raster = rimDup
    End Sub
End Class
End Namespace
