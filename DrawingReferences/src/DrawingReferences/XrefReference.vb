' Holds one drawing reference's original and target path and name, plus the mode flags that say
' what should happen to it. The constructor works out ResolvedPath from the original path.
' NeedsFixing compares the requested state with the original. Each TryUpdate method applies that
' state to one AutoCAD object type: data link, xref block table record, raster image definition,
' underlay definition or data extraction file reference. Callers set the flags, ResolvedPath and
' TargetName before calling a TryUpdate method; the method then reports through StatusMessage and
' its Boolean result.
Imports App.Strings
Imports FENROTOR.FixRefs.Core.FilePathTool
Imports Autodesk.AutoCAD.DatabaseServices
Imports JTBW_AutoCAD

Namespace DrawingReferences

Friend Class XrefReference
    Public OriginalPath As String
    Public ResolvedPath As String
    Public TargetName As String
    ''' <summary>
    ''' Refreshed from the object's handle after a rename in TryUpdateRasterImage and
    ''' TryUpdateUnderlay.
    ''' </summary>
    Public HandleText As String
    ''' <summary>
    ''' Supplies FilePath, the drawing whose folder is the base for resolving relative paths.
    ''' </summary>
    Public ReadOnly Owner As ReferenceRepairer
    Public StatusMessage As String
    Public IsSelected As Boolean
    Public PathFormat As FENROTOR.FixRefs.Core.FilePathTool.RelativePathFormat
    Public OriginalName As String
    Public IsNameLocked As Boolean
    ''' <summary>
    ''' When set, the constructor keeps the path exactly as given, and TryUpdateDataLink leaves the
    ''' connection string alone.
    ''' </summary>
    Public UsesOriginalPath As Boolean

    ReadOnly Property IsUnused As Boolean
    Property IsAttached As Boolean
    Property IsUnloaded As Boolean
    ReadOnly Property Action As ReferenceAction
    ''' <summary>
    ''' Takes precedence over every mode: NeedsFixing returns True at once, and each TryUpdate
    ''' method that checks it erases or detaches instead of updating.
    ''' </summary>
    Property IsRemoval As Boolean
    Property IsUnloadMode As Boolean
    Property IsReloadMode As Boolean
    Property IsBindMode As Boolean
    Property IsBindInsertMode As Boolean
    Property IsAttachMode As Boolean

    Friend ActiveTransaction As Transaction

    Public Enum ReferenceAction
        None
        Keep
        Attach
        Detach
        Reload
        Unload
        Bind
        Ignore
        Overlay
    End Enum

    ''' <summary>
    ''' Maps Action to a display string from the string table; None falls to Case Else and yields
    ''' the GetString21 text.
    ''' </summary>
    Public Function DescribeAction() As String
        Select Case Action
            Case ReferenceAction.Keep
                Return StringTable.GetString13()
            Case ReferenceAction.Attach
                Return StringTable.GetString14()
            Case ReferenceAction.Reload
                Return StringTable.GetString15()
            Case ReferenceAction.Unload
                Return StringTable.GetString16()
            Case ReferenceAction.Detach
                Return StringTable.GetString17()
            Case ReferenceAction.Bind
                Return StringTable.GetString18()
            Case ReferenceAction.Overlay
                Return StringTable.GetString19()
            Case ReferenceAction.Ignore
                Return StringTable.GetString20()
            Case Else
                Return StringTable.GetString21()
        End Select
    End Function
    ''' <summary>
    ''' Keep, Detach, Ignore and None give Nothing; Attach and Overlay share one string; Reload,
    ''' Unload and Bind reuse the strings DescribeAction gives them.
    ''' </summary>
    Public Function FileExtension() As String
        Select Case Action
            Case ReferenceAction.Keep : Return Nothing
            Case ReferenceAction.Attach : Return StringTable.GetString22()
            Case ReferenceAction.Reload : Return StringTable.GetString15()
            Case ReferenceAction.Unload : Return StringTable.GetString16()
            Case ReferenceAction.Detach : Return Nothing
            Case ReferenceAction.Bind : Return StringTable.GetString18()
            Case ReferenceAction.Overlay : Return StringTable.GetString22()
            Case ReferenceAction.Ignore : Return Nothing
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Folder of the owning drawing; the constructor stores it in a String and uses it as the base
    ''' for absolute and relative conversion.
    ''' </summary>
    ReadOnly Property SourceDirectory As Object
        Get
            Return System.IO.Path.GetDirectoryName(Owner.FilePath)
        End Get
    End Property

    ''' <summary>
    ''' ResolvedPath is built from the path up to the StringTable.GetString23 text. That part is
    ''' made absolute against the drawing's folder. If it was relative, it is turned back into a
    ''' relative path in PathFormat. The remainder is appended unchanged. With RawPath the original
    ''' path is kept as is.
    ''' </summary>
    Public Sub New(ByVal Path As String, ByVal Name As String, ByVal NameLocked As Boolean, ByVal Unused As Boolean, ByVal ReferenceID As String, ByVal Reference_Type As ReferenceAction, ByVal Repairer As ReferenceRepairer, Optional ByVal RelativePathFormat As FENROTOR.FixRefs.Core.FilePathTool.RelativePathFormat = FENROTOR.FixRefs.Core.FilePathTool.RelativePathFormat.Dot, Optional ByVal RawPath As Boolean = False, Optional ByVal Attached As Boolean = False, Optional ByVal Unloaded As Boolean = False)
        Me.PathFormat = RelativePathFormat
        Me.Owner = Repairer
        Me.HandleText = ReferenceID
        OriginalPath = Path
        OriginalName = Name
        IsNameLocked = NameLocked
        IsUnused = Unused
        TargetName = Name
        UsesOriginalPath = RawPath
        IsAttached = Attached
        ' IsAttachMode starts equal to IsAttached, so NeedsFixing sees an overlay change only
        ' after one of them is altered.
        IsAttachMode = IsAttached
        IsUnloaded = Unloaded
        Action = Reference_Type
        ' With RawPath, ResolvedPath equals OriginalPath, so NeedsFixing sees no path change
        ' unless ResolvedPath is later reassigned.
        If UsesOriginalPath Then
            ResolvedPath = OriginalPath
            Exit Sub
        End If
        Dim OriginalDir As String = SourceDirectory
        Dim NamedPart As String = OriginalPath
        ' Defaults to the GetString21 text and is always appended at the end, so a path without
        ' the marker comes back as the converted path plus that text.
        Dim OriginalNoName As String = StringTable.GetString21()
        '//  We'll split it into two parts, so that we don't run the risk of
        '//  converting a partial pathname to an absolute path.
        Dim SplitLocation As Integer = NamedPart.IndexOf(StringTable.GetString23())
        ' With marker text M, "sub\a.dwg" + M + "x" splits into "sub\a.dwg" for conversion and M +
        ' "x" kept verbatim; a marker at index 0 leaves NamedPart empty.
        If SplitLocation >= 0 Then
            OriginalNoName = NamedPart.Substring(SplitLocation)
            NamedPart = NamedPart.Substring(0, SplitLocation)
        End If
        ' Checked before FixPath2Abs, because the converted path is absolute and would no longer
        ' show whether the original was relative.
        Dim ParsedNamedPartIsRelative As Boolean = PathIsRelative(NamedPart)

        ResolvedPath = FixPath2Abs(NamedPart, OriginalDir)
        If ParsedNamedPartIsRelative Then ResolvedPath = FixPath2Relative(ResolvedPath, OriginalDir, PathFormat)
        ResolvedPath &= OriginalNoName
    End Sub

    ''' <summary>
    ''' Tests OriginalPath, not ResolvedPath, so it reports how the reference was first stored.
    ''' </summary>
    ReadOnly Property IsRelativePath() As Boolean
        Get
            Return PathIsRelative(OriginalPath)
        End Get
    End Property

    ''' <summary>
    ''' Keep, Overlay, Ignore and None reach only the path and name comparison at the end. Attach
    ''' also returns True for bind, bind insert, a changed attach or overlay state, reload, or
    ''' unloading a loaded reference. The remaining actions check only reload and unload.
    ''' </summary>
    Function NeedsFixing() As Boolean
        If IsRemoval Then Return True
        Select Case Action
            Case ReferenceAction.Keep, ReferenceAction.Overlay, ReferenceAction.Ignore, ReferenceAction.None
            Case ReferenceAction.Attach
                If IsBindMode Then Return True
                If IsBindInsertMode Then Return True
                If IsAttached <> IsAttachMode Then Return True
                If IsReloadMode Then Return True
                If Not IsUnloaded AndAlso IsUnloadMode Then Return True
            Case Else
                If IsReloadMode Then Return True
                If Not IsUnloaded AndAlso IsUnloadMode Then Return True
        End Select
        ' Side effect: a ResolvedPath or TargetName equal to the GetString21 text is replaced by
        ' the original, so the update methods that follow get usable values.
        If ResolvedPath = StringTable.GetString21() Then ResolvedPath = OriginalPath
        If TargetName = StringTable.GetString21() Then TargetName = OriginalName
        ' The path compare ignores case but the name compare does not: "C:\A.dwg" against
        ' "c:\a.DWG" counts as unchanged, while renaming "Base" to "BASE" counts as a change.
        Return OriginalPath.ToUpper <> ResolvedPath.ToUpper() OrElse OriginalName <> TargetName
    End Function
    ''' <summary>
    ''' Returns False when nothing needs changing or when an exception occurs; in the latter case
    ''' StatusMessage holds the exception text.
    ''' </summary>
    Function TryUpdateDataLink(ByVal ReferenceObject As DataLink) As Boolean
        If Not NeedsFixing() Then Return False
        Try
            If IsRemoval Then
                ReferenceObject.Erase()
                StatusMessage = StringTable.GetString24()
            Else
                If Not UsesOriginalPath Then
                    ReferenceObject.ConnectionString = ResolvedPath
                End If
                If TargetName <> StringTable.GetString21() Then
                    ReferenceObject.Name = TargetName
                End If
                StatusMessage = StringTable.GetString25()
            End If
            Return True
        Catch ex As Exception
            StatusMessage = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Kept separate so that a failing assignment is swallowed by the empty Catch in
    ''' TryUpdateBlockReference, which then re-reads the property to report the outcome.
    ''' </summary>
    Private Sub SetIsFromOverlayReference(ByVal ReferenceObject As BlockTableRecord, ByVal value As Boolean)
        ReferenceObject.IsFromOverlayReference = value
    End Sub
    ''' <summary>
    ''' Steps run in a fixed order: removal, overlay toggle, path, forced reload for binding, unload
    ''' or reload, copying state back, rename with layers, and binding last.
    ''' </summary>
    Function TryUpdateBlockReference(ByVal ReferenceObject As BlockTableRecord) As Boolean
        If Not NeedsFixing() Then Return False
        Try
            If IsRemoval Then
                ' Removal erases each block reference from GetBlockReferenceIds, opened even if
                ' erased, skipping those already erased. It then erases the definition, all in one
                ' transaction committed at the end.
                Using trans = Commons1.NewTrans(ReferenceObject.Database)
                    For Each ID As ObjectId In ReferenceObject.GetBlockReferenceIds(True, True)
                        Dim B As BlockReference = trans.GetObject(ID, OpenMode.ForWrite, True)
                        If Not B.IsErased() Then
                            B.Erase()
                        End If
                    Next
                    ReferenceObject.Erase()
                    StatusMessage = StringTable.GetString24()
                    trans.Commit()
                End Using
                Return True
            End If
            ' Reset to the GetString21 text so that each step appends its own note; the Catch
            ' below uses this value to tell whether anything was already done.
            StatusMessage = StringTable.GetString21()
            ' Attach mode means a plain attachment, so the target IsFromOverlayReference value is
            ' the inverse of IsAttachMode.
            If ReferenceObject.IsFromOverlayReference <> (Not IsAttachMode) Then
                Try
                    SetIsFromOverlayReference(ReferenceObject, Not IsAttachMode)
                Catch
                End Try
                If ReferenceObject.IsFromOverlayReference = (Not IsAttachMode) Then
                    StatusMessage &= StringTable.GetString26()
                Else
                    StatusMessage &= StringTable.GetString27()
                End If
            End If
            ' The case-insensitive compare avoids rewriting a path that differs only in case. The
            ' path is set before the reload below, so a reload finds the file at its new path.
            If ReferenceObject.PathName.ToLower <> ResolvedPath.ToLower Then
                ReferenceObject.PathName = ResolvedPath
                StatusMessage &= StringTable.GetString30()
            End If
            Dim D = ReferenceObject.Database
            ' For example, with IsBindMode set on an unloaded or unresolved xref, IsReloadMode is
            ' forced on so that the xref is reloaded before BindXrefs runs.
            If (IsBindMode Or IsBindInsertMode) AndAlso (ReferenceObject.IsUnloaded Or Not ReferenceObject.IsResolved) Then
                IsReloadMode = True
            End If
            ' Unload wins when both unload and reload are set.
            If IsUnloadMode Then
                ReferenceObject.IsUnloaded = True
                StatusMessage &= StringTable.GetString28()
            ElseIf IsReloadMode Then
                ' When binding, the reload goes through ReloadXrefs with errors ignored; otherwise
                ' the unloaded flag is set and then cleared again.
                ReferenceObject.IsUnloaded = True
                If IsBindMode Or IsBindInsertMode Then
                    Try
                        Dim L As ObjectIdCollection = New ObjectIdCollection()
                        L.Add(ReferenceObject.Id)
                        D.ReloadXrefs(L)
                    Catch ex As Exception
                    End Try
                Else
                    ReferenceObject.IsUnloaded = False
                End If
                StatusMessage &= StringTable.GetString29()
            End If
            ' IsAttached and IsUnloaded are copied back from the object, so later checks compare
            ' against its current state.
            IsAttached = Not ReferenceObject.IsFromOverlayReference
            IsUnloaded = ReferenceObject.IsUnloaded
            ' Layers brought in by the xref carry the old name followed by the GetString32 text in
            ' the host drawing. They are renamed to keep that prefix matching the new name. Layer
            ' errors are ignored and the transaction is committed regardless.
            If TargetName <> StringTable.GetString21() AndAlso ReferenceObject.Name <> TargetName Then
                Dim db = ReferenceObject.Database
                Dim oldname = ReferenceObject.Name
                ReferenceObject.Name = TargetName
                StatusMessage &= StringTable.GetString31()
                If Not db Is Nothing Then
                    Dim A As New AcadDrawing(db, Commons1.NewTrans(ReferenceObject.Database))
                    Using A.Transaction
                        Try
                            For Each id As ObjectId In A.Layers(OpenMode.ForRead)
                                Dim layer As LayerTableRecord = A.Transaction.GetObject(id, OpenMode.ForWrite)
                                If layer.Name.Contains(oldname & StringTable.GetString32()) Then layer.Name = layer.Name.Replace(oldname & StringTable.GetString32(), TargetName & StringTable.GetString32())
                            Next
                        Catch ex As Exception
                        End Try
                        A.Transaction.Commit()
                    End Using

                End If
            End If
            ' Binding runs last, after path and name are set. The second BindXrefs argument
            ' selects insert-style binding, used when IsBindInsertMode is set.
            If IsBindMode Or IsBindInsertMode Then
                Dim L As ObjectIdCollection = New ObjectIdCollection()
                L.Add(ReferenceObject.Id)
                D.BindXrefs(L, IsBindInsertMode)
                If IsBindMode Then
                    StatusMessage &= StringTable.GetString33()
                Else
                    StatusMessage &= StringTable.GetString34()
                End If
            End If
            Return True
        Catch ex As Exception
            If StatusMessage = StringTable.GetString21() Then
                StatusMessage &= ex.Message
                Return False
            Else
                StatusMessage &= ex.Message
                Return True
            End If
        End Try
    End Function


    ''' <summary>
    ''' The DictionaryEntry is passed through only to the detach helper when the reference is
    ''' removed.
    ''' </summary>
    Function TryUpdateRasterImage(ByRef ReferenceObject As RasterImageDef, ByVal kvp As DictionaryEntry) As Boolean
        If Not NeedsFixing() Then Return False
        Try
            If IsRemoval Then
                FENROTOR.FixRefs.Core.AllXPaths.Detach(ReferenceObject, kvp)
                StatusMessage = StringTable.GetString24()
            Else
                If IsUnloadMode Then
                    ReferenceObject.Unload(True)
                ElseIf IsReloadMode Then
                    ReferenceObject.Load()
                    ReferenceObject.OpenImage()
                End If
                ' Taken after the unload or reload and before the path change, so it records the
                ' load state that the mode produced.
                IsUnloaded = Not ReferenceObject.IsLoaded
                ' A failed path assignment is recorded in StatusMessage but does not stop the
                ' rename or reload below.
                Try
                    ReferenceObject.SourceFileName = ResolvedPath
                Catch ex As Exception
                    StatusMessage = ex.Message
                End Try
                ' A rename happens only when the new name differs from the original ignoring case,
                ' so a change in case alone is not applied.
                If TargetName <> StringTable.GetString21() AndAlso TargetName.ToUpper <> OriginalName.ToUpper Then
                    FENROTOR.FixRefs.Core.AllXPaths.RenameTo(TargetName, ReferenceObject)
                    HandleText = ReferenceObject.Handle.ToString
                End If
                ' When the image is neither loaded nor meant to stay unloaded, it tries to load
                ' again from the new path; any errors here are ignored.
                If Not (ReferenceObject.IsLoaded OrElse IsUnloaded) Then
                    Try
                        ReferenceObject.Load()
                        ReferenceObject.OpenImage()
                    Catch ex As Exception
                    End Try
                End If
                ' An error message from the path assignment is kept; the success text is used only
                ' while StatusMessage still equals the GetString21 text.
                If StatusMessage = StringTable.GetString21() Then StatusMessage = StringTable.GetString25()
            End If
            Return True
        Catch ex As Exception
            StatusMessage = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Follows the same flow as TryUpdateRasterImage, except for how a reload is done.
    ''' </summary>
    Function TryUpdateUnderlay(ByRef ReferenceObject As UnderlayDefinition, ByVal kvp As DictionaryEntry, ByVal doc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        If Not NeedsFixing() Then Return False
        Try
            If IsRemoval Then
                FENROTOR.FixRefs.Core.AllXPaths.Detach(ReferenceObject, kvp)
                StatusMessage = StringTable.GetString24()
            Else
                If IsUnloadMode Then
                    ReferenceObject.Unload()
                ElseIf IsReloadMode Then
                    ' With a document, a reload is an unload followed by Load(Nothing). Without
                    ' one, and with no real rename pending, the definition is renamed to the
                    ' original name plus the GetString35 text and then back, and HandleText is
                    ' refreshed.
                    If Not doc Is Nothing Then
                        ReferenceObject.Unload()
                        ReferenceObject.Load(Nothing)
                    ElseIf TargetName = StringTable.GetString21() OrElse TargetName.ToUpper = OriginalName.ToUpper Then
                        FENROTOR.FixRefs.Core.AllXPaths.RenameTo(OriginalName & StringTable.GetString35(), ReferenceObject)
                        FENROTOR.FixRefs.Core.AllXPaths.RenameTo(OriginalName, ReferenceObject)
                        HandleText = ReferenceObject.Handle.ToString
                    End If
                End If
                IsUnloaded = Not ReferenceObject.Loaded
                Try
                    ReferenceObject.SourceFileName = ResolvedPath
                Catch ex As Exception
                    StatusMessage = ex.Message
                End Try
                If TargetName <> StringTable.GetString21() AndAlso TargetName.ToUpper <> OriginalName.ToUpper Then
                    FENROTOR.FixRefs.Core.AllXPaths.RenameTo(TargetName, ReferenceObject)
                    HandleText = ReferenceObject.Handle.ToString
                    ' Sets a Shared flag on ReferenceRepairer, so it records that any underlay was
                    ' renamed, not only this one.
                    ReferenceRepairer.UnderlayRenamed = True
                End If
                If StatusMessage = StringTable.GetString21() Then StatusMessage = StringTable.GetString25()
            End If
            Return True
        Catch ex As Exception
            StatusMessage = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Unlike the other update methods, this one skips NeedsFixing and always writes ResolvedPath,
    ''' passing its root as the first argument.
    ''' </summary>
    Function TryUpdateDataReference(ByVal ReferenceObject As Autodesk.AutoCAD.DataExtraction.DxFileReference) As Boolean
        Try
            ReferenceObject.Set(System.IO.Path.GetPathRoot(ResolvedPath), ResolvedPath)
            StatusMessage = StringTable.GetString25()
            Return True
        Catch ex As Exception
            StatusMessage = ex.Message
        End Try
        Return False
    End Function

End Class
End Namespace
