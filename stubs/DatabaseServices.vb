' Stand-in for the CAD host: the drawing database (Autodesk.AutoCAD.DatabaseServices), with only the
' members that the plug-in calls. A drawing is kept in memory as objects with handles, read from and
' saved to the stand-in's own XML drawing format (see DrawingFile.vb and the README).

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    ''' <summary>Drawing format versions, oldest first, so that they compare by age.</summary>
    Public Enum DwgVersion
        AC1001
        AC1002
        AC1003
        AC1004
        AC1005
        AC1006
        AC1007
        AC1008
        AC1009
        AC1010
        AC1011
        AC1012
        AC1013
        AC1014
        AC1015
        AC1800a
        AC1800
        AC2100a
        AC1021
        AC2400a
        AC1024
        AC1027
        AC1032
    End Enum

    Public Enum XrefStatus
        NotAnXref
        Resolved
        Unloaded
        Unreferenced
        FileNotFound
    End Enum

    Public Enum UpdateDirection
        SourceToData
    End Enum

    Public Enum UpdateOption
        None
    End Enum

    Public Structure Handle
        Private ReadOnly mValue As Long

        Friend Sub New(value As Long)
            mValue = value
        End Sub

        Public Overrides Function ToString() As String
            Return mValue.ToString("X")
        End Function
    End Structure

    ''' <summary>Points at one object of a database; the default value is the null id.</summary>
    Public Structure ObjectId
        ''' <summary>
        ''' ToString is not overridden, so an id prints as its structure's type name in this stub,
        ''' not as the number in parentheses that AutoCAD prints.
        ''' </summary>
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId).Target Is Target
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Target Is Nothing, 0, Target.GetHashCode())
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
    End Class

    Public Class SecurityParameters
    End Class

    Public NotInheritable Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
    End Class

    ''' <summary>
    ''' Every object of a database. A change goes through Changing, which lets the top transaction
    ''' keep the object's state so that an aborted transaction can put it back.
    ''' </summary>
    Public MustInherit Class DBObject
        Private mDatabase As Database
        Private mHandle As Handle
        Private mOwnerId As ObjectId
        Private mErased As Boolean
        Private mReactors As New List(Of ObjectId)

        Public ReadOnly Property Database As Database
            Get
                Return mDatabase
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return mHandle
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(If(mDatabase Is Nothing, Nothing, Me))
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public Property OwnerId As ObjectId
            Get
                Return mOwnerId
            End Get
            Friend Set(value As ObjectId)
                mOwnerId = value
            End Set
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return mErased
            End Get
        End Property

        Public Sub [Erase]()
            Changing()
            mErased = True
        End Sub

        ''' <summary>
        ''' Only records the object's state with the top transaction. There is no open mode here to
        ''' raise, unlike AutoCAD, where UpgradeOpen switches an object opened for read to write.
        ''' </summary>
        Public Sub UpgradeOpen()
            Changing()
        End Sub

        Public Function GetPersistentReactorIds() As ObjectIdCollection
            Dim ids As New ObjectIdCollection()
            For Each reactorId In mReactors
                ids.Add(reactorId)
            Next
            Return ids
        End Function

        Friend Sub AddReactor(id As ObjectId)
            Changing()
            mReactors.Add(id)
        End Sub

        Friend Sub RemoveReactor(id As ObjectId)
            Changing()
            mReactors.Remove(id)
        End Sub

        Friend Sub Join(db As Database, handle As Long)
            mDatabase = db
            mHandle = New Handle(handle)
        End Sub

        Protected Sub Changing()
            If mDatabase IsNot Nothing AndAlso mDatabase.TransactionManager.TopTransaction IsNot Nothing Then
                mDatabase.TransactionManager.TopTransaction.Keep(Me)
            End If
        End Sub

        Private Function Fields() As IEnumerable(Of FieldInfo)
            Dim all As New List(Of FieldInfo)
            Dim t As Type = [GetType]()
            While t IsNot GetType(Object)
                all.AddRange(t.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly))
                t = t.BaseType
            End While
            Return all
        End Function

        Private Shared Function Copy(value As Object) As Object
            If TypeOf value Is Collections.IList Then Return Activator.CreateInstance(value.GetType(), value)
            Return value
        End Function

        Friend Function SaveState() As Object()
            Return Fields().Select(Function(f) Copy(f.GetValue(Me))).ToArray()
        End Function

        Friend Sub RestoreState(state As Object())
            Dim i As Integer = 0
            For Each f In Fields()
                f.SetValue(Me, Copy(state(i)))
                i += 1
            Next
        End Sub

        Friend Sub Discard()
            mErased = True
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
    End Class

    ''' <summary>The entity that a data link fills.</summary>
    Public Class Table
        Inherits Entity
    End Class

    Public Class TransactionManager
        Friend ReadOnly Open As New List(Of Transaction)

        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            Open.Add(tr)
            Return tr
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(Open.Count = 0, Nothing, Open(Open.Count - 1))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Objects changed while a transaction is on top are kept as they were; Dispose without Commit
    ''' puts them back and drops the objects that it added. A nested transaction that commits hands
    ''' what it kept to the one below it.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly mManager As TransactionManager
        Private ReadOnly mKept As New Dictionary(Of DBObject, Object())
        Private ReadOnly mAdded As New List(Of DBObject)
        Private mDisposed As Boolean

        Friend Sub New(manager As TransactionManager)
            mManager = manager
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return mDisposed
            End Get
        End Property

        ''' <summary>
        ''' The mode is ignored and the one in-memory object is returned. A caller that opened an
        ''' object ForRead can therefore still change it here, whereas AutoCAD throws
        ''' eNotOpenForWrite on such a change.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            If mDisposed Then Throw New InvalidOperationException("The transaction has ended.")
            If id.IsNull Then Throw New ArgumentException("The object id is null.")
            If id.Target.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("The object was erased.")
            Return id.Target
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add AndAlso Not mAdded.Contains(obj) Then mAdded.Add(obj)
        End Sub

        Friend Sub Keep(obj As DBObject)
            If Not mKept.ContainsKey(obj) AndAlso Not mAdded.Contains(obj) Then mKept(obj) = obj.SaveState()
        End Sub

        Public Sub Commit()
            If mDisposed Then Throw New InvalidOperationException("The transaction has ended.")
            mManager.Open.Remove(Me)
            Dim below As Transaction = mManager.TopTransaction
            If below IsNot Nothing Then
                For Each kept In mKept
                    If Not below.mKept.ContainsKey(kept.Key) AndAlso Not below.mAdded.Contains(kept.Key) Then below.mKept(kept.Key) = kept.Value
                Next
                below.mAdded.AddRange(mAdded)
            End If
            mDisposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mDisposed Then Return
            For Each kept In mKept
                kept.Key.RestoreState(kept.Value)
            Next
            For Each obj In mAdded
                obj.Discard()
            Next
            mManager.Open.Remove(Me)
            mDisposed = True
        End Sub
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Key As String
        Public ReadOnly Value As ObjectId

        Friend Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(entry As DBDictionaryEntry) As DictionaryEntry
            Return New DictionaryEntry(entry.Key, entry.Value)
        End Operator
    End Structure

    ''' <summary>Named entries, keys compared ignoring case; erased objects are left out.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)

        Private mEntries As New List(Of DBDictionaryEntry)

        Private Function IndexOf(key As String, withErased As Boolean) As Integer
            Return mEntries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase) AndAlso (withErased OrElse Not e.Value.Target.IsErased))
        End Function

        Public Function Contains(key As String) As Boolean
            Return IndexOf(key, False) >= 0
        End Function

        Public Function GetAt(key As String) As ObjectId
            Dim i As Integer = IndexOf(key, False)
            If i < 0 Then Throw New KeyNotFoundException(key)
            Return mEntries(i).Value
        End Function

        Public Function SetAt(key As String, value As DBObject) As ObjectId
            Changing()
            If value.Database Is Nothing Then Database.Add(value)
            value.OwnerId = Id
            Dim entry As New DBDictionaryEntry(key, value.ObjectId)
            Dim i As Integer = IndexOf(key, True)
            If i < 0 Then mEntries.Add(entry) Else mEntries(i) = entry
            Return value.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return mEntries.Where(Function(e) Not e.Value.Target.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits DBObject

        Private mName As String

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                Changing()
                mName = value
            End Set
        End Property
    End Class

    Public Class LayerTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend Records As New List(Of ObjectId)

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Where(Function(id) Not id.Target.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity

        Friend BlockId As ObjectId
    End Class

    ''' <summary>A block; an xref when it has a path. IsResolved is found by the database.</summary>
    Public Class BlockTableRecord
        Inherits DBObject

        Private mName As String
        Private mPathName As String = ""
        Private mOverlay As Boolean
        Private mUnloaded As Boolean
        Friend IsXref As Boolean
        Friend IsNested As Boolean
        Friend Resolved As Boolean
        Friend References As New List(Of ObjectId)

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                Changing()
                mName = value
            End Set
        End Property

        Public Property PathName As String
            Get
                Return mPathName
            End Get
            Set(value As String)
                Changing()
                mPathName = value
            End Set
        End Property

        Public Property IsFromOverlayReference As Boolean
            Get
                Return mOverlay
            End Get
            Set(value As Boolean)
                Changing()
                mOverlay = value
            End Set
        End Property

        Public Property IsUnloaded As Boolean
            Get
                Return mUnloaded
            End Get
            Set(value As Boolean)
                Changing()
                mUnloaded = value
            End Set
        End Property

        Public ReadOnly Property IsResolved As Boolean
            Get
                Return Resolved
            End Get
        End Property

        Friend ReadOnly Property InsertCount As Integer
            Get
                Return References.Where(Function(id) Not id.Target.IsErased).Count()
            End Get
        End Property

        Public ReadOnly Property XrefStatus As XrefStatus
            Get
                If Not IsXref Then Return XrefStatus.NotAnXref
                If InsertCount = 0 Then Return XrefStatus.Unreferenced
                If mUnloaded Then Return XrefStatus.Unloaded
                Return If(Resolved, XrefStatus.Resolved, XrefStatus.FileNotFound)
            End Get
        End Property

        ''' <summary>
        ''' Both arguments are ignored and every recorded reference is returned. In AutoCAD,
        ''' directOnly set to False also brings in references nested inside other blocks.
        ''' </summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim ids As New ObjectIdCollection()
            For Each insertId In References
                ids.Add(insertId)
            Next
            Return ids
        End Function
    End Class

    ''' <summary>Links an image to its definition; it is owned by the image.</summary>
    Public Class RasterImageDefReactor
        Inherits DBObject
    End Class

    Public Class RasterImage
        Inherits Entity

        Private mImageDefId As ObjectId
        Private mReactorId As ObjectId
        Private mLinkedDefId As ObjectId

        Public Property ImageDefId As ObjectId
            Get
                Return mImageDefId
            End Get
            Set(value As ObjectId)
                Changing()
                mImageDefId = value
            End Set
        End Property

        Public Sub AssociateRasterDef(def As RasterImageDef)
            Changing()
            If mReactorId.IsNull Then
                Dim reactor As New RasterImageDefReactor()
                Database.Add(reactor)
                reactor.OwnerId = Id
                mReactorId = reactor.ObjectId
            End If
            If Not mLinkedDefId.IsNull Then mLinkedDefId.Target.RemoveReactor(mReactorId)
            def.AddReactor(mReactorId)
            mLinkedDefId = def.ObjectId
        End Sub
    End Class

    Public Class RasterImageDef
        Inherits DBObject

        Private mSourceFileName As String = ""
        Private mActiveFileName As String = ""
        Private mLoaded As Boolean

        Public Property SourceFileName As String
            Get
                Return mSourceFileName
            End Get
            Set(value As String)
                Changing()
                mSourceFileName = value
            End Set
        End Property

        Public Property ActiveFileName As String
            Get
                Return mActiveFileName
            End Get
            Set(value As String)
                Changing()
                mActiveFileName = value
            End Set
        End Property

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return mLoaded
            End Get
        End Property

        Public Sub Load()
            Dim found As String = Database.FindFile(Me, mSourceFileName)
            Changing()
            mLoaded = True
            mActiveFileName = found
        End Sub

        Public Sub Unload(modifyDatabase As Boolean)
            Changing()
            mLoaded = False
        End Sub

        ''' <summary>The stand-in draws nothing, so a loaded image has nothing more to open.</summary>
        Public Sub OpenImage()
        End Sub

        Friend Sub SetLoaded(loaded As Boolean)
            mLoaded = loaded
        End Sub

        Public Shared Function GetImageDictionary(db As Database) As ObjectId
            Return db.NamedDictionaryId(Database.ImageDictionaryKey, False)
        End Function
    End Class

    Public MustInherit Class UnderlayDefinition
        Inherits DBObject

        Private mSourceFileName As String = ""
        Private mItemName As String = ""
        Private mLoaded As Boolean

        Public Property SourceFileName As String
            Get
                Return mSourceFileName
            End Get
            Set(value As String)
                Changing()
                mSourceFileName = value
            End Set
        End Property

        ''' <summary>The page (PDF), model (DGN) or sheet (DWF) of the file that the underlay shows.</summary>
        Public Property ItemName As String
            Get
                Return mItemName
            End Get
            Set(value As String)
                Changing()
                mItemName = value
            End Set
        End Property

        Public ReadOnly Property Loaded As Boolean
            Get
                Return mLoaded
            End Get
        End Property

        ''' <summary>
        ''' The password is ignored in this stub, while AutoCAD uses it to open a password-protected
        ''' underlay file.
        ''' </summary>
        Public Sub Load(password As String)
            Database.FindFile(Me, mSourceFileName)
            Changing()
            mLoaded = True
        End Sub

        Public Sub Unload()
            Changing()
            mLoaded = False
        End Sub

        Friend Sub SetLoaded(loaded As Boolean)
            mLoaded = loaded
        End Sub

        ''' <summary>The key of the named-objects dictionary that holds the definitions of one kind.</summary>
        Public Shared Function GetDictionaryKey(definitionType As Type) As String
            ' The key is built from the type's name, so PdfDefinition gives "PDFDEFINITIONS" and
            ' DwfDefinition gives "DWFDEFINITIONS". AutoCAD returns keys with an ACAD_ prefix,
            ' such as ACAD_PDFDEFINITIONS.
            Return definitionType.Name.ToUpperInvariant() & "S"
        End Function
    End Class

    Public Class PdfDefinition
        Inherits UnderlayDefinition
    End Class

    Public Class DgnDefinition
        Inherits UnderlayDefinition
    End Class

    Public Class DwfDefinition
        Inherits UnderlayDefinition
    End Class

    ''' <summary>An underlay in the drawing; it is itself a persistent reactor of its definition.</summary>
    Public Class UnderlayReference
        Inherits Entity

        Private mDefinitionId As ObjectId

        Public Property DefinitionId As ObjectId
            Get
                Return mDefinitionId
            End Get
            Set(value As ObjectId)
                Changing()
                If Not mDefinitionId.IsNull Then mDefinitionId.Target.RemoveReactor(Id)
                mDefinitionId = value
                If Not value.IsNull Then value.Target.AddReactor(Id)
            End Set
        End Property
    End Class

    Public Class DataLink
        Inherits DBObject

        Private mName As String = ""
        Private mConnectionString As String = ""
        Private mDataAdapterId As String = ""
        Friend Targets As New List(Of ObjectId)

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                Changing()
                mName = value
            End Set
        End Property

        Public Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(value As String)
                Changing()
                mConnectionString = value
            End Set
        End Property

        Public Property DataAdapterId As String
            Get
                Return mDataAdapterId
            End Get
            Friend Set(value As String)
                mDataAdapterId = value
            End Set
        End Property

        Public Function GetTargets() As ObjectIdCollection
            Dim ids As New ObjectIdCollection()
            For Each targetId In Targets
                ids.Add(targetId)
            Next
            Return ids
        End Function
    End Class

    Public Class DataLinkManager
        ''' <summary>The stand-in's tables keep no cell values, so there is nothing to refresh.</summary>
        Public Sub Update(direction As UpdateDirection, options As UpdateOption)
        End Sub
    End Class

    Public Class GraphNode
        Friend ReadOnly Outgoing As New List(Of GraphNode)

        Public ReadOnly Property NumOut As Integer
            Get
                Return Outgoing.Count
            End Get
        End Property

        Public Function Out(index As Integer) As GraphNode
            Return Outgoing(index)
        End Function

        Public Shared Operator =(a As GraphNode, b As GraphNode) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As GraphNode, b As GraphNode) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class XrefGraphNode
        Inherits GraphNode

        Private ReadOnly mRecordId As ObjectId
        Private ReadOnly mNested As Boolean

        Friend Sub New(recordId As ObjectId, nested As Boolean)
            mRecordId = recordId
            mNested = nested
        End Sub

        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return mRecordId
            End Get
        End Property

        Public ReadOnly Property IsNested As Boolean
            Get
                Return mNested
            End Get
        End Property
    End Class

    ''' <summary>Node 0 is the host drawing; top-level xrefs hang from it, nested ones are listed only.</summary>
    Public Class XrefGraph
        Private ReadOnly mNodes As New List(Of XrefGraphNode)

        Friend Sub New(records As IEnumerable(Of BlockTableRecord))
            mNodes.Add(New XrefGraphNode(Nothing, False))
            For Each btr In records
                Dim node As New XrefGraphNode(btr.ObjectId, btr.IsNested)
                mNodes.Add(node)
                If Not btr.IsNested Then RootNode.Outgoing.Add(node)
            Next
        End Sub

        Public ReadOnly Property RootNode As XrefGraphNode
            Get
                Return mNodes(0)
            End Get
        End Property

        Public ReadOnly Property NumNodes As Integer
            Get
                Return mNodes.Count
            End Get
        End Property

        Public Function GetXrefNode(index As Integer) As XrefGraphNode
            Return mNodes(index)
        End Function
    End Class

End Namespace
