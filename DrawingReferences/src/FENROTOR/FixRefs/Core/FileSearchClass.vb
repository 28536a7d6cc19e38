' Collects the files and folders below a starting folder that match semicolon-separated masks.
' Search resets the result lists, fills in default masks, and calls RecursiveSearch.
' RecursiveSearch adds each folder's matching files, moves the shared progress bar on by one step,
' gathers the matching subfolders and, when recursive, descends into them. It stops early once the
' progress bar's cancel flag is set. Results build up in Files and Directories until the next
' Search.
Imports System.IO
Imports App.Strings
Imports Toolbox

Namespace FENROTOR.FixRefs.Core

Public Class FileSearchClass
    ' This class is used for drive/directory searches.
    Private Const AllFilesMask As String = "*.*"
    Private Const AllMask As String = "*"

    Private mInitialDirectory As DirectoryInfo
    Private mDirectoryMask As Specialized.StringCollection
    Private mFileMask As Specialized.StringCollection
    Private mRecursive As Boolean

    ''' <summary>
    ''' Replaced by new lists on each Search, so a list obtained from an earlier search keeps that
    ''' search's results.
    ''' </summary>
    Private mDirectories As New ArrayList()
    Private mFiles As New ArrayList()


    Public Property InitialDirectory() As DirectoryInfo
        Get
            Return mInitialDirectory
        End Get
        Set(ByVal Value As DirectoryInfo)
            mInitialDirectory = Value
        End Set
    End Property
    Public Property DirectoryMask() As Specialized.StringCollection
        Get
            Return mDirectoryMask
        End Get
        Set(ByVal Value As Specialized.StringCollection)
            mDirectoryMask = Value
        End Set
    End Property
    Public Property FileMask() As Specialized.StringCollection
        Get
            Return mFileMask
        End Get
        Set(ByVal Value As Specialized.StringCollection)
            mFileMask = Value
        End Set
    End Property
    Public Property Recursive() As Boolean
        Get
            Return mRecursive
        End Get
        Set(ByVal Value As Boolean)
            mRecursive = Value
        End Set
    End Property
    ReadOnly Property Directories() As ArrayList
        Get
            Return mDirectories
        End Get
    End Property
    ReadOnly Property Files() As ArrayList
        Get
            Return mFiles
        End Get
    End Property

    '//  Constructors
    Sub New()
    End Sub
    Sub New(ByVal BaseDirectory As String)
        Me.New(New DirectoryInfo(BaseDirectory))
    End Sub
    Sub New(ByVal InitialDirectory As DirectoryInfo)
        mInitialDirectory = InitialDirectory
    End Sub

    ''' <summary>
    ''' Wraps the path in a DirectoryInfo; an invalid path fails here, before any searching starts.
    ''' </summary>
    Public Sub Search(ByVal InitalDirectory As String, Optional ByVal FileMask As String = Nothing, Optional ByVal DirectoryMask As String = Nothing, Optional ByVal Recursive As Boolean = True)
        Search(New DirectoryInfo(InitalDirectory), FileMask, DirectoryMask, Recursive)
    End Sub
    ''' <summary>
    ''' Recursive defaults to True and overwrites the Recursive property on every call.
    ''' </summary>
    Sub Search(Optional ByVal InitalDirectory As DirectoryInfo = Nothing, Optional ByVal FileMask As String = Nothing, Optional ByVal DirectoryMask As String = Nothing, Optional ByVal Recursive As Boolean = True)
        mFiles = New ArrayList()
        mDirectories = New ArrayList()
        mRecursive = Recursive
        ' Passing Nothing keeps the folder from the property or constructor; if neither is set, an
        ' ArgumentException is thrown.
        If Not IsNothing(InitalDirectory) Then mInitialDirectory = InitalDirectory
        If IsNothing(mInitialDirectory) Then Throw New ArgumentException(StringTable.GetString6(), StringTable.GetString7())

        ' A mask that is Nothing, empty or only semicolons becomes the single default mask;
        ' "*.dwg;*.dxf;" becomes the two masks "*.dwg" and "*.dxf".
        If IsNothing(FileMask) OrElse FileMask.Trim(";"c).Length = 0 Then
            mFileMask = New Specialized.StringCollection()
            mFileMask.Add(StringTable.GetString8())
        Else
            mFileMask = ParseMasks(FileMask)
        End If

        If IsNothing(DirectoryMask) OrElse DirectoryMask.Trim(";"c).Length = 0 Then
            mDirectoryMask = New Specialized.StringCollection()
            mDirectoryMask.Add(StringTable.GetString9())
        Else
            mDirectoryMask = ParseMasks(DirectoryMask)
        End If

        '//  Call recursive search
        RecursiveSearch(mInitialDirectory)
    End Sub
    Private Sub RecursiveSearch(ByVal FileDirFolder As DirectoryInfo)
        Dim SearchPattern As String
        Try
            ' Lets pending UI messages run, so a click on the progress bar's cancel button is seen
            ' before this folder is read.
            Application.DoEvents()
            If MessageBoxX.mProgBar.CancelClicked Then
                Exit Sub
            End If

            Try
                ' A file that matches more than one mask is added once per mask. Access errors
                ' skip this folder's files but not its subfolders.
                For Each SearchPattern In mFileMask
                    Files.AddRange(FileDirFolder.GetFiles(SearchPattern))
                Next
            Catch ex As UnauthorizedAccessException
            Catch
            End Try
            MessageBoxX.NextStepForward(1, Nothing)


            Try
                Dim LDirectories As New ArrayList()

                ' LDirectories holds only this level's matches, which are the ones to descend
                ' into; mDirectories collects the matches from every level.
                Try
                    For Each SearchPattern In mDirectoryMask
                        Dim FoundDirectories As DirectoryInfo() = FileDirFolder.GetDirectories(SearchPattern)
                        LDirectories.AddRange(FoundDirectories)
                        mDirectories.AddRange(FoundDirectories)
                    Next
                Catch ex As UnauthorizedAccessException
                Catch
                End Try
                If mRecursive Then

                    For Each SubDirInfo As DirectoryInfo In LDirectories
                        Try
                            ' A folder whose upper-cased full path contains the GetString10 text
                            ' is skipped, along with everything beneath it.
                            If Not SubDirInfo.FullName.ToUpper.Contains(StringTable.GetString10()) Then RecursiveSearch(SubDirInfo)
                        Catch ex As UnauthorizedAccessException
                        Catch
                        End Try
                    Next
                End If
            Catch ex As UnauthorizedAccessException
            End Try
            Application.DoEvents()
            If MessageBoxX.mProgBar.CancelClicked Then
                Exit Sub
            End If
        Catch ex As Exception
            ' Any other error is shown in a message box naming the folder, and the rest of that
            ' folder's search is abandoned.
            MsgBox(StringTable.GetString11() & ex.Message & StringTable.GetString12() & FileDirFolder.FullName)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for null or semicolon-only input; Search calls it only after ruling both
    ''' cases out.
    ''' </summary>
    Private Shared Function ParseMasks(ByVal DirMask As String) As Specialized.StringCollection
        If IsNothing(DirMask) Then Return Nothing
        DirMask = DirMask.Trim(";"c)
        If DirMask.Length = 0 Then Return Nothing
        Dim Masks() As String = DirMask.Split(";"c)
        Dim Result As New Specialized.StringCollection()
        Result.AddRange(Masks)
        Return Result
    End Function
End Class
End Namespace
