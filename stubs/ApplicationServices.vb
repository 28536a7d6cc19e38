' Stand-in for the CAD host: its documents and application (Autodesk.AutoCAD.ApplicationServices),
' with only the members that the plug-in calls. The host starts with one new empty document.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Private ReadOnly mName As String
        Private ReadOnly mDatabase As Database
        Private ReadOnly mReadOnly As Boolean
        Private ReadOnly mEditor As New Editor()

        Friend Sub New(name As String, db As Database, isReadOnly As Boolean)
            mName = name
            mDatabase = db
            mReadOnly = isReadOnly
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return mDatabase
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean
            Get
                Return mReadOnly
            End Get
        End Property

        Public ReadOnly Property Editor As Editor
            Get
                Return mEditor
            End Get
        End Property

        ''' <summary>
        ''' Returns a lock whose Dispose does nothing, so nothing is locked in this stub, unlike
        ''' AutoCAD, where LockDocument keeps other callers out of the document until the lock is
        ''' disposed.
        ''' </summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DocumentCollection
        Implements IEnumerable(Of Document)

        Friend ReadOnly Documents As New List(Of Document)
        Private mActive As Document

        Friend Sub New()
            Add(New Document("Drawing1.dwg", New Database(True, True), False))
        End Sub

        Friend Sub Add(doc As Document)
            Documents.Add(doc)
            MdiActiveDocument = doc
        End Sub

        ''' <summary>The active document; its drawing becomes the working database.</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return mActive
            End Get
            Set(value As Document)
                mActive = value
                HostApplicationServices.WorkingDatabase = value.Database
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return Documents.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Module DocumentCollectionExtension
        ''' <summary>Reads a drawing file into a new document.</summary>
        <Global.System.Runtime.CompilerServices.Extension>
        Public Function Open(documents As DocumentCollection, fileName As String, forReadOnly As Boolean) As Document
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, IO.FileShare.ReadWrite, True, "")
            Dim doc As New Document(db.Filename, db, forReadOnly)
            documents.Add(doc)
            Return doc
        End Function
    End Module

    Public NotInheritable Class Application
        Public Shared Sub ShowModelessDialog(form As Windows.Forms.Form)
            form.Show()
        End Sub

        Public Shared Function ShowModalDialog(form As Windows.Forms.Form) As Windows.Forms.DialogResult
            Return form.ShowDialog()
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
    End Class

End Namespace
