Namespace Global.JTBW_AutoCAD
    ''' <summary>Opens drawings and reaches the host's editor and transactions.</summary>
    Public NotInheritable Class Commons1
        ''' <summary>
        ''' The database of the document that the host has open on the file, handed back in doc.
        ''' Otherwise the file is read into a new database with no document, and doc stays Nothing.
        ''' </summary>
        Public Shared Function OpenDwgAsHiddenDatabase(path As String, ByRef doc As Document) As Database
            For Each open As Document In Core.Application.DocumentManager
                If String.Equals(IO.Path.GetFullPath(open.Name), IO.Path.GetFullPath(path), StringComparison.OrdinalIgnoreCase) Then
                    doc = open
                    Return open.Database
                End If
            Next
            Dim db As New Database(False, True)
            db.ReadDwgFile(path, IO.FileShare.ReadWrite, True, "")
            Return db
        End Function

        Public Shared ReadOnly Property ThisEditor As Autodesk.AutoCAD.EditorInput.Editor
            Get
                Return Core.Application.DocumentManager.MdiActiveDocument.Editor
            End Get
        End Property

        Public Shared Function NewTrans(db As Database) As Transaction
            Return db.TransactionManager.StartTransaction()
        End Function
    End Class

    ''' <summary>A drawing read through one transaction.</summary>
    Public Class AcadDrawing
        Public ReadOnly Database As Database
        Public ReadOnly Transaction As Transaction

        Public Sub New(db As Database, tr As Transaction)
            Database = db
            Transaction = tr
        End Sub

        Public Function Layers(mode As OpenMode) As LayerTable
            Return CType(Transaction.GetObject(Database.LayerTableId, mode), LayerTable)
        End Function
    End Class
End Namespace
