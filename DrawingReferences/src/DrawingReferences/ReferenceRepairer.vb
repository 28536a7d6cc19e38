' Collects the external references of a DWG drawing, or of a data extraction settings file, into
' per-kind dictionaries of XrefReference keyed by handle text or path, and later writes back those
' that need fixing. The DWG constructor opens the drawing as a hidden database, or through the
' document already open in the editor. It reads the data links, xrefs, raster image definitions
' and underlay definitions that AllXPaths returns inside one transaction, then releases the
' database. ApplyFixes reopens the same source, reloads the objects, matches each to its entry by
' the same key and lets the entry update it. Finally it reloads the open document or saves the
' file, with the shared AllXPaths.AmbientTransaction set only while each transaction is active.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DataExtraction
Imports Autodesk.AutoCAD.Runtime
Imports JTBW_AutoCAD
Imports FENROTOR.FixRefs.Core
Imports App.Strings

Namespace DrawingReferences
	''' <summary>
	''' Recolecta la información de un archivo DWG
	''' </summary>
	Friend Class ReferenceRepairer
		Friend Shared Property UnderlayRenamed As Boolean

		''' <summary>
		''' Path completo del archivo
		''' </summary>
		Public ReadOnly FilePath As String

		''' <summary>
		''' Mensaje de error
		''' </summary>
		Public ErrorMessage As String

		''' <summary>
		''' Mensaje de estado al guardar el archivo
		''' </summary>
		Public StatusMessage As String

		''' <summary>
		''' Referencias XRef
		''' </summary>
		Public XrefEntries As Dictionary(Of String, XrefReference)

		''' <summary>
		''' Otras referencias
		''' </summary>
		Public OtherEntries As Dictionary(Of String, XrefReference)

		''' <summary>
		''' Referencias RasterImage
		''' </summary>
		Public RasterImageEntries As Dictionary(Of String, XrefReference)

		''' <summary>
		''' Referencias Underlay
		''' </summary>
		Public UnderlayEntries As Dictionary(Of String, XrefReference)

		''' <summary>
		''' Referencias externas de datos
		''' </summary>
		Public DataLinkEntries As Dictionary(Of String, XrefReference)

		''' <summary>
		''' Archivos referidos dentro de archivos de extracción de datos
		''' </summary>
		Public FileEntries As Dictionary(Of String, XrefReference)

		''' <summary>
		''' Live only while the constructor or ApplyFixes runs; both set it to Nothing or dispose it
		''' when they finish, so each call must reopen the file.
		''' </summary>
		Private drawingDatabase As Database
		''' <summary>
		''' These four collections are filled by LoadAllReferences and are read by the constructor
		''' and ApplyFixes to build or match the entry dictionaries.
		''' </summary>
		Private AllDataLinksList As List(Of DataLink)
		Private AllXrefsList As List(Of BlockTableRecord)
		Private AllRasterImageDefinitions As Dictionary(Of DictionaryEntry, RasterImageDef)
		Private AllUnderLayDefinitions As Dictionary(Of DictionaryEntry, UnderlayDefinition)

		''' <summary>
		''' Versión original del archivo DWG
		''' </summary>
		Public ReadOnly Property OriginalVersion As DwgVersion

		''' <summary>
		''' Versión de archivo de destino
		''' </summary>
		Public Property TargetVersion As DwgVersion

		''' <summary>
		''' Cuenta el número total de referencias en el archivo
		''' </summary>
		''' <returns>Número de referencias encontradas en el archivo</returns>
		Public Function CountReferences() As Integer
			' Sums all six dictionaries; for a settings file only FileEntries is filled, so the
			' others add zero.
			Return DataLinkEntries.Count + XrefEntries.Count + RasterImageEntries.Count + UnderlayEntries.Count + FileEntries.Count + OtherEntries.Count
		End Function

		''' <summary>
		''' Comprueba si se puede acceder en modo exclusivo al archivo
		''' </summary>
		''' <param name="path">Path completo del archivo</param>
		''' <returns>true si no se puede acceder al archivo en modo exclusivo</returns>
		''' <remarks>Algunos programas monitorean los accesos al sistema de archivos y pueden proporcionar falsos positivos</remarks>
		Private Shared Function IsFileLocked(path As String) As Boolean
			Dim fs As System.IO.FileStream
			Try
				' FileShare.None makes the open fail whenever any other handle is open on the
				' file.
				fs = IO.File.Open(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
				fs.Close()
				fs.Dispose()
				Return False
			Catch
				' Any exception counts as locked, so a missing path or a denied read also returns
				' True.
				Return True
			End Try
		End Function

		''' <summary>
		''' Regresa el nombre de una versión de archivo DWG
		''' </summary>
		''' <param name="version">Versión de archivo</param>
		''' <returns>Nombre de la versión</returns>
		Public Shared Function GetVersionName(version As DwgVersion) As String
			' Several enum values share one name; for example AC1021 and AC2100a both return
			' GetString45.
			Select Case version
				Case DwgVersion.AC1001, DwgVersion.AC1002
					Return StringTable.GetString36()
				Case DwgVersion.AC1003
					Return StringTable.GetString37()
				Case DwgVersion.AC1004
					Return StringTable.GetString38()
				Case DwgVersion.AC1005, DwgVersion.AC1006
					Return StringTable.GetString39()
				Case DwgVersion.AC1007, DwgVersion.AC1008, DwgVersion.AC1009
					Return StringTable.GetString40()
				Case DwgVersion.AC1010, DwgVersion.AC1011, DwgVersion.AC1012
					Return StringTable.GetString41()
				Case DwgVersion.AC1013, DwgVersion.AC1014
					Return StringTable.GetString42()
				Case DwgVersion.AC1015
					Return StringTable.GetString43()
				Case DwgVersion.AC1800a, DwgVersion.AC1800
					Return StringTable.GetString44()
				Case DwgVersion.AC2100a, DwgVersion.AC1021
					Return StringTable.GetString45()
				Case DwgVersion.AC2400a, DwgVersion.AC1024
					Return StringTable.GetString46()
				Case DwgVersion.AC1027
					Return StringTable.GetString47()
				Case Else
					' Values not listed above are split at AC1027: newer ones get one name and
					' older or unknown ones get another.
					If version > DwgVersion.AC1027 Then
						Return StringTable.GetString48()
					Else
						Return StringTable.GetString49()
					End If
			End Select
		End Function

		''' <summary>
		''' Recolecta las referencias de un archivo DWG
		''' </summary>
		''' <param name="path">Path completo del archivo DWG</param>
		Public Sub New(path As String)
			' The dictionaries are created before any failure can exit, so CountReferences and
			' ApplyFixes can read them even when opening the file fails.
			DataLinkEntries = New Dictionary(Of String, XrefReference)
			XrefEntries = New Dictionary(Of String, XrefReference)
			RasterImageEntries = New Dictionary(Of String, XrefReference)
			UnderlayEntries = New Dictionary(Of String, XrefReference)
			FileEntries = New Dictionary(Of String, XrefReference)
			OtherEntries = New Dictionary(Of String, XrefReference)
			FilePath = path
			Dim originalDocument As Document = Nothing
			' The lock test is taken before opening, because once the drawing is open the file
			' would appear locked.
			Dim isFileReadOnly As Boolean = IsFileLocked(path)
			Dim lck As DocumentLock
			Try
				' When the drawing is already open in the editor, originalDocument comes back set
				' and that document's database is used.
				drawingDatabase = JTBW_AutoCAD.Commons1.OpenDwgAsHiddenDatabase(path, originalDocument)
			Catch ex As Exception
				ErrorMessage = ex.Message
				Exit Sub
			End Try
			' Read-only is judged by the file lock only when no document is open; an open document
			' is judged by its own IsReadOnly flag.
			If (originalDocument Is Nothing AndAlso isFileReadOnly) OrElse (originalDocument IsNot Nothing AndAlso originalDocument.IsReadOnly) Then
				ErrorMessage = StringTable.GetString50()
				' A database that belongs to an open document is not disposed here, since the
				' editor still owns it.
				If originalDocument Is Nothing Then drawingDatabase.Dispose()
				Exit Sub
			End If
			' lck stays Nothing when no document is open; this later decides whether to dispose
			' the lock or the database.
			If originalDocument IsNot Nothing Then lck = originalDocument.LockDocument()
			Using tr As Transaction = drawingDatabase.TransactionManager.StartTransaction()
				' AllXPaths helpers read this ambient transaction, so it must be set before
				' LoadAllReferences and cleared before the Using block disposes the transaction.
				AllXPaths.AmbientTransaction = tr
				Try
					LoadAllReferences()
				Catch ex As Exception
					ErrorMessage = ex.Message
				End Try
				' Read regardless of whether loading failed, so the version is known even for a
				' partly read file.
				OriginalVersion = drawingDatabase.OriginalFileVersion
				Dim unused As Boolean
				Dim aLink As String
				Dim rawPath As Boolean
				Try
					' One Try covers the whole loop, so the first failure skips the remaining data
					' links; the same holds for the raster and underlay loops below, unlike the
					' per-item Try of the xref loop.
					For Each dl As DataLink In AllDataLinksList
						' An object is flagged unused when AllXPaths counts no references to it.
						unused = AllXPaths.ReferenceCount(dl) = 0
						aLink = dl.ConnectionString
						rawPath = False
						' When the adapter id matches the Like pattern, the connection string is
						' replaced and rawPath is set.
						If dl.DataAdapterId Like StringTable.GetString51() Then
							aLink = StringTable.GetString52()
							rawPath = True
						End If
						' Keys are handle text; a repeated handle makes Add throw, which ends this
						' loop through the Catch.
						DataLinkEntries.Add(dl.Handle.ToString, New XrefReference(aLink, dl.Name, False, unused, dl.Handle.ToString, XrefReference.ReferenceAction.Keep, Me, FilePathTool.RelativePathFormat.DotDotSlash, rawPath, False, False))
					Next dl
				Catch ex As Exception
					ErrorMessage &= StringTable.GetString53() & ex.Message
				End Try

				For Each xref As BlockTableRecord In AllXrefsList
					Try
						' The unused flag comes from XrefStatus.Unreferenced rather than from
						' ReferenceCount.
						XrefEntries.Add(xref.Handle.ToString, New XrefReference(xref.PathName, xref.Name, False, xref.XrefStatus = XrefStatus.Unreferenced, xref.Handle.ToString, XrefReference.ReferenceAction.Attach, Me, FilePathTool.RelativePathFormat.DotDotSlash, False, Not xref.IsFromOverlayReference, xref.IsUnloaded))
					Catch ex As Exception
						ErrorMessage &= StringTable.GetString53() & ex.Message
					End Try
				Next xref

				Dim imageDictionaryEntry As DictionaryEntry
				Dim imageDef As RasterImageDef
				Try
					' The DictionaryEntry key supplies the name shown for the image, while the
					' definition supplies path, handle and load state.
					For Each imageDictionaryEntry In AllRasterImageDefinitions.Keys
						imageDef = AllRasterImageDefinitions(imageDictionaryEntry)
						unused = AllXPaths.ReferenceCount(imageDef) = 0
						RasterImageEntries.Add(imageDef.Handle.ToString, New XrefReference(imageDef.SourceFileName, CStr(imageDictionaryEntry.Key), False, unused, imageDef.Handle.ToString, XrefReference.ReferenceAction.Detach, Me, FilePathTool.RelativePathFormat.DotDotSlash, False, False, Not imageDef.IsLoaded))
					Next imageDictionaryEntry
				Catch ex As Exception
					ErrorMessage &= StringTable.GetString53() & ex.Message
				End Try

				Dim underlayDef As UnderlayDefinition
				Dim myType As XrefReference.ReferenceAction
				Dim handleAsString As String
				Try
					For Each imageUnderlayEntry As DictionaryEntry In AllUnderLayDefinitions.Keys
						underlayDef = AllUnderLayDefinitions(imageUnderlayEntry)
						' The action passed to XrefReference is chosen by the exact runtime type,
						' so a subclass of one of these types falls to None.
						If underlayDef.GetType Is GetType(RasterImageDef) Then
							myType = XrefReference.ReferenceAction.Detach
						ElseIf underlayDef.GetType Is GetType(PdfDefinition) Then
							myType = XrefReference.ReferenceAction.Reload
						ElseIf underlayDef.GetType Is GetType(DgnDefinition) Then
							myType = XrefReference.ReferenceAction.Unload
						ElseIf underlayDef.GetType Is GetType(DwfDefinition) Then
							myType = XrefReference.ReferenceAction.Bind
						Else
							myType = XrefReference.ReferenceAction.None
						End If
						handleAsString = underlayDef.Handle.ToString
						unused = AllXPaths.ReferenceCount(underlayDef) = 0
						UnderlayEntries.Add(handleAsString, New XrefReference(underlayDef.SourceFileName, CStr(imageUnderlayEntry.Key), False, unused, handleAsString, myType, Me, FilePathTool.RelativePathFormat.DotDotSlash, False, False, Not underlayDef.Loaded))
					Next imageUnderlayEntry
				Catch ex As Exception
					ErrorMessage &= StringTable.GetString54() & ex.Message
				End Try
				' Cleared inside the Using so no helper keeps a transaction that is about to be
				' disposed.
				AllXPaths.AmbientTransaction = Nothing
			End Using
			' Exactly one of lock and database is released: the lock for an editor document, the
			' hidden database otherwise.
			If lck IsNot Nothing Then
				lck.Dispose()
			Else
				drawingDatabase.Dispose()
			End If
			drawingDatabase = Nothing
		End Sub

		''' <summary>
		''' Todas las referencias del archivo DWG
		''' </summary>
		Private Sub LoadAllReferences()
			' Empty collections are set first so that, if a later AllXPaths call throws, the
			' collections it did not reach stay empty instead of Nothing for the loops that
			' follow.
			AllDataLinksList = New List(Of DataLink)
			AllXrefsList = New List(Of BlockTableRecord)
			AllRasterImageDefinitions = New Dictionary(Of DictionaryEntry, RasterImageDef)
			AllUnderLayDefinitions = New Dictionary(Of DictionaryEntry, UnderlayDefinition)
			' The initial empty collections are replaced by the helpers' results; each call uses
			' the ambient transaction set by the caller.
			AllXrefsList = AllXPaths.AllXrefs(drawingDatabase, False)
			AllRasterImageDefinitions = AllXPaths.AllRasterImageDefs(drawingDatabase)
			AllUnderLayDefinitions = AllXPaths.AllUnderLays(drawingDatabase)
			AllDataLinksList = AllXPaths.AllDataLinks(drawingDatabase)
		End Sub

		''' <summary>
		''' Actualiza las referencias del archivo
		''' </summary>
		''' <remarks>Si no hay cambios, no actualiza el archivo. Si el archivo está abierto en el editor, se recargan las referencias modificadas</remarks>
		Public Sub ApplyFixes()
			' Also covers a constructor that failed before filling anything.
			If CountReferences() = 0 Then Exit Sub
			Dim modded As Boolean = False
			Dim changed As Boolean
			Dim dataLinksChanged As Boolean

			'Para saber si realmente hay que hacer algo
			For Each X As Dictionary(Of String, XrefReference) In New Dictionary(Of String, XrefReference)() {DataLinkEntries, XrefEntries, UnderlayEntries, RasterImageEntries, OtherEntries, FileEntries}
				' The scan stops at the first entry that needs fixing; if none does, the file is
				' not opened at all.
				For Each Q As XrefReference In X.Values
					If Q.NeedsFixing Then
						modded = True
						Exit For
					End If
				Next Q
				If modded Then Exit For
			Next X
			If Not modded Then Exit Sub
			' Settings files have no drawing to open and take their own path.
			If IsSettingsFile Then
				ApplySettingsFileFixes()
				Exit Sub
			End If
			Dim original_document As Document = Nothing
			Try
				drawingDatabase = JTBW_AutoCAD.Commons1.OpenDwgAsHiddenDatabase(FilePath, original_document)
				' Keeps the existing preview thumbnail instead of regenerating it when the file is
				' saved.
				drawingDatabase.RetainOriginalThumbnailBitmap = True
			Catch ex As Exception
				ErrorMessage = ex.Message
				Exit Sub
			End Try
			Dim lck As DocumentLock
			' As in the constructor, lck is set only when the drawing is open in the editor.
			If original_document IsNot Nothing Then lck = original_document.LockDocument()
			Dim tr As Transaction = drawingDatabase.TransactionManager.StartTransaction()
			Dim originalDatabase As Database = HostApplicationServices.WorkingDatabase
			' The database is made the working database so that ResolveXrefs and ReloadXrefs act
			' on it. It is restored when the transaction ends, before the database is disposed.
			HostApplicationServices.WorkingDatabase = drawingDatabase
			' Resolving before the objects are read gives them their current xref state.
			drawingDatabase.ResolveXrefs(True, True)
			Using tr
				' References are reloaded here, inside this transaction, because the objects read
				' by the constructor belong to a database that has been released.
				AllXPaths.AmbientTransaction = tr
				Dim Q As XrefReference
				Try
					LoadAllReferences()
				Catch ex As Exception
					ErrorMessage = ex.Message
				End Try
				Dim XrefsToReload As New ObjectIdCollection ' Xref que se recargan
				Dim DefinitionsToReload As New ObjectIdCollection ' definiciones de imagenes y underlays que se recargan
				'DataLink
				For Each datalink As DataLink In AllDataLinksList
					Try
						' Lookup by handle relies on the handles being the same as when the
						' constructor ran; an unknown handle throws and is reported to the editor,
						' and the loop continues.
						Q = DataLinkEntries(datalink.Handle.ToString)
						Dim dl As DataLink = DirectCast(tr.GetObject(datalink.ObjectId, OpenMode.ForWrite), DataLink)
						If Q.TryUpdateDataLink(dl) Then
							changed = True
							dataLinksChanged = True
						End If
					Catch ex As Exception
						JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(StringTable.GetString55() & ex.Message)
					End Try
				Next datalink

				'Xref
				For Each xref As BlockTableRecord In AllXrefsList
					Try
						' Xref failures are caught per item, so one bad xref does not stop the
						' others.
						Q = XrefEntries(xref.Handle.ToString)
						Dim xrefForWrite As BlockTableRecord = DirectCast(tr.GetObject(xref.ObjectId, OpenMode.ForWrite), BlockTableRecord)
						If Q.TryUpdateBlockReference(xrefForWrite) Then
							changed = True
							' Xrefs bound or bound as inserts are never queued for reload.
							' Unload-mode xrefs are always queued. Others are queued only when
							' they are not being removed and are currently loaded.
							If Not (Q.IsBindMode Or Q.IsBindInsertMode) Then
								If Q.IsUnloadMode Then
									XrefsToReload.Add(xref.ObjectId)
								ElseIf Not Q.IsRemoval AndAlso Not xref.IsUnloaded Then
									XrefsToReload.Add(xref.ObjectId)
								End If
							End If
						End If
					Catch ex As Exception
						JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(StringTable.GetString56() & ex.Message)
					End Try
				Next xref

				'RasterImage
				For Each im As DictionaryEntry In AllRasterImageDefinitions.Keys
					Dim imageDef As RasterImageDef = AllRasterImageDefinitions(im)
					Try
						Q = RasterImageEntries(imageDef.Handle.ToString)
						Dim imageDefForWrite As RasterImageDef = DirectCast(tr.GetObject(imageDef.ObjectId, OpenMode.ForWrite), RasterImageDef)
						' The entry is removed and added back after the update, so its key follows
						' whatever HandleText holds afterwards; if the update throws, the entry is
						' not added back.
						RasterImageEntries.Remove(Q.HandleText)
						If Q.TryUpdateRasterImage(imageDefForWrite, im) Then
							changed = True
							' Only definitions still loaded after the update are queued for
							' reload.
							If imageDefForWrite.IsLoaded Then
								DefinitionsToReload.Add(imageDefForWrite.Id)
							End If
						End If

						RasterImageEntries.Add(Q.HandleText, Q)
					Catch ex As Exception
						JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(StringTable.GetString57() & ex.Message)
					End Try
				Next im

				'Underlay
				Dim strhandle As String
				Try
					For Each ul As DictionaryEntry In AllUnderLayDefinitions.Keys
						Dim underlayDefinition As UnderlayDefinition = AllUnderLayDefinitions(ul)
						strhandle = underlayDefinition.Handle.ToString
						' Same remove-and-re-add keying as for raster images; here one Try covers
						' the whole loop.
						Q = UnderlayEntries(strhandle)
						UnderlayEntries.Remove(Q.HandleText)
						' Opens the definition for write, so that TryUpdateUnderlay can change it.
						tr.GetObject(underlayDefinition.ObjectId, OpenMode.ForWrite)
						' The open document is passed in, so the update can act on the editor when
						' the drawing is open there.
						If Q.TryUpdateUnderlay(underlayDefinition, ul, original_document) Then
							changed = True
							' Underlays being unloaded or removed are not queued for reload; all
							' other changed ones are.
							If Not (Q.IsUnloadMode OrElse Q.IsRemoval) Then
								DefinitionsToReload.Add(underlayDefinition.Id)
							End If
						End If
						UnderlayEntries.Add(Q.HandleText, Q)
					Next ul
				Catch ex As Exception
					ErrorMessage &= StringTable.GetString54() & ex.Message
				End Try
				' Nothing is committed unless at least one entry reported a change.
				If changed Then
					If dataLinksChanged Then
						Try
							UpdateDataLinks()
						Catch ex As Exception
							JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(StringTable.GetString58())
						End Try
					End If
					' Reloading happens only for a drawing open in the editor; a hidden database
					' is saved to disk instead, and reload failures are ignored.
					If lck IsNot Nothing Then
						If Not XrefsToReload.Count = 0 Then
							Try
								drawingDatabase.ReloadXrefs(XrefsToReload)
							Catch ex As Exception

							End Try
						End If
						If Not DefinitionsToReload.Count = 0 Then
							Try
								drawingDatabase.ReloadXrefs(DefinitionsToReload)
							Catch ex As Exception

							End Try
						End If
					End If
					tr.Commit()
				Else
					' Without a commit the transaction is discarded.
					tr.Dispose()
				End If
				AllXPaths.AmbientTransaction = Nothing
			End Using
			' Restored after the transaction is disposed and before the database is released.
			HostApplicationServices.WorkingDatabase = originalDatabase
			' For an open document the file is not saved here; the editor is regenerated so the
			' updated references show.
			If lck IsNot Nothing Then
				lck.Dispose()
				original_document.Editor.Regen()
				If changed Then
					StatusMessage = StringTable.GetString59()
				Else
					StatusMessage = StringTable.GetString60()
				End If
			Else
				If changed Then
					Try
						Dim lastSaveDate As Date
						' The file time is read before saving so it can be put back afterwards.
						If SettingsAccess.Settings.RetainDate Then lastSaveDate = IO.File.GetLastWriteTime(FilePath)
						Dim minVersion As DwgVersion = DwgVersion.AC1021
						' Drawings older than AC1021 are saved as AC1021; newer ones keep their
						' version. For example, an AC1015 file is written as AC1021 and an AC1027
						' file stays AC1027.
						If minVersion > drawingDatabase.OriginalFileVersion Then
							drawingDatabase.SaveAs(FilePath, True, minVersion, drawingDatabase.SecurityParameters)
						Else
							drawingDatabase.SaveAs(FilePath, True, drawingDatabase.OriginalFileVersion, drawingDatabase.SecurityParameters)
						End If
						StatusMessage = StringTable.GetString61()
						If SettingsAccess.Settings.RetainDate Then IO.File.SetLastWriteTime(FilePath, lastSaveDate)
					Catch ex As Exception
						StatusMessage = ex.Message
					End Try
					' The database is disposed even when saving fails; a failure while disposing
					' is ignored.
					Try
						drawingDatabase.Dispose()
					Catch ex As Exception
					End Try
				Else
					StatusMessage = StringTable.GetString60()
					drawingDatabase.Dispose()
				End If
			End If
		End Sub

		'''<summary>Actualiza los vínculos de datos desde su origen</summary>
		Private Sub UpdateDataLinks()
			' Refreshes the drawing's linked data from the sources after the data links have been
			' changed.
			drawingDatabase.DataLinkManager.Update(UpdateDirection.SourceToData, UpdateOption.None)
		End Sub

		''' <summary>
		''' Archivo es un archivo de configuración de extracción de datos
		''' </summary>
		Public ReadOnly Property IsSettingsFile As Boolean

		''' <summary>
		''' Agrega los archivos referidos por un archivo de extracción de datos
		''' </summary>
		''' <param name="path">Path completo del archivo de extracción de datos</param>
		Public Sub New(path As String, saveLastWritingTime As Boolean)
			DataLinkEntries = New Dictionary(Of String, XrefReference)
			XrefEntries = New Dictionary(Of String, XrefReference)
			RasterImageEntries = New Dictionary(Of String, XrefReference)
			UnderlayEntries = New Dictionary(Of String, XrefReference)
			FileEntries = New Dictionary(Of String, XrefReference)
			OtherEntries = New Dictionary(Of String, XrefReference)
			' Set here so ApplyFixes routes this object to ApplySettingsFileFixes.
			IsSettingsFile = True
			FilePath = path
			Dim originalSettings As IDxExtractionSettings
			Dim extList As DxFileList
			Dim dxRef As DxFileReference
			Try
				' Loading failures leave FileEntries empty, so CountReferences returns zero and
				' ApplyFixes does nothing.
				originalSettings = DxExtractionSettings.FromFile(path, False, False)
			Catch ex As Exception
				ErrorMessage = ex.Message
				Exit Sub
			End Try
			extList = originalSettings.DrawingDataExtractor.Settings.DrawingList
			For Each fol As DxFolder In extList.Folders
				dxRef = fol.Folder
				' Folders and files are keyed by their full path text, which
				' ApplySettingsFileFixes uses again for lookup; a path listed twice makes Add
				' throw out of the constructor.
				FileEntries.Add(dxRef.ToString, New XrefReference(dxRef.ToString, System.IO.Path.GetFileName(dxRef.ToString), True, False, StringTable.GetString21(), XrefReference.ReferenceAction.Ignore, Me, FilePathTool.RelativePathFormat.DotDotSlash, False, False, False))
			Next fol
			For Each fil As DxFileReference In extList.Files
				dxRef = fil
				FileEntries.Add(dxRef.ToString, New XrefReference(dxRef.ToString, System.IO.Path.GetFileName(dxRef.ToString), True, False, StringTable.GetString21(), XrefReference.ReferenceAction.Overlay, Me, FilePathTool.RelativePathFormat.DotDotSlash, False, False, False))
			Next fil
		End Sub

		''' <summary>
		''' Reloads the settings from disk and lets each matching entry update its reference, then
		''' saves the file only if some update reported a change.
		''' </summary>
		Private Sub ApplySettingsFileFixes()
			Dim originalSettings As IDxExtractionSettings
			Dim extList As DxFileList
			Dim dxRef As DxFileReference
			Try
				originalSettings = DxExtractionSettings.FromFile(FilePath, False, False)
			Catch ex As Exception
				ErrorMessage = ex.Message
				Return
			End Try
			extList = originalSettings.DrawingDataExtractor.Settings.DrawingList
			Dim modded As Boolean = False
			For Each fol As DxFolder In extList.Folders
				dxRef = fol.Folder
				' The file must list the same paths as when the constructor ran; a path with no
				' entry throws KeyNotFoundException.
				If FileEntries(dxRef.ToString).TryUpdateDataReference(dxRef) Then modded = True
			Next
			For Each fil As DxFileReference In extList.Files
				dxRef = fil
				If FileEntries(dxRef.ToString).TryUpdateDataReference(dxRef) Then modded = True
			Next
			If modded Then
				' The conversion needs the loaded object to be a DxExtractionSettings at run time,
				' or it throws.
				Dim originalSettingsEx As DxExtractionSettings = originalSettings
				Try
					originalSettingsEx.Save(FilePath)
					StatusMessage = StringTable.GetString61()
				Catch ex As Exception
					StatusMessage = ex.Message
				End Try
			Else
				StatusMessage = StringTable.GetString60()
			End If
		End Sub
	End Class
End Namespace
