Namespace App.Strings
    ''' <summary>The texts of the drawing references dialog and its parts.</summary>
    Friend NotInheritable Class StringTable
        ''' <summary>
        ''' Each function in this class returns a new string literal and keeps no state. Two
        ''' functions that return the same text are therefore separate, and editing one leaves the
        ''' other unchanged.
        ''' </summary>
        Friend Shared Function GetString6() As String
            Return "No folder was given to search."
        End Function
        ''' <summary>
        ''' Returns an identifier with no spaces rather than display text. An ordinary .NET string
        ''' comparison against it matches character for character and is case-sensitive, so any
        ''' change to its spelling changes what it matches.
        ''' </summary>
        Friend Shared Function GetString7() As String
            Return "InitalDirectory"
        End Function
        ''' <summary>
        ''' Under .NET directory search rules, "*.*" matches every file name, including names that
        ''' have no extension.
        ''' </summary>
        Friend Shared Function GetString8() As String
            Return "*.*"
        End Function
        ''' <summary>
        ''' A single asterisk, the wildcard that matches any name, with or without a dot.
        ''' </summary>
        Friend Shared Function GetString9() As String
            Return "*"
        End Function
        ''' <summary>
        ''' The name of the hidden recycle-bin folder that Windows keeps at the root of each drive.
        ''' The literal has no path separator, so it names the folder itself and not a full path.
        ''' </summary>
        Friend Shared Function GetString10() As String
            Return "$RECYCLE.BIN"
        End Function
        ''' <summary>
        ''' Ends with a colon and a space so a reason can follow directly, e.g. "The search failed:
        ''' " &amp; "Access denied" gives "The search failed: Access denied".
        ''' </summary>
        Friend Shared Function GetString11() As String
            Return "The search failed: "
        End Function
        ''' <summary>
        ''' Returns a single line-feed character, Chr(10), and not a carriage-return and line-feed
        ''' pair.
        ''' </summary>
        Friend Shared Function GetString12() As String
            Return vbLf
        End Function
        ''' <summary>
        ''' The short labels from here on name kinds of referenced objects, such as data links,
        ''' xrefs and underlay formats. They carry no trailing punctuation, so they read as
        ''' standalone type names.
        ''' </summary>
        Friend Shared Function GetString13() As String
            Return "Data link"
        End Function
        ''' <summary>
        ''' "Xref" is the usual short name for an external drawing reference.
        ''' </summary>
        Friend Shared Function GetString14() As String
            Return "Xref"
        End Function
        ''' <summary>
        ''' PDF, DGN, DWF and raster images are the attachment formats a drawing can reference
        ''' besides other drawings.
        ''' </summary>
        Friend Shared Function GetString15() As String
            Return "PDF"
        End Function
        Friend Shared Function GetString16() As String
            Return "DGN"
        End Function
        Friend Shared Function GetString17() As String
            Return "Raster image"
        End Function
        Friend Shared Function GetString18() As String
            Return "DWF"
        End Function
        Friend Shared Function GetString19() As String
            Return "Drawing"
        End Function
        Friend Shared Function GetString20() As String
            Return "Folder"
        End Function
        Friend Shared Function GetString21() As String
            Return ""
        End Function
        Friend Shared Function GetString22() As String
            Return "DWG"
        End Function
        ''' <summary>
        ''' A lone exclamation mark, short enough to serve as a marker or suffix rather than as a
        ''' message.
        ''' </summary>
        Friend Shared Function GetString23() As String
            Return "!"
        End Function
        ''' <summary>
        ''' "Detached" and "Updated" are bare past-tense outcomes with no period. The outcome texts
        ''' that follow differ from them, because each of those ends in a period and a space.
        ''' </summary>
        Friend Shared Function GetString24() As String
            Return "Detached"
        End Function
        Friend Shared Function GetString25() As String
            Return "Updated"
        End Function
        ''' <summary>
        ''' Each outcome from here to "Renamed. " ends with ". " so that several can be joined into
        ''' one status line, e.g. "Unloaded. " &amp; "Path changed. " gives "Unloaded. Path changed.
        ''' ".
        ''' </summary>
        Friend Shared Function GetString26() As String
            Return "Overlay flag changed. "
        End Function
        Friend Shared Function GetString27() As String
            Return "Overlay flag not changed. "
        End Function
        Friend Shared Function GetString28() As String
            Return "Unloaded. "
        End Function
        Friend Shared Function GetString29() As String
            Return "Reloaded. "
        End Function
        Friend Shared Function GetString30() As String
            Return "Path changed. "
        End Function
        Friend Shared Function GetString31() As String
            Return "Renamed. "
        End Function
        ''' <summary>
        ''' The vertical bar is the separator the platform places between an xref name and a symbol
        ''' name for symbols that come from an xref, as in "Site|Walls".
        ''' </summary>
        Friend Shared Function GetString32() As String
            Return "|"
        End Function
        ''' <summary>
        ''' "Bound. " and "Bound as insert. " keep the ". " ending of the outcome texts above, so
        ''' they join the same way.
        ''' </summary>
        Friend Shared Function GetString33() As String
            Return "Bound. "
        End Function
        Friend Shared Function GetString34() As String
            Return "Bound as insert. "
        End Function
        ''' <summary>
        ''' Starts with a tilde, which sets it apart from display text. It is returned exactly as
        ''' written, with no surrounding spaces.
        ''' </summary>
        Friend Shared Function GetString35() As String
            Return "~reload"
        End Function
        ''' <summary>
        ''' The labels from "R1.x" through "newer than 2013" name drawing-file releases in order
        ''' from oldest to newest. Several of them cover a span of releases in a single label, such
        ''' as "R13-R14".
        ''' </summary>
        Friend Shared Function GetString36() As String
            Return "R1.x"
        End Function
        Friend Shared Function GetString37() As String
            Return "R2.0"
        End Function
        Friend Shared Function GetString38() As String
            Return "R2.1"
        End Function
        Friend Shared Function GetString39() As String
            Return "R2.5-2.6"
        End Function
        Friend Shared Function GetString40() As String
            Return "R9-R10"
        End Function
        Friend Shared Function GetString41() As String
            Return "R11-R12"
        End Function
        Friend Shared Function GetString42() As String
            Return "R13-R14"
        End Function
        Friend Shared Function GetString43() As String
            Return "2000"
        End Function
        Friend Shared Function GetString44() As String
            Return "2004"
        End Function
        Friend Shared Function GetString45() As String
            Return "2007"
        End Function
        Friend Shared Function GetString46() As String
            Return "2010"
        End Function
        Friend Shared Function GetString47() As String
            Return "2013"
        End Function
        ''' <summary>
        ''' "newer than 2013" covers any release past the last named one. "unknown version" is a
        ''' separate text, so a newer file and a file whose version cannot be read get distinct
        ''' labels.
        ''' </summary>
        Friend Shared Function GetString48() As String
            Return "newer than 2013"
        End Function
        Friend Shared Function GetString49() As String
            Return "unknown version"
        End Function
        ''' <summary>
        ''' A full sentence with its own period, unlike the short outcome texts, so it can stand
        ''' alone as a message.
        ''' </summary>
        Friend Shared Function GetString50() As String
            Return "The drawing is read-only or in use by another process."
        End Function
        ''' <summary>
        ''' Has an asterisk on each side, so as a Like pattern it matches any text that contains
        ''' "ODBC" anywhere, such as "MyODBCLink". Under Option Compare Binary that match is
        ''' case-sensitive.
        ''' </summary>
        Friend Shared Function GetString51() As String
            Return "*ODBC*"
        End Function
        Friend Shared Function GetString52() As String
            Return "(database connection)"
        End Function
        ''' <summary>
        ''' The error prefixes from here to "Image error: " end with ": " so an exception text can
        ''' follow, e.g. "Xref error: " &amp; "File not found" gives "Xref error: File not found".
        ''' </summary>
        Friend Shared Function GetString53() As String
            Return "Reference error: "
        End Function
        Friend Shared Function GetString54() As String
            Return "Underlay error: "
        End Function
        Friend Shared Function GetString55() As String
            Return "Data link error: "
        End Function
        Friend Shared Function GetString56() As String
            Return "Xref error: "
        End Function
        Friend Shared Function GetString57() As String
            Return "Image error: "
        End Function
        ''' <summary>
        ''' The texts from here to "Saved." are whole sentences, each ending with its own period.
        ''' </summary>
        Friend Shared Function GetString58() As String
            Return "The data links could not be updated."
        End Function
        Friend Shared Function GetString59() As String
            Return "References reloaded in the open drawing."
        End Function
        Friend Shared Function GetString60() As String
            Return "No changes."
        End Function
        Friend Shared Function GetString61() As String
            Return "Saved."
        End Function
        ''' <summary>
        ''' From here on, many functions come in pairs: first an identifier with no spaces, in the
        ''' form of a control name, then a caption. For example, "CancelButton" is followed by
        ''' "Cancel".
        ''' </summary>
        Friend Shared Function GetString62() As String
            Return "CancelButton"
        End Function
        Friend Shared Function GetString63() As String
            Return "Cancel"
        End Function
        Friend Shared Function GetString64() As String
            Return "PathGroup"
        End Function
        Friend Shared Function GetString65() As String
            Return "Path from"
        End Function
        Friend Shared Function GetString66() As String
            Return "FixedPathRadio"
        End Function
        Friend Shared Function GetString67() As String
            Return "Fixed"
        End Function
        Friend Shared Function GetString68() As String
            Return "SavedPathRadio"
        End Function
        Friend Shared Function GetString69() As String
            Return "Existing"
        End Function
        Friend Shared Function GetString70() As String
            Return "FileNameGroup"
        End Function
        Friend Shared Function GetString71() As String
            Return "File name"
        End Function
        ''' <summary>
        ''' "FixedFileNameRadio" is followed directly by another identifier rather than by a
        ''' caption. "RenameRadio" is then followed by "New name".
        ''' </summary>
        Friend Shared Function GetString72() As String
            Return "FixedFileNameRadio"
        End Function
        Friend Shared Function GetString73() As String
            Return "RenameRadio"
        End Function
        Friend Shared Function GetString74() As String
            Return "New name"
        End Function
        Friend Shared Function GetString75() As String
            Return "CopyFileNameButton"
        End Function
        Friend Shared Function GetString76() As String
            Return "Repath or rename"
        End Function
        ''' <summary>
        ''' "FindTextBox" and "ReplaceTextBox" come one after the other. After them, each label
        ''' identifier is followed by a caption ending in a colon.
        ''' </summary>
        Friend Shared Function GetString77() As String
            Return "FindTextBox"
        End Function
        Friend Shared Function GetString78() As String
            Return "ReplaceTextBox"
        End Function
        Friend Shared Function GetString79() As String
            Return "FindLabel"
        End Function
        Friend Shared Function GetString80() As String
            Return "Find:"
        End Function
        Friend Shared Function GetString81() As String
            Return "ReplaceLabel"
        End Function
        Friend Shared Function GetString82() As String
            Return "Replace with:"
        End Function
        Friend Shared Function GetString83() As String
            Return "FindAndReplaceButton"
        End Function
        Friend Shared Function GetString84() As String
            Return "Replace"
        End Function
        Friend Shared Function GetString85() As String
            Return "DetachButton"
        End Function
        Friend Shared Function GetString86() As String
            Return "Detach"
        End Function
        Friend Shared Function GetString87() As String
            Return "ChangeToOverlayButton"
        End Function
        Friend Shared Function GetString88() As String
            Return "Overlay"
        End Function
        Friend Shared Function GetString89() As String
            Return "ChangeToAttachedButton"
        End Function
        Friend Shared Function GetString90() As String
            Return "Attach"
        End Function
        Friend Shared Function GetString91() As String
            Return "UnloadButton"
        End Function
        Friend Shared Function GetString92() As String
            Return "Unload"
        End Function
        Friend Shared Function GetString93() As String
            Return "ReloadButton"
        End Function
        Friend Shared Function GetString94() As String
            Return "Reload"
        End Function
        ''' <summary>
        ''' The identifier "BindGroup" is paired with the caption "Actions", so an identifier and
        ''' its caption need not share a word.
        ''' </summary>
        Friend Shared Function GetString95() As String
            Return "BindGroup"
        End Function
        Friend Shared Function GetString96() As String
            Return "Actions"
        End Function
        Friend Shared Function GetString97() As String
            Return "BricsCadDescLabel"
        End Function
        ''' <summary>
        ''' A full sentence ending with a period, longer than the captions around it.
        ''' </summary>
        Friend Shared Function GetString98() As String
            Return "Binding makes the reference a part of the drawing."
        End Function
        Friend Shared Function GetString99() As String
            Return "ClearButton"
        End Function
        Friend Shared Function GetString100() As String
            Return "Clear actions"
        End Function
        Friend Shared Function GetString101() As String
            Return "BindInsertButton"
        End Function
        Friend Shared Function GetString102() As String
            Return "Bind as insert"
        End Function
        Friend Shared Function GetString103() As String
            Return "BindButton"
        End Function
        Friend Shared Function GetString104() As String
            Return "Bind"
        End Function
        Friend Shared Function GetString105() As String
            Return "FindReplaceGroup"
        End Function
        Friend Shared Function GetString106() As String
            Return "Find and replace in the fixed path"
        End Function
        ''' <summary>
        ''' An identifier in a form-name style rather than a control-name style, paired with the
        ''' caption "Edit".
        ''' </summary>
        Friend Shared Function GetString107() As String
            Return "frmEdit"
        End Function
        Friend Shared Function GetString108() As String
            Return "Edit"
        End Function
        Friend Shared Function GetString109() As String
            Return "OkButton"
        End Function
        Friend Shared Function GetString110() As String
            Return "OK"
        End Function
        ''' <summary>
        ''' A sentence without a final period, unlike the messages above. It follows the "OK"
        ''' caption.
        ''' </summary>
        Friend Shared Function GetString111() As String
            Return "Write the changes into the drawings"
        End Function
        ''' <summary>
        ''' From "MainTabs" to "DwgVerColumn", the identifiers name tabs, grids and columns. Here
        ''' each column caption comes before its column identifier, e.g. "Open status" and then
        ''' "DwgOpenStatusColumn", which is the reverse of the pairs above.
        ''' </summary>
        Friend Shared Function GetString112() As String
            Return "MainTabs"
        End Function
        Friend Shared Function GetString113() As String
            Return "DrawingsTab"
        End Function
        Friend Shared Function GetString114() As String
            Return "Drawings"
        End Function
        Friend Shared Function GetString115() As String
            Return "DrawingsGrid"
        End Function
        Friend Shared Function GetString116() As String
            Return "Drawing"
        End Function
        Friend Shared Function GetString117() As String
            Return "DrawingsColumn"
        End Function
        Friend Shared Function GetString118() As String
            Return "Open status"
        End Function
        Friend Shared Function GetString119() As String
            Return "DwgOpenStatusColumn"
        End Function
        Friend Shared Function GetString120() As String
            Return "Save status"
        End Function
        Friend Shared Function GetString121() As String
            Return "DwgSaveStatusColumn"
        End Function
        Friend Shared Function GetString122() As String
            Return "Version"
        End Function
        Friend Shared Function GetString123() As String
            Return "DwgVerColumn"
        End Function
        ''' <summary>
        ''' The paths tab keeps the caption-first order, e.g. "Type" and then "ObjectTypeColumn".
        ''' "FixedNameColumn" has no caption before it and follows "FixedPathColumn" directly.
        ''' </summary>
        Friend Shared Function GetString124() As String
            Return "FilePathsTab"
        End Function
        Friend Shared Function GetString125() As String
            Return "Paths"
        End Function
        Friend Shared Function GetString126() As String
            Return "FilePathsGrid"
        End Function
        ''' <summary>
        ''' Returns the same text as two other functions in this class. Each is still a separate
        ''' literal, so editing one leaves the others unchanged.
        ''' </summary>
        Friend Shared Function GetString127() As String
            Return "Drawing"
        End Function
        Friend Shared Function GetString128() As String
            Return "ParentDrawingsColumn"
        End Function
        Friend Shared Function GetString129() As String
            Return "Type"
        End Function
        Friend Shared Function GetString130() As String
            Return "ObjectTypeColumn"
        End Function
        Friend Shared Function GetString131() As String
            Return "Name"
        End Function
        Friend Shared Function GetString132() As String
            Return "ObjectNameColumn"
        End Function
        Friend Shared Function GetString133() As String
            Return "Existing path"
        End Function
        Friend Shared Function GetString134() As String
            Return "ExistingPathColumn"
        End Function
        Friend Shared Function GetString135() As String
            Return "Fixed path"
        End Function
        Friend Shared Function GetString136() As String
            Return "FixedPathColumn"
        End Function
        Friend Shared Function GetString137() As String
            Return "FixedNameColumn"
        End Function
        Friend Shared Function GetString138() As String
            Return "Status"
        End Function
        Friend Shared Function GetString139() As String
            Return "StatusColumn"
        End Function
        Friend Shared Function GetString140() As String
            Return "Attachment"
        End Function
        Friend Shared Function GetString141() As String
            Return "AttachColumn"
        End Function
        ''' <summary>
        ''' Each button identifier here comes before its caption and then a longer description
        ''' without a final period, e.g. "ToRelativeButton", "To relative", "Make the selected paths
        ''' relative".
        ''' </summary>
        Friend Shared Function GetString142() As String
            Return "ToRelativeButton"
        End Function
        Friend Shared Function GetString143() As String
            Return "To relative"
        End Function
        Friend Shared Function GetString144() As String
            Return "Make the selected paths relative"
        End Function
        Friend Shared Function GetString145() As String
            Return "ToAbsButton"
        End Function
        Friend Shared Function GetString146() As String
            Return "To absolute"
        End Function
        Friend Shared Function GetString147() As String
            Return "Make the selected paths absolute"
        End Function
        ''' <summary>
        ''' "EditButton" has no caption after it. The next function starts the "OpenDrawingButton"
        ''' pair.
        ''' </summary>
        Friend Shared Function GetString148() As String
            Return "EditButton"
        End Function
        Friend Shared Function GetString149() As String
            Return "OpenDrawingButton"
        End Function
        Friend Shared Function GetString150() As String
            Return "Open drawing"
        End Function
        Friend Shared Function GetString151() As String
            Return "OpenFolderButton"
        End Function
        Friend Shared Function GetString152() As String
            Return "Open folder"
        End Function
        ''' <summary>
        ''' The dialog's own identifier, followed by its title.
        ''' </summary>
        Friend Shared Function GetString153() As String
            Return "DrawingReferenceForm"
        End Function
        Friend Shared Function GetString154() As String
            Return "Drawing references"
        End Function
        ''' <summary>
        ''' "Error: " ends with a colon and a space, the same prefix form as the error texts above.
        ''' </summary>
        Friend Shared Function GetString155() As String
            Return "Error: "
        End Function
        ''' <summary>
        ''' "No references" and "References found" are two alternative results. They have no period,
        ''' in the form of short status values.
        ''' </summary>
        Friend Shared Function GetString156() As String
            Return "No references"
        End Function
        Friend Shared Function GetString157() As String
            Return "References found"
        End Function
        Friend Shared Function GetString158() As String
            Return "No drawing was changed."
        End Function
        ''' <summary>
        ''' "Attach" and "Overlay" repeat texts returned earlier as captions. Here they form a
        ''' separate pair, as do "Unloaded" and "Loaded" below.
        ''' </summary>
        Friend Shared Function GetString159() As String
            Return "Attach"
        End Function
        Friend Shared Function GetString160() As String
            Return "Overlay"
        End Function
        ''' <summary>
        ''' Starts with a space so it can be appended to a name, e.g. "Site" &amp; " (unloaded)"
        ''' gives "Site (unloaded)".
        ''' </summary>
        Friend Shared Function GetString161() As String
            Return " (unloaded)"
        End Function
        Friend Shared Function GetString162() As String
            Return "Unloaded"
        End Function
        Friend Shared Function GetString163() As String
            Return "Loaded"
        End Function
        ''' <summary>
        ''' Both prefixes end with a space so a file name can follow, e.g. "Saving drawing " &amp;
        ''' "A.dwg" gives "Saving drawing A.dwg".
        ''' </summary>
        Friend Shared Function GetString164() As String
            Return "Saving settings file "
        End Function
        Friend Shared Function GetString165() As String
            Return "Saving drawing "
        End Function
        ''' <summary>
        ''' The number 10 is fixed inside the literal rather than built from a value.
        ''' </summary>
        Friend Shared Function GetString166() As String
            Return "Only the first 10 drawings were processed."
        End Function
        Friend Shared Function GetString167() As String
            Return "Failed: "
        End Function
        Friend Shared Function GetString168() As String
            Return "Close"
        End Function
        Friend Shared Function GetString169() As String
            Return "Renamed underlays show their new name once the drawing is reopened."
        End Function
        ''' <summary>
        ''' Full sentences ending with a period, unlike the short state labels that follow.
        ''' </summary>
        Friend Shared Function GetString170() As String
            Return "Paths in data extraction settings files cannot be made relative."
        End Function
        Friend Shared Function GetString171() As String
            Return "Not used"
        End Function
        ''' <summary>
        ''' "No change" and "File not found" each have a twin that starts with ", " so it can be
        ''' appended to text already present, e.g. "Xref" &amp; ", file not found" gives "Xref, file
        ''' not found".
        ''' </summary>
        Friend Shared Function GetString172() As String
            Return "No change"
        End Function
        Friend Shared Function GetString173() As String
            Return ", no change"
        End Function
        Friend Shared Function GetString174() As String
            Return "File not found"
        End Function
        Friend Shared Function GetString175() As String
            Return ", file not found"
        End Function
        ''' <summary>
        ''' The arrow texts mark a pending change. All of them except "-&gt;" and "-&gt; detach"
        ''' start with a space, so appending one to a name gives e.g. "Site -&gt; unload".
        ''' </summary>
        Friend Shared Function GetString176() As String
            Return "->"
        End Function
        Friend Shared Function GetString177() As String
            Return "-> detach"
        End Function
        Friend Shared Function GetString178() As String
            Return " -> attach"
        End Function
        Friend Shared Function GetString179() As String
            Return " -> overlay"
        End Function
        Friend Shared Function GetString180() As String
            Return " -> bind"
        End Function
        Friend Shared Function GetString181() As String
            Return " -> bind as insert"
        End Function
        Friend Shared Function GetString182() As String
            Return " -> reload"
        End Function
        Friend Shared Function GetString183() As String
            Return " -> unload"
        End Function
        ''' <summary>
        ''' Lower-case with its leading dot, the form IO.FileInfo.Extension gives for such a file
        ''' once lowered with ToLower, e.g. "Plan.DXE" gives ".dxe".
        ''' </summary>
        Friend Shared Function GetString184() As String
            Return ".dxe"
        End Function
        ''' <summary>
        ''' Starting "explorer.exe" with an argument of the form /select,"path" opens a Windows
        ''' Explorer window with that file selected. The opening quote is part of "/select,""" and
        ''' the lone quote after it closes the path, giving /select,"C:\Work\A.dwg".
        ''' </summary>
        Friend Shared Function GetString185() As String
            Return "explorer.exe"
        End Function
        Friend Shared Function GetString186() As String
            Return "/select,"""
        End Function
        Friend Shared Function GetString187() As String
            Return """"
        End Function
        ''' <summary>
        ''' Combines with ": " below so a name and a reason can be joined, e.g. "Could not open "
        ''' &amp; "A.dwg" &amp; ": " &amp; "Access denied".
        ''' </summary>
        Friend Shared Function GetString188() As String
            Return "Could not open "
        End Function
        Friend Shared Function GetString189() As String
            Return ": "
        End Function
        ''' <summary>
        ''' The texts from here on are whole sentences, or prefixes ending in ": ", and they join
        ''' the same way as the texts above.
        ''' </summary>
        Friend Shared Function GetString190() As String
            Return "Select at least one row."
        End Function
        Friend Shared Function GetString191() As String
            Return "The row could not be edited: "
        End Function
        Friend Shared Function GetString192() As String
            Return "Choose either the fixed path or the fixed name, not both."
        End Function
        ''' <summary>
        ''' A single period, short enough to end a sentence that was built from pieces.
        ''' </summary>
        Friend Shared Function GetString193() As String
            Return "."
        End Function
    End Class
End Namespace
