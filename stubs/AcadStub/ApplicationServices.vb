' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices(.Core): the application, its open
' documents, their Lisp symbols and system variables. DocumentCollection.Open and
' Document.SetLispSymbol are stand-in members for the host. AutoCAD itself can't be had here.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>
    ''' Holds the open documents, each with its database, editor and case-insensitive Lisp symbols,
    ''' plus application-wide system variables.
    ''' </summary>
    Public Enum DocumentLockMode
        ProtectedAutoWrite = 20
    End Enum

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Document
        Private ReadOnly _symbols As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Friend Sub New(db As Database)
            Database = db : Editor = New Editor(db)
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property
        ''' <summary>Nothing for nil or an unset symbol.</summary>
        Public Function GetLispSymbol(name As String) As Object
            Dim v As Object = Nothing
            _symbols.TryGetValue(name, v)
            Return v
        End Function
        Public Sub SetLispSymbol(name As String, value As Object)
            _symbols(name) = value
        End Sub
        ''' <summary>
        ''' Returns a lock that does nothing and ignores every argument, unlike AutoCAD, which keeps
        ''' the document locked until the lock is disposed.
        ''' </summary>
        Public Function LockDocument(mode As DocumentLockMode, globalCommandName As String, localCommandName As String, promptIfFails As Boolean) As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

    Public Class DocumentCollection
        Private ReadOnly _docs As New List(Of Document)
        Public ReadOnly Property MdiActiveDocument As Document
        Public Function GetDocument(db As Database) As Document
            Return _docs.FirstOrDefault(Function(d) d.Database Is db)
        End Function
        ''' <summary>Stand-in: reads a drawing and makes it the active document and working database.</summary>
        Public Function Open(fileName As String) As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, IO.FileShare.Read, False, "")
            Dim d As New Document(db)
            _docs.Add(d)
            _MdiActiveDocument = d
            HostApplicationServices.WorkingDatabase = db
            Return d
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Private Shared ReadOnly _vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            _vars(name) = value
        End Sub
    End Class

End Namespace
