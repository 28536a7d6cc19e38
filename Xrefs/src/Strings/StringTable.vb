Namespace Global.Strings
    ''' <summary>The texts of the Xrefs part.</summary>
    Friend NotInheritable Class StringTable
        ''' <summary>
        ''' Each of these functions takes no argument and returns the same literal on every call.
        ''' Being Friend Shared, they are reached through the class name from anywhere in the same
        ''' assembly, and callers tell the texts apart only by the number in the name.
        ''' </summary>
        Friend Shared Function GetString0() As String
            Return "Data link"
        End Function
        ''' <summary>
        ''' GetString0 to GetString5 are short names of reference kinds, one or two words each, with
        ''' no trailing punctuation or space.
        ''' </summary>
        Friend Shared Function GetString1() As String
            Return "Xref"
        End Function
        Friend Shared Function GetString2() As String
            Return "PDF"
        End Function
        Friend Shared Function GetString3() As String
            Return "DGN"
        End Function
        Friend Shared Function GetString4() As String
            Return "Raster image"
        End Function
        Friend Shared Function GetString5() As String
            Return "DWF"
        End Function
        ''' <summary>
        ''' GetString6 and GetString7 are single-word states with a capital letter and no period, in
        ''' the same form as the kind names above.
        ''' </summary>
        Friend Shared Function GetString6() As String
            Return "Missing"
        End Function
        Friend Shared Function GetString7() As String
            Return "Unresolved"
        End Function
        Friend Shared Function GetString8() As String
            Return ""
        End Function
        Friend Shared Function GetString9() As String
            Return "DWG"
        End Function
        Friend Shared Function GetString10() As String
            Return "!"
        End Function
        ''' <summary>
        ''' GetString11 and GetString12 are past-tense status words without a period, unlike most of
        ''' the texts from GetString13 on.
        ''' </summary>
        Friend Shared Function GetString11() As String
            Return "Detached"
        End Function
        Friend Shared Function GetString12() As String
            Return "Updated"
        End Function
        ''' <summary>
        ''' From here to GetString21, except GetString19, each text ends in a period and one space,
        ''' so several placed end to end read as separate sentences: "Unloaded. " followed by "Path
        ''' changed. " gives "Unloaded. Path changed. ".
        ''' </summary>
        Friend Shared Function GetString13() As String
            Return "Overlay flag changed. "
        End Function
        Friend Shared Function GetString14() As String
            Return "Overlay flag not changed. "
        End Function
        Friend Shared Function GetString15() As String
            Return "Unloaded. "
        End Function
        Friend Shared Function GetString16() As String
            Return "Reloaded. "
        End Function
        Friend Shared Function GetString17() As String
            Return "Path changed. "
        End Function
        Friend Shared Function GetString18() As String
            Return "Renamed. "
        End Function
        Friend Shared Function GetString19() As String
            Return "|"
        End Function
        Friend Shared Function GetString20() As String
            Return "Bound. "
        End Function
        Friend Shared Function GetString21() As String
            Return "Bound as insert. "
        End Function
        Friend Shared Function GetString22() As String
            Return "~reload"
        End Function
        ''' <summary>
        ''' GetString23 to GetString34 are version labels in ascending order, some covering a range
        ''' such as "R13-R14". None of them contains a space.
        ''' </summary>
        Friend Shared Function GetString23() As String
            Return "R1.x"
        End Function
        Friend Shared Function GetString24() As String
            Return "R2.0"
        End Function
        Friend Shared Function GetString25() As String
            Return "R2.1"
        End Function
        Friend Shared Function GetString26() As String
            Return "R2.5-2.6"
        End Function
        Friend Shared Function GetString27() As String
            Return "R9-R10"
        End Function
        Friend Shared Function GetString28() As String
            Return "R11-R12"
        End Function
        Friend Shared Function GetString29() As String
            Return "R13-R14"
        End Function
        Friend Shared Function GetString30() As String
            Return "2000"
        End Function
        Friend Shared Function GetString31() As String
            Return "2004"
        End Function
        Friend Shared Function GetString32() As String
            Return "2007"
        End Function
        Friend Shared Function GetString33() As String
            Return "2010"
        End Function
        Friend Shared Function GetString34() As String
            Return "2013"
        End Function
        ''' <summary>
        ''' GetString35 and GetString36 follow the last label and start in lower case, unlike the
        ''' labels before them.
        ''' </summary>
        Friend Shared Function GetString35() As String
            Return "newer than 2013"
        End Function
        Friend Shared Function GetString36() As String
            Return "unknown version"
        End Function
        ''' <summary>
        ''' GetString37 and the texts from GetString45 to GetString48 are full sentences that end in
        ''' a period with no trailing space.
        ''' </summary>
        Friend Shared Function GetString37() As String
            Return "The drawing is read-only or in use by another process."
        End Function
        Friend Shared Function GetString38() As String
            Return "*ODBC*"
        End Function
        ''' <summary>
        ''' The parentheses are part of the returned text itself.
        ''' </summary>
        Friend Shared Function GetString39() As String
            Return "(database connection)"
        End Function
        ''' <summary>
        ''' GetString40 to GetString44 end in a colon and one space, so text placed after one
        ''' continues on the same line: "Xref error: " followed by "Missing" gives "Xref error:
        ''' Missing".
        ''' </summary>
        Friend Shared Function GetString40() As String
            Return "Reference error: "
        End Function
        Friend Shared Function GetString41() As String
            Return "Underlay error: "
        End Function
        Friend Shared Function GetString42() As String
            Return "Data link error: "
        End Function
        Friend Shared Function GetString43() As String
            Return "Xref error: "
        End Function
        Friend Shared Function GetString44() As String
            Return "Image error: "
        End Function
        Friend Shared Function GetString45() As String
            Return "The preview image could not be reset."
        End Function
        Friend Shared Function GetString46() As String
            Return "References reloaded in the open drawing."
        End Function
        Friend Shared Function GetString47() As String
            Return "No changes."
        End Function
        Friend Shared Function GetString48() As String
            Return "Saved."
        End Function
    End Class
End Namespace
