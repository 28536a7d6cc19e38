' Reads a drawing's external references (data links, xref blocks, raster image definitions and
' underlay definitions) into XrefEntry dictionaries keyed by object handle, and later writes
' changes made on those entries back to the same file. The constructor opens the drawing, scans it
' through AllXPaths under one transaction, fills the dictionaries, then releases the database, so
' no database stays open between calls. UpdateReferences reopens the file from SourcePath, scans
' again, matches each object to its entry by handle string, applies the entry's changes, and then
' either reloads inside an open document or saves the closed file. Option Compare Text makes the
' Like test on data adapter ids case-insensitive.
Option Compare Text
Imports System.IO
Imports Bricscad.Windows
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Teigha.Geometry
Imports JTBW_AutoCAD
Imports Teigha
Imports Teigha.GraphicsInterface

Imports FPT = FENROTOR.FixRefs.Core.FilePathTool.RelativePathFormat
Friend Class XrefCollector
    ''' <summary>
    ''' Set when an underlay is renamed. Shared, so it covers every collector.
    ''' </summary>
    Private Shared mUnderlayRenamed As Boolean

    Friend Shared Property UnderlayRenamed As Boolean
        Get
            Return mUnderlayRenamed
        End Get
        Set(value As Boolean)
            mUnderlayRenamed = value
        End Set
    End Property

    ''' <summary>
    ''' Each dictionary is keyed by the object's handle string, which lets UpdateReferences find the
    ''' same entry again in a later, separate open of the file.
    ''' </summary>
    Public DataLinkRefs As New Dictionary(Of String, XrefEntry)
    Public XrefRefs As New Dictionary(Of String, XrefEntry)
    Public RasterRefs As New Dictionary(Of String, XrefEntry)
    Public UnderlayRefs As New Dictionary(Of String, XrefEntry)
    Public PendingRefs As New Dictionary(Of String, XrefEntry)
    Public OtherRefs As New Dictionary(Of String, XrefEntry)


    Public ErrorMessage As String
    Public ResultMessage As String

    Public ReadOnly Property OriginalVersion As DwgVersion
        Get
            Return mOriginalVersion
        End Get
    End Property

    Public Property TargetVersion As DwgVersion
        Get
            Return mTargetVersion
        End Get
        Set(value As DwgVersion)
            mTargetVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Sums all six dictionaries; UpdateReferences returns at once when this is zero.
    ''' </summary>
    Public Function TotalReferenceCount() As Integer
        Return DataLinkRefs.Count + XrefRefs.Count + RasterRefs.Count + UnderlayRefs.Count + PendingRefs.Count + OtherRefs.Count
    End Function

    ''' <summary>
    ''' Tries to open the file with FileShare.None; any exception, including a missing file or
    ''' denied access, is reported as locked.
    ''' </summary>
    Private Shared Function isLocked(Filename As String) As Boolean
        Dim locked As Boolean
        Try
            Dim fs = File.Open(Filename, FileMode.Open, FileAccess.Read, FileShare.None)
            fs.Close()
            fs.Dispose()

            locked = False
        Catch
            locked = True
        End Try
        Return locked
    End Function

    ''' <summary>
    ''' Several enum values share one label, for example AC1010, AC1011 and AC1012. The Case Else
    ''' branch compares enum values numerically, so any version above AC1027 gets one label and any
    ''' other unlisted version gets a second one.
    ''' </summary>
    Public Shared Function VersionLabel(v As DwgVersion) As String
        Select Case v
            Case DwgVersion.AC1001, DwgVersion.AC1002
                Return Global.Strings.StringTable.GetString23()

            Case DwgVersion.AC1003
                Return Global.Strings.StringTable.GetString24()

            Case DwgVersion.AC1004
                Return Global.Strings.StringTable.GetString25()

            Case DwgVersion.AC1005, DwgVersion.AC1006
                Return Global.Strings.StringTable.GetString26()

            Case DwgVersion.AC1007, DwgVersion.AC1008, DwgVersion.AC1009
                Return Global.Strings.StringTable.GetString27()

            Case DwgVersion.AC1010, DwgVersion.AC1011, DwgVersion.AC1012
                Return Global.Strings.StringTable.GetString28()

            Case DwgVersion.AC1013, DwgVersion.AC1014
                Return Global.Strings.StringTable.GetString29()

            Case DwgVersion.AC1015
                Return Global.Strings.StringTable.GetString30()

            Case DwgVersion.AC1800a, DwgVersion.AC1800
                Return Global.Strings.StringTable.GetString31()

            Case DwgVersion.AC2100a, DwgVersion.AC1021
                Return Global.Strings.StringTable.GetString32()

            Case DwgVersion.AC2400a, DwgVersion.AC1024
                Return Global.Strings.StringTable.GetString33()

            Case DwgVersion.AC1027
                Return Global.Strings.StringTable.GetString34()

            Case Else

                If v > DwgVersion.AC1027 Then
                    Return Global.Strings.StringTable.GetString35()
                Else
                    Return Global.Strings.StringTable.GetString36()
                End If

        End Select
    End Function


    ''' <summary>
    ''' Sets SourcePath, opens the drawing, gathers every reference into the dictionaries and
    ''' releases the database. Failures end up in ErrorMessage: opening errors replace it, while
    ''' per-category errors are appended to it.
    ''' </summary>
    Public Sub New(Filename As String)

        SourcePath = Filename

        Dim saveDoc As Document = Nothing
        Dim lock As DocumentLock


        ' Checked before the drawing is opened, so the result reflects other processes rather than
        ' this open.
        Dim locked As Boolean = isLocked(Filename)

        Try
            Working = JTBW_AutoCAD.Commons1.OpenDwgAsHiddenDatabase(Filename, saveDoc)
        Catch ex As System.Exception
            Me.ErrorMessage = ex.Message
            Return
        End Try

        ' If the file is locked, the CAD doc will be null, and the file is open exclusively. 
        ' OR: if the document exists in CAD and is readonly, we treat as locked.
        If (saveDoc Is Nothing) AndAlso locked OrElse (Not saveDoc Is Nothing AndAlso saveDoc.IsReadOnly) Then
            Me.ErrorMessage = Global.Strings.StringTable.GetString37()
            If saveDoc Is Nothing Then Working.Dispose()

            Return
        End If

        ' A non-null saveDoc is treated as a drawing open in the host: it is locked, and its
        ' database is not disposed later.
        If Not saveDoc Is Nothing Then
            lock = saveDoc.LockDocument()
        Else
            lock = Nothing
        End If

        Using trans As Transaction = Working.TransactionManager.StartTransaction()
            ' Published to AllXPaths for the scan and the entry-building loops, and cleared again
            ' before the Using block ends.
            AllXPaths.AmbientTransaction = trans

            Try
                ' A scan failure is recorded but does not stop the constructor; the loops below
                ' then use whatever the scan fields hold.
                Scan()
            Catch ex As System.Exception
                Me.ErrorMessage = ex.Message
            End Try

            mOriginalVersion = Working.OriginalFileVersion

            Dim connection As String
            Dim rawPath As Boolean
            Try
                For Each dle As DataLink In ScannedDataLinks
                    ' Skip is True when AllXPaths counts no references to the link.
                    Dim Skip = (AllXPaths.ReferenceCount(dle) = 0)
                    connection = dle.ConnectionString
                    rawPath = False

                    ' When the adapter id matches the pattern, the stored connection string is
                    ' replaced and rawPath is set for the entry.
                    If dle.DataAdapterId Like Global.Strings.StringTable.GetString38() Then
                        connection = Global.Strings.StringTable.GetString39()
                        rawPath = True
                    End If

                    ' Add throws on a duplicate handle, and because the Try surrounds the whole
                    ' loop, the first failure stops the remaining data links from being added.
                    DataLinkRefs.Add(dle.Handle.ToString, New XrefEntry(connection,
                                                   dle.Name, False, Skip, dle.Handle.ToString, XrefEntry.XrefState.Detached, Me, FPT.DotDotSlash, rawPath, False, False))

                Next
            Catch ex As System.Exception
                ErrorMessage &= (Global.Strings.StringTable.GetString40() & ex.Message)
            End Try

            ' Unlike the data link loop, each block has its own Try, so one failing xref does not
            ' stop the rest. An unreferenced xref is marked to skip, and overlay and unloaded
            ' status go into the entry.
            For Each br As BlockTableRecord In ScannedBlocks
                Try
                    XrefRefs.Add(br.Handle.ToString, New XrefEntry(br.PathName, br.Name, False, br.XrefStatus = XrefStatus.Unreferenced, br.Handle.ToString, XrefEntry.XrefState.Attached, Me, FPT.DotDotSlash, False, Not br.IsFromOverlayReference, br.IsUnloaded))
                Catch ex As System.Exception
                    ErrorMessage &= (Global.Strings.StringTable.GetString40() & ex.Message)
                End Try
            Next

            Dim handle As String
            Try
                ' Image definitions are keyed by DictionaryEntry; the entry's Key, converted to a
                ' string, becomes the name, and the unloaded state is passed as Not IsLoaded.
                For Each k In ScannedImageDefs.Keys
                    Dim ri = ScannedImageDefs(k)
                    Dim skip = (AllXPaths.ReferenceCount(ri) = 0)
                    Skip = False

                    RasterRefs.Add(ri.Handle.ToString, New XrefEntry(ri.SourceFileName, CStr(k.Key), False, Skip, ri.Handle.ToString, XrefEntry.XrefState.AttachedUnloaded, Me, FPT.DotDotSlash, False, False, Not ri.IsLoaded))

                Next
            Catch ex As System.Exception
                ErrorMessage &= (Global.Strings.StringTable.GetString40() & ex.Message)
            End Try


            Dim FileName_DBObjectID As DictionaryEntry
            Dim reftype As XrefEntry.XrefState
            Try
                For Each FileName_DBObjectID In ScannedUnderlays.Keys
                    Dim Underlay = ScannedUnderlays(FileName_DBObjectID)

                    ' Compares exact runtime types, so a subclass of any listed definition type
                    ' falls through to Unspecified.
                    If Underlay.GetType() Is GetType(RasterImageDef) Then
                        reftype = XrefEntry.XrefState.AttachedUnloaded
                    ElseIf Underlay.GetType() Is GetType(PdfDefinition) Then
                        reftype = XrefEntry.XrefState.Overlay
                    ElseIf Underlay.GetType() Is GetType(DgnDefinition) Then
                        reftype = XrefEntry.XrefState.OverlayUnloaded
                    ElseIf Underlay.GetType() Is GetType(DwfDefinition) Then
                        reftype = XrefEntry.XrefState.Reloadable
                    Else
                        reftype = XrefEntry.XrefState.Unspecified
                    End If

                    handle = Underlay.Handle.ToString

                    Dim Skip = (AllXPaths.ReferenceCount(Underlay) = 0)

                    UnderlayRefs.Add(handle, New XrefEntry(Underlay.SourceFileName, CStr(FileName_DBObjectID.Key), False, Skip, handle, reftype, Me, FPT.DotDotSlash, False, False, Not Underlay.Loaded))

                Next
            Catch ex As System.Exception
                ErrorMessage &= (Global.Strings.StringTable.GetString41() & ex.Message)
            End Try


            ' Cleared before the transaction is disposed at End Using.
            AllXPaths.AmbientTransaction = Nothing

        End Using
        ' With a document, only the lock is released because the database belongs to the document;
        ' otherwise the database opened here is disposed. Working is then set to Nothing, so
        ' UpdateReferences has to reopen the file.
        If Not lock Is Nothing Then
            lock.Dispose()
        Else
            Working.Dispose()
        End If
        Working = Nothing

    End Sub

    ''' <summary>
    ''' Fills the four scan fields from Working through AllXPaths. Both callers open Working and set
    ''' AllXPaths.AmbientTransaction before calling it.
    ''' </summary>
    Private Sub Scan()
        ScannedDataLinks = New List(Of DataLink)
        ScannedBlocks = New List(Of BlockTableRecord)
        ScannedImageDefs = New Dictionary(Of DictionaryEntry, RasterImageDef)
        ScannedUnderlays = New Dictionary(Of DictionaryEntry, UnderlayDefinition)

        ScannedBlocks = AllXPaths.AllXrefs(Working, False)
        ScannedImageDefs = AllXPaths.AllRasterImageDefs(Working)
        ScannedUnderlays = AllXPaths.AllUnderLays(Working)
        ScannedDataLinks = AllXPaths.AllDataLinks(Working)

    End Sub

    ''' <summary>
    ''' Results of the latest Scan; they hold objects of the database that was open at scan time and
    ''' are only used while that database is open.
    ''' </summary>
    Dim ScannedDataLinks As List(Of DataLink)
    Dim ScannedBlocks As List(Of BlockTableRecord)
    Dim ScannedImageDefs As Dictionary(Of DictionaryEntry, RasterImageDef)
    Dim ScannedUnderlays As Dictionary(Of DictionaryEntry, UnderlayDefinition)

    Private mOriginalVersion As DwgVersion
    Private mTargetVersion As DwgVersion
    Private mHasPendingChanges As Boolean

    ''' <summary>
    ''' Returns early when there are no entries or none reports NeedsUpdate. Otherwise it reopens
    ''' the drawing, applies each entry to its matching object in one transaction, commits only when
    ''' something changed, and sets ResultMessage.
    ''' </summary>
    Public Sub UpdateReferences()

        If TotalReferenceCount() = 0 Then
            Return
        End If

        Dim needsUpdate As Boolean = False

        ' Exit For only leaves the inner loop, so the flag is checked again to leave the outer
        ' loop on the first entry that needs an update.
        For Each xp As Dictionary(Of String, XrefEntry) In {DataLinkRefs, XrefRefs, UnderlayRefs, RasterRefs, OtherRefs, PendingRefs}
            For Each xp0 As XrefEntry In xp.Values
                If xp0.NeedsUpdate Then
                    needsUpdate = True
                    Exit For
                End If
            Next
            If needsUpdate Then
                Exit For
            End If
        Next

        If Not needsUpdate Then
            Return
        End If

        Dim saveDoc As Document = Nothing
        Dim lock As DocumentLock
        Try
            ' Reopens by path because the database used by the constructor was released;
            ' RetainOriginalThumbnailBitmap is set right after opening.
            Working = JTBW_AutoCAD.Commons1.OpenDwgAsHiddenDatabase(SourcePath, saveDoc)

            Working.RetainOriginalThumbnailBitmap = True
        Catch ex As System.Exception
            Me.ErrorMessage = ex.Message
            Return
        End Try

        If Not saveDoc Is Nothing Then
            lock = saveDoc.LockDocument()
        Else
            lock = Nothing
        End If


        ' The transaction is started before the working database is switched and before xrefs are
        ' resolved.
        Dim trans As Transaction = Working.TransactionManager.StartTransaction()


        ' Restored when the transaction ends, before Working is disposed, so the host's working
        ' database points back to the caller's drawing. A failed open returns before the switch.
        Dim savedatabase As Database = HostApplicationServices.WorkingDatabase

        HostApplicationServices.WorkingDatabase = Working

        Try
            ' Errors while resolving xrefs are ignored, so the update continues with whatever
            ' could be resolved.
            Working.ResolveXrefs(True, True)
        Catch
        End Try

        Dim changed As Boolean = False
        Dim needResetThumbnail As Boolean = False

        Using trans
            AllXPaths.AmbientTransaction = trans
            Try
                ' A fresh scan is needed because the earlier scan's objects belong to the database
                ' that has since been disposed.
                Scan()
            Catch ex As System.Exception
                Me.ErrorMessage = ex.Message
            End Try


            Dim prim As XrefEntry

            Dim rblocks As ObjectIdCollection = New ObjectIdCollection
            Dim rimages As ObjectIdCollection = New ObjectIdCollection


            Dim linkForWrite As DataLink
            For Each link As DataLink In ScannedDataLinks
                Try
                    ' Looks up the entry by handle string; a handle with no entry throws
                    ' KeyNotFoundException, which is caught below and only reported to the editor.
                    prim = DataLinkRefs(link.Handle.ToString)
                    linkForWrite = trans.GetObject(link.ObjectId, OpenMode.ForWrite)

                    ' Only data link changes set needResetThumbnail.
                    If prim.ApplyToDataLink(linkForWrite) Then
                        changed = True
                        needResetThumbnail = True
                    End If
                Catch ex As System.Exception
                    JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(Global.Strings.StringTable.GetString42() & ex.Message)
                End Try
            Next

            ' Blocks that change are gathered in rblocks so they can be reloaded in one call after
            ' every entry has been applied.
            For Each xref As BlockTableRecord In ScannedBlocks


                Try
                    prim = XrefRefs(xref.Handle.ToString)
                    Dim xrefForWrite As BlockTableRecord = trans.GetObject(xref.ObjectId, OpenMode.ForWrite)

                    Dim migrated As Boolean = prim.ApplyToBlockTable(xrefForWrite)

                    If migrated Then
                        changed = True


                        ' Only xrefs that stay attached and loaded, with no bind, bind-insert,
                        ' unload or remove request, are reloaded.
                        If Not (prim.IsBindRequested Or prim.IsBindInsertRequested) AndAlso Not prim.IsUnloadRequested AndAlso Not prim.IsRemoveRequested AndAlso Not xref.IsUnloaded Then
                            rblocks.Add(xref.ObjectId)
                        End If
                    End If

                Catch ex As System.Exception
                    JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(Global.Strings.StringTable.GetString43() & ex.Message)

                End Try
            Next

            For Each ri_dict As DictionaryEntry In ScannedImageDefs.Keys

                Dim imageDef As RasterImageDef = ScannedImageDefs(ri_dict)



                Try
                    ' The entry is taken out and added again under prim.XrefHandle after the apply
                    ' step, so its key follows the handle the entry holds at that point.
                    prim = RasterRefs(imageDef.Handle.ToString)
                    Dim imageDefForWrite As RasterImageDef = trans.GetObject(imageDef.ObjectId, OpenMode.ForWrite)
                    RasterRefs.Remove(prim.XrefHandle)

                    Dim migrated As Boolean = prim.ApplyToRasterImage(imageDefForWrite, ri_dict)
                    If migrated Then
                        changed = True

                        ' Only definitions that are still loaded after the change are queued for
                        ' reload.
                        If imageDefForWrite.IsLoaded Then
                            rimages.Add(imageDefForWrite.Id)
                        End If

                    End If

                    RasterRefs.Add(prim.XrefHandle, prim)
                Catch ex As System.Exception

                    JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(Global.Strings.StringTable.GetString44() & ex.Message)


                End Try
            Next

            Try
                ' This loop has one Try around all underlays, so a missing handle or a failed
                ' apply stops the remaining underlays and is appended to ErrorMessage instead of
                ' being reported to the editor.
                For Each ri_dict As DictionaryEntry In ScannedUnderlays.Keys

                    Dim underlaydef As UnderlayDefinition = ScannedUnderlays(ri_dict)



                    Dim handlestring As String = underlaydef.Handle.ToString


                    prim = UnderlayRefs(handlestring)
                    UnderlayRefs.Remove(prim.XrefHandle)

                    ' Opens the definition for write, so that ApplyToUnderlay can change it.
                    trans.GetObject(underlaydef.ObjectId, OpenMode.ForWrite)

                    ' Receives the document as well, which is Nothing when the file was opened
                    ' without one.
                    Dim migrated As Boolean = prim.ApplyToUnderlay(underlaydef, ri_dict, saveDoc)
                    If migrated Then
                        changed = True

                        ' Underlays share rimages with raster definitions and are queued unless an
                        ' unload or remove was requested.
                        If Not prim.IsUnloadRequested AndAlso Not prim.IsRemoveRequested Then
                            rimages.Add(underlaydef.Id)
                        End If

                    End If

                    UnderlayRefs.Add(prim.XrefHandle, prim)

                Next
            Catch ex As System.Exception
                ErrorMessage &= (Global.Strings.StringTable.GetString41() & ex.Message)
            End Try


            If changed Then
                If needResetThumbnail Then
                    Try
                        ResetThumbnail()
                    Catch ex As System.Exception
                        JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(Global.Strings.StringTable.GetString45())
                    End Try
                End If

                ' Reloading only happens when the drawing is open in a document; reload errors are
                ' ignored so that the commit still takes place.
                If lock IsNot Nothing Then
                    If rblocks.Count > 0 Then

                        Try
                            Working.ReloadXrefs(rblocks)
                        Catch ex As System.Exception
                        End Try
                    End If
                    If rimages.Count > 0 Then
                        Try
                            Working.ReloadXrefs(rimages)
                        Catch ex As System.Exception
                        End Try
                    End If
                End If

                trans.Commit()

            Else
                ' Without changes the transaction is disposed without a commit, which discards
                ' anything opened for write.
                trans.Dispose()
            End If

            AllXPaths.AmbientTransaction = Nothing

        End Using
        ' Runs after End Using, so the caller's working database is back in place before the lock
        ' is released or Working is disposed.
        HostApplicationServices.WorkingDatabase = savedatabase

        If lock IsNot Nothing Then


            lock.Dispose()
            ' The regen redraws the open document with the committed changes.
            saveDoc.Editor.Regen()

            If changed Then
                ResultMessage = Global.Strings.StringTable.GetString46()
            Else
                ResultMessage = Global.Strings.StringTable.GetString47()

            End If

        Else
            If changed Then

                Try

                    Dim dt As DateTime
                    ' The last-write time is read before the save and written back after it, so
                    ' the file keeps its old timestamp; dt is only used when RetainDate is on.
                    If My.Settings.RetainDate Then
                        dt = My.Computer.FileSystem.GetFileInfo(Me.SourcePath).LastWriteTime
                    End If

                    ' Saves in at least AC1021 format: an AC1015 file is saved as AC1021, while an
                    ' AC1027 file stays AC1027 because AC1021 is not greater.
                    Dim savemode As DwgVersion = DwgVersion.AC1021
                    If savemode > Working.OriginalFileVersion Then
                        Working.SaveAs(Me.SourcePath, True, savemode, Working.SecurityParameters)
                    Else
                        Working.SaveAs(Me.SourcePath, True, Working.OriginalFileVersion, Working.SecurityParameters)
                    End If

                    ResultMessage = Global.Strings.StringTable.GetString48()

                    If My.Settings.RetainDate Then
                        File.SetLastWriteTime(SourcePath, dt)

                    End If
                Catch ex As System.Exception
                    ' A failed save replaces ResultMessage with the exception text, and the
                    ' database is still disposed below.
                    ResultMessage = ex.Message
                End Try


                Try
                    Working.Dispose()
                Catch ex As System.Exception

                End Try

            Else
                ResultMessage = Global.Strings.StringTable.GetString47()

                Try
                    Working.Dispose()
                Catch ex As System.Exception

                End Try
            End If

        End If

    End Sub
    Private Sub ResetThumbnail()
    End Sub


    ''' <summary>
    ''' Set once in the constructor; UpdateReferences reopens the drawing from this path.
    ''' </summary>
    Public ReadOnly SourcePath As String

    ''' <summary>
    ''' Open only while the constructor or UpdateReferences runs; both set it to Nothing or dispose
    ''' it before they return.
    ''' </summary>
    Private Working As Database

    Public ReadOnly Property HasPendingChanges As Boolean
        Get
            Return mHasPendingChanges
        End Get
    End Property


End Class
