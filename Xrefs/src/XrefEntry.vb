' Holds one external reference's current and requested state (path, name, attach, load, bind and
' remove flags) and applies those requests to a drawing object. The constructor derives
' ResolvedPath from SourcePath, using the owning collector's drawing folder as the base. Callers
' then edit ResolvedPath, XrefName and the request flags. Each ApplyTo method (data link, xref
' block record, raster image definition, underlay) first calls NeedsUpdate, which may also reset
' blanked fields, and then performs the change and records the outcome in StatusMessage. Option
' Compare Text makes every = and <> between strings in this file case-insensitive, while String
' methods such as IndexOf, Contains and Replace keep their own comparison rules.
Option Compare Text

Imports Teigha.DatabaseServices
Imports JTBW_AutoCAD
Imports Strings

Friend Class XrefEntry

#Region "Fields"

  Public SourcePath As String
  Public ResolvedPath As String
  Public XrefName As String
  Public XrefHandle As String
  ''' <summary>
  ''' Its SourcePath is the base directory (through GetDirectory) for resolving relative reference
  ''' paths, so it must be non-null before the constructor runs unless rawPath is True.
  ''' </summary>
  Public ReadOnly Owner As XrefCollector
  Public StatusMessage As String
  Public IsPathLocked As Boolean
  Public PathFormat As FilePathTool.RelativePathFormat
  Public OriginalName As String
  Public IsNameLocked As Boolean
  Public UseRawPath As Boolean

  ''' <summary>
  ''' Set only by the constructor; nothing in this class changes it afterwards.
  ''' </summary>
  Private m_isUnused As Boolean
  Private m_isAttached As Boolean
  Private m_isUnloaded As Boolean
  Private m_linkKind As XrefState
  Private m_isRemoveRequested As Boolean
  Private m_isUnloadRequested As Boolean
  Private m_isReloadRequested As Boolean
  Private m_isBindRequested As Boolean
  Private m_isBindInsertRequested As Boolean
  Private m_isAttachRequested As Boolean

  Friend CurrentTransaction As Transaction

#End Region

#Region "Properties"

  Public ReadOnly Property IsUnused As Boolean
    Get
      Return m_isUnused
    End Get
  End Property

  Public Property IsAttached As Boolean
    Get
      Return m_isAttached
    End Get
    Set(h As Boolean)
      m_isAttached = h
    End Set
  End Property

  Public Property IsUnloaded As Boolean
    Get
      Return m_isUnloaded
    End Get
    Set(h As Boolean)
      m_isUnloaded = h
    End Set
  End Property

  Public ReadOnly Property LinkKind As XrefState
    Get
      Return m_linkKind
    End Get
  End Property

  Public Property IsRemoveRequested As Boolean
    Get
      Return m_isRemoveRequested
    End Get
    Set(h As Boolean)
      m_isRemoveRequested = h
    End Set
  End Property

  Public Property IsUnloadRequested As Boolean
    Get
      Return m_isUnloadRequested
    End Get
    Set(h As Boolean)
      m_isUnloadRequested = h
    End Set
  End Property

  Public Property IsReloadRequested As Boolean
    Get
      Return m_isReloadRequested
    End Get
    Set(h As Boolean)
      m_isReloadRequested = h
    End Set
  End Property

  Public Property IsBindRequested As Boolean
    Get
      Return m_isBindRequested
    End Get
    Set(h As Boolean)
      m_isBindRequested = h
    End Set
  End Property

  Public Property IsBindInsertRequested As Boolean
    Get
      Return m_isBindInsertRequested
    End Get
    Set(h As Boolean)
      m_isBindInsertRequested = h
    End Set
  End Property

  Public Property IsAttachRequested As Boolean
    Get
      Return m_isAttachRequested
    End Get
    Set(h As Boolean)
      m_isAttachRequested = h
    End Set
  End Property

  ''' <summary>
  ''' Returns the folder of the owning collector's drawing, not of the reference; the constructor
  ''' converts it with CStr.
  ''' </summary>
  Public ReadOnly Property GetDirectory As Object
    Get
      Return System.IO.Path.GetDirectoryName(Owner.SourcePath)
    End Get
  End Property

  Public ReadOnly Property IsSourceRelative As Boolean
    Get
      Return FilePathTool.PathIsRelative(SourcePath)
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Unspecified and any undefined value fall to Case Else and get the StringTable.GetString8()
  ''' text.
  ''' </summary>
  Public Function GetLinkDescription() As String
    Select Case LinkKind
      Case XrefState.Detached
        Return StringTable.GetString0()
      Case XrefState.Attached
        Return StringTable.GetString1()
      Case XrefState.Overlay
        Return StringTable.GetString2()
      Case XrefState.OverlayUnloaded
        Return StringTable.GetString3()
      Case XrefState.AttachedUnloaded
        Return StringTable.GetString4()
      Case XrefState.Reloadable
        Return StringTable.GetString5()
      Case XrefState.Missing
        Return StringTable.GetString6()
      Case XrefState.Unresolved
        Return StringTable.GetString7()
      Case Else
        Return StringTable.GetString8()
    End Select
  End Function

  ''' <summary>
  ''' Attached and Missing share one string. Overlay, OverlayUnloaded and Reloadable return the same
  ''' strings as GetLinkDescription. Detached, AttachedUnloaded, Unresolved and other kinds return
  ''' Nothing.
  ''' </summary>
  Public Function FileExtension() As String
    Select Case LinkKind
      Case XrefState.Detached
        Return Nothing
      Case XrefState.Attached
        Return StringTable.GetString9()
      Case XrefState.Overlay
        Return StringTable.GetString2()
      Case XrefState.OverlayUnloaded
        Return StringTable.GetString3()
      Case XrefState.AttachedUnloaded
        Return Nothing
      Case XrefState.Reloadable
        Return StringTable.GetString5()
      Case XrefState.Missing
        Return StringTable.GetString9()
      Case XrefState.Unresolved
        Return Nothing
      Case Else
        Return Nothing
    End Select
  End Function

#Region "Constructor"

  Public Sub New(sourceFile As String, name As String, nameLocked As Boolean, unused As Boolean, handle As String, state As XrefState, collector As XrefCollector, Optional format As FilePathTool.RelativePathFormat = FilePathTool.RelativePathFormat.Dot, Optional rawPath As Boolean = False, Optional attached As Boolean = False, Optional unloaded As Boolean = False)
    PathFormat = format
    Owner = collector
    XrefHandle = handle
    SourcePath = sourceFile
    OriginalName = name
    IsNameLocked = nameLocked
    m_isUnused = unused
    XrefName = name
    UseRawPath = rawPath
    IsAttached = attached
    ' The attach request starts equal to the current state, so NeedsUpdate sees no pending
    ' attach/overlay change until a caller sets IsAttachRequested.
    IsAttachRequested = IsAttached
    IsUnloaded = unloaded
    m_linkKind = state
    ' A raw path is kept verbatim and skips the normalisation below.
    If UseRawPath Then
      ResolvedPath = SourcePath
      Return
    End If
    Dim directory As String = CStr(GetDirectory)
    Dim refPath As String = SourcePath
    Dim suffix As String = StringTable.GetString8()
    ' Anything from the first StringTable.GetString10() marker on is split off and appended back
    ' unchanged after resolving. For example, if the marker is found at index 8, characters 0–7
    ' are resolved and index 8 onward is reattached.
    Dim index As Integer = refPath.IndexOf(StringTable.GetString10())
    If index >= 0 Then
      suffix = refPath.Substring(index)
      refPath = refPath.Substring(0, index)
    End If
    ' Relativity is tested before conversion. A relative path is made absolute against the drawing
    ' folder and then rewritten as relative in PathFormat, while an absolute path stays absolute.
    ' If that rewriting changes the text, NeedsUpdate reports a change even with no user edit.
    Dim isRelative As Boolean = FilePathTool.PathIsRelative(refPath)
    ResolvedPath = FilePathTool.FixPath2Abs(refPath, directory)
    If isRelative Then
      ResolvedPath = FilePathTool.FixPath2Relative(ResolvedPath, directory, PathFormat)
    End If
    ResolvedPath &= suffix
  End Sub

#End Region

  ''' <summary>
  ''' Returns True when any requested action is pending or the path or name differs from the loaded
  ''' values. Callers rely on its side effect: a ResolvedPath or XrefName equal to
  ''' StringTable.GetString8() is reset to the original value, so clearing a field means "no
  ''' change".
  ''' </summary>
  Public Function NeedsUpdate() As Boolean
    If IsRemoveRequested Then
      Return True
    End If
    ' Unload, reload, bind and attach-type requests only count for kinds that can be loaded.
    ' Detached, Missing, Unresolved and Unspecified entries change only through a path edit, a
    ' rename or removal.
    If LinkKind <> XrefState.Detached AndAlso LinkKind <> XrefState.Missing AndAlso LinkKind <> XrefState.Unresolved AndAlso LinkKind <> XrefState.Unspecified Then
      If LinkKind = XrefState.Attached Then
        If IsBindRequested Then Return True
        If IsBindInsertRequested Then Return True
        If IsAttached <> IsAttachRequested Then Return True
        If IsReloadRequested Then Return True
        ' An unload request on an entry that is already unloaded is not a change.
        If Not IsUnloaded AndAlso IsUnloadRequested Then Return True
      Else
        If IsReloadRequested Then Return True
        If Not IsUnloaded AndAlso IsUnloadRequested Then Return True
      End If
    End If
    If ResolvedPath = StringTable.GetString8() Then
      ResolvedPath = SourcePath
    End If
    If XrefName = StringTable.GetString8() Then
      XrefName = OriginalName
    End If
    ' The path comparison is case-insensitive through ToUpper, and the name comparison through
    ' Option Compare Text. For example, SourcePath "X.dwg" against ResolvedPath "x.DWG" gives no
    ' update.
    If SourcePath.ToUpper() <> ResolvedPath.ToUpper() OrElse OriginalName <> XrefName Then
      Return True
    End If
    Return False
  End Function

  Public Function ApplyToDataLink(link As DataLink) As Boolean
    If Not NeedsUpdate() Then
      Return False
    End If
    Try
      If IsRemoveRequested Then
        ' Removal erases the link and skips any path or name edits.
        link.Erase()
        StatusMessage = StringTable.GetString11()
      Else
        ' With a raw path the connection string is left as it was; only the name can change.
        If Not UseRawPath Then
          link.ConnectionString = ResolvedPath
        End If
        If XrefName <> StringTable.GetString8() Then
          link.Name = XrefName
        End If
        StatusMessage = StringTable.GetString12()
      End If
      Return True
    Catch ex As Exception
      StatusMessage = ex.Message
      Return False
    End Try
  End Function

  Private Sub SetOverlayFlag(record As BlockTableRecord, overlay As Boolean)
  End Sub

  ''' <summary>
  ''' Applies the requested edits to an xref block record in a fixed order: remove, overlay flag,
  ''' path, load state, name, and bind last. The return value is False only when nothing was due
  ''' or the failure happened before any status text was recorded.
  ''' </summary>
  Public Function ApplyToBlockTable(record As BlockTableRecord) As Boolean
    If Not NeedsUpdate() Then
      Return False
    End If
    Try
      If IsRemoveRequested Then
        Using trans As Transaction = Commons1.NewTrans(record.Database)
          ' Erased references are opened too (third GetObject argument True) and skipped, so only
          ' live references are erased before the record itself. The commit is reached only if
          ' every erase succeeds.
          For Each refId As ObjectId In record.GetBlockReferenceIds(True, True)
            Dim blockRef As BlockReference = CType(trans.GetObject(refId, OpenMode.ForWrite, True), BlockReference)
            If Not blockRef.IsErased Then
              blockRef.Erase()
            End If
          Next
          record.Erase()
          StatusMessage = StringTable.GetString11()
          trans.Commit()
        End Using
        Return True
      End If

      ' Status is reset here so the Catch below can tell whether any step had already recorded
      ' text.
      StatusMessage = StringTable.GetString8()
      If record.IsFromOverlayReference <> (Not IsAttachRequested) Then
        Try
          SetOverlayFlag(record, Not IsAttachRequested)
        Catch ex As Exception
        End Try
        ' The result is judged by re-reading the record's overlay flag after the attempt, with any
        ' exception from SetOverlayFlag ignored, so the status reports whether the record now
        ' matches the request.
        If record.IsFromOverlayReference = (Not IsAttachRequested) Then
          StatusMessage &= StringTable.GetString13()
        Else
          StatusMessage &= StringTable.GetString14()
        End If
      End If

      ' The path is set before the reload below, so a reload finds the file at its new path.
      If record.PathName.ToLower() <> ResolvedPath.ToLower() Then
        record.PathName = ResolvedPath
        StatusMessage &= StringTable.GetString17()
      End If

      Dim db As Database = record.Database
      ' Binding needs a loaded, resolved record, so a bind on an unloaded or unresolved record
      ' forces the reload branch below.
      If (IsBindRequested Or IsBindInsertRequested) AndAlso (record.IsUnloaded Or Not record.IsResolved) Then
        IsReloadRequested = True
      End If

      ' An unload request wins over a reload. A reload without a following bind just sets the
      ' record's IsUnloaded back to False. With a bind, ReloadXrefs runs, and any error it raises
      ' is ignored.
      If IsUnloadRequested Then
        record.IsUnloaded = True
        StatusMessage &= StringTable.GetString15()
      ElseIf IsReloadRequested Then
        ' The record is marked unloaded first, so either ReloadXrefs or the reset to False below
        ' starts from an unloaded record.
        record.IsUnloaded = True
        If IsBindRequested Or IsBindInsertRequested Then
          Try
            Dim reloadIds As New ObjectIdCollection()
            reloadIds.Add(record.Id)
            db.ReloadXrefs(reloadIds)
          Catch ex As Exception
          End Try
        Else
          record.IsUnloaded = False
        End If
        StatusMessage &= StringTable.GetString16()
      End If

      ' The entry's own flags are synced from the record after the overlay, path and load changes,
      ' so later NeedsUpdate calls compare against the record's real state.
      IsAttached = Not record.IsFromOverlayReference
      IsUnloaded = record.IsUnloaded

      ' The rename also renames layers whose names contain the old name followed by
      ' StringTable.GetString19(): the xref's layers in the host drawing. Layer errors are
      ' swallowed, but the transaction is still committed, so renames made before the error stay.
      If XrefName <> StringTable.GetString8() AndAlso record.Name <> XrefName Then
        ' The old name is captured before the rename because the layer loop below needs it.
        Dim oldName As String = record.Name
        record.Name = XrefName
        StatusMessage &= StringTable.GetString18()
        If db IsNot Nothing Then
          Dim drawing As New AcadDrawing(db, Commons1.NewTrans(record.Database))
          Using trans As Transaction = drawing.Transaction
            Try
              Dim layers As LayerTable = drawing.Layers(OpenMode.ForRead)
              For Each layerId As ObjectId In layers
                Dim layer As LayerTableRecord = CType(drawing.Transaction.GetObject(layerId, OpenMode.ForWrite), LayerTableRecord)
                ' Contains and Replace are case-sensitive here despite Option Compare Text.
                ' Replace changes every occurrence. For example, with old name "A" and new name
                ' "B", a layer named "A" + separator + "WALLS" becomes "B" + separator + "WALLS",
                ' and a layer named "XA" + separator + "..." also matches.
                If layer.Name.Contains(oldName & StringTable.GetString19()) Then
                  layer.Name = layer.Name.Replace(oldName & StringTable.GetString19(), XrefName & StringTable.GetString19())
                End If
              Next
            Catch ex As Exception
            End Try
            drawing.Transaction.Commit()
          End Using
        End If
      End If

      ' BindXrefs is passed IsBindInsertRequested as its insert flag. It runs after the path and
      ' name changes.
      If IsBindRequested Or IsBindInsertRequested Then
        Dim bindIds As New ObjectIdCollection()
        bindIds.Add(record.Id)
        db.BindXrefs(bindIds, IsBindInsertRequested)
        If IsBindRequested Then
          StatusMessage &= StringTable.GetString20()
        Else
          StatusMessage &= StringTable.GetString21()
        End If
      End If
      Return True
    Catch ex As Exception
      ' If nothing had been recorded yet, the failure means no change was made and False is
      ' returned. Otherwise earlier steps already took effect, so True is returned with the error
      ' appended.
      If StatusMessage = StringTable.GetString8() Then
        StatusMessage &= ex.Message
        Return False
      End If
      StatusMessage &= ex.Message
      Return True
    End Try
  End Function

  Public Function ApplyToRasterImage(ByRef imageDef As RasterImageDef, entry As DictionaryEntry) As Boolean
    If Not NeedsUpdate() Then
      Return False
    End If
    Try
      If IsRemoveRequested Then
        ' Removal goes through AllXPaths.Detach with the dictionary entry that holds this
        ' definition. No path, load or name change is attempted.
        AllXPaths.Detach(imageDef, entry)
        StatusMessage = StringTable.GetString11()
      Else
        If IsUnloadRequested Then
          imageDef.Unload(True)
        ElseIf IsReloadRequested Then
          imageDef.Load()
          imageDef.OpenImage()
        End If
        ' The loaded state is captured after the unload or reload but before the path change.
        IsUnloaded = Not imageDef.IsLoaded
        Try
          ' A failing path assignment is recorded but does not stop the rename or the final
          ' status.
          imageDef.SourceFileName = ResolvedPath
        Catch ex As Exception
          StatusMessage = ex.Message
        End Try
        If XrefName <> StringTable.GetString8() AndAlso XrefName.ToUpper() <> OriginalName.ToUpper() Then
          AllXPaths.RenameTo(XrefName, imageDef)
          ' XrefHandle is re-read from imageDef after the rename so the entry reports the handle
          ' imageDef now has.
          XrefHandle = imageDef.Handle.ToString()
        End If
        ' The load state was captured before the path change and rename. If it was loaded then but
        ' is not loaded now, it is loaded again, and errors from that attempt are ignored.
        If Not imageDef.IsLoaded AndAlso Not IsUnloaded Then
          Try
            imageDef.Load()
            imageDef.OpenImage()
          Catch ex As Exception
          End Try
        End If
        ' Success text is set only when no error message was stored above.
        If StatusMessage = StringTable.GetString8() Then
          StatusMessage = StringTable.GetString12()
        End If
      End If
      Return True
    Catch ex As Exception
      StatusMessage = ex.Message
      Return False
    End Try
  End Function

  Public Function ApplyToUnderlay(ByRef underlay As UnderlayDefinition, entry As DictionaryEntry, doc As Bricscad.ApplicationServices.Document) As Boolean
    If Not NeedsUpdate() Then
      Return False
    End If
    Try
      If IsRemoveRequested Then
        AllXPaths.Detach(underlay, entry)
        StatusMessage = StringTable.GetString11()
      Else
        If IsUnloadRequested Then
          underlay.Unload()
        ElseIf IsReloadRequested Then
          ' With a document, a reload is an unload followed by a load. Without one, and with no
          ' rename pending, the underlay is renamed to OriginalName plus StringTable.GetString22()
          ' and then back to OriginalName, and the handle is refreshed afterwards.
          If doc IsNot Nothing Then
            underlay.Unload()
            underlay.Load(Nothing)
          ElseIf XrefName = StringTable.GetString8() OrElse XrefName.ToUpper() = OriginalName.ToUpper() Then
            AllXPaths.RenameTo(OriginalName & StringTable.GetString22(), underlay)
            AllXPaths.RenameTo(OriginalName, underlay)
            XrefHandle = underlay.Handle.ToString()
          End If
        End If
        ' The loaded state is captured before the source path changes.
        IsUnloaded = Not underlay.Loaded
        Try
          underlay.SourceFileName = ResolvedPath
        Catch ex As Exception
          StatusMessage = ex.Message
        End Try
        ' The reload is repeated after the path assignment, so it picks up the new SourceFileName.
        If IsReloadRequested Then
          If doc IsNot Nothing Then
            underlay.Unload()
            underlay.Load(Nothing)
          ElseIf XrefName = StringTable.GetString8() OrElse XrefName.ToUpper() = OriginalName.ToUpper() Then
            AllXPaths.RenameTo(OriginalName & StringTable.GetString22(), underlay)
            AllXPaths.RenameTo(OriginalName, underlay)
            XrefHandle = underlay.Handle.ToString()
          End If
        End If
        If XrefName <> StringTable.GetString8() AndAlso XrefName.ToUpper() <> OriginalName.ToUpper() Then
          AllXPaths.RenameTo(XrefName, underlay)
          XrefHandle = underlay.Handle.ToString()
          ' Sets the collector's shared flag, so code holding the collector can tell an underlay
          ' was renamed.
          XrefCollector.UnderlayRenamed = True
        End If
        If StatusMessage = StringTable.GetString8() Then
          StatusMessage = StringTable.GetString12()
        End If
      End If
      Return True
    Catch ex As Exception
      StatusMessage = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Unspecified (0) is the default value. NeedsUpdate treats Unspecified, Detached, Unresolved and
  ''' Missing alike: they change only through path, name or removal edits.
  ''' </summary>
  Public Enum XrefState As Integer
    Unspecified = 0
    Detached = 1
    Attached = 2
    AttachedUnloaded = 3
    Overlay = 4
    OverlayUnloaded = 5
    Reloadable = 6
    Unresolved = 7
    Missing = 8
  End Enum

End Class
