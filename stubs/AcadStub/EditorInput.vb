' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput: the command-line editor. Selections filter
' entities by type and layer, prompts are answered line by line from an input reader that a caller
' sets (Editor.Input), and messages go to Editor.Output. AutoCAD itself can't be had here.
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' Answers prompts from the Input reader and writes to Output, picks model-space entities by
    ''' hex handle, filter or fence, and keeps the current view as a copy.
    ''' </summary>
    Public Enum PromptStatus
        ''' <summary>
        ''' Error has the same value as Cancel, unlike AutoCAD, where Error is -5001, so the two
        ''' cannot be told apart.
        ''' </summary>
        [Error] = -5002
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String
        Public Property SingleOnly As Boolean
    End Class

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(status As PromptStatus, s As String)
            Me.Status = status : StringResult = s
        End Sub
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly _ids As List(Of ObjectId)
        Friend Sub New(ids As List(Of ObjectId))
            _ids = ids
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _ids.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As SelectedObject
            Get
                Return New SelectedObject(_ids(i))
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return _ids.ToArray()
        End Function
    End Class

    ''' <summary>Value is Nothing when nothing was picked.</summary>
    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(ents As IEnumerable(Of Entity))
            Dim ids = ents.Select(Function(e) e.Id).ToList()
            Status = If(ids.Count > 0, PromptStatus.OK, PromptStatus.Error)
            If ids.Count > 0 Then Value = New SelectionSet(ids)
        End Sub
    End Class

    ''' <summary>Group code 0 matches the entity type, 8 the layer (wildcards * and ?); -4 groupings are all AND.</summary>
    Public Class SelectionFilter
        Private ReadOnly _values As TypedValue()
        Public Sub New(values As TypedValue())
            _values = values
        End Sub
        ''' <summary>
        ''' Group codes other than 0 and 8, such as the xdata codes, are not checked at all, unlike
        ''' AutoCAD, which filters by them.
        ''' </summary>
        Friend Function Accepts(e As Entity) As Boolean
            For Each v In _values
                Dim pattern = CStr(v.Value).ToUpperInvariant()
                If v.TypeCode = 0 AndAlso Not e.DxfName Like pattern Then Return False
                If v.TypeCode = 8 AndAlso Not e.Layer.ToUpperInvariant() Like pattern Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class Editor
        Private ReadOnly _db As Database
        Private _view As New ViewTableRecord With {.Height = 1, .Width = 1, .ViewDirection = New Vector3d(0, 0, 1)}
        ''' <summary>Stand-in: where prompt answers are read from, a line each.</summary>
        Public Property Input As TextReader = Console.In
        ''' <summary>Stand-in: where prompts and messages are written.</summary>
        Public Property Output As TextWriter = Console.Out

        Friend Sub New(db As Database)
            _db = db
        End Sub

        Private Function Ask(prompt As String) As String
            Output.Write(prompt)
            Dim s = Input.ReadLine()
            Output.WriteLine(s)
            Return s
        End Function

        Private Function Visible(filter As SelectionFilter) As IEnumerable(Of Entity)
            Return _db.ModelSpaceEntities.Where(Function(e) filter Is Nothing OrElse filter.Accepts(e))
        End Function

        ''' <summary>The answer names entity handles (hex); an empty answer picks nothing.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim s = Ask(vbLf & options.MessageForAdding)
            Dim wanted = If(s, "").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToInt64(h, 16)).ToList()
            Dim picked = Visible(filter).Where(Function(e) wanted.Contains(e.Id.Handle.Value)).ToList()
            If options.SingleOnly Then picked = picked.Take(1).ToList()
            Return New PromptSelectionResult(picked)
        End Function

        Public Function GetString(prompt As String) As PromptResult
            Dim s = Ask(vbLf & prompt)
            Return If(s Is Nothing, New PromptResult(PromptStatus.Cancel, ""), New PromptResult(PromptStatus.OK, s))
        End Function

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return New PromptSelectionResult(Visible(filter).ToList())
        End Function

        ''' <summary>Picks the circles whose curve a leg of the fence crosses.</summary>
        Public Function SelectFence(fence As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            ' Only circles are tested and the view is ignored, unlike AutoCAD, whose fence picks
            ' any crossed entity in the view.
            Dim crossed = Visible(filter).OfType(Of Circle)().Where(
                Function(c) Enumerable.Range(0, fence.Count - 1).Any(
                    Function(i)
                        Dim a = fence(i), b = fence(i + 1), p = New Point3d(c.Center.X, c.Center.Y, 0)
                        a = New Point3d(a.X, a.Y, 0) : b = New Point3d(b.X, b.Y, 0)
                        Dim ab = a.GetVectorTo(b), t = 0.0
                        If ab.Length > 0 Then t = Math.Max(0, Math.Min(1, ab.Dot(a.GetVectorTo(p)) / ab.Dot(ab)))
                        Dim near = p.DistanceTo(New Point3d(a.X + ab.X * t, a.Y + ab.Y * t, 0))
                        Return near <= c.Radius AndAlso Math.Max(p.DistanceTo(a), p.DistanceTo(b)) >= c.Radius
                    End Function)).ToList()
            Return New PromptSelectionResult(crossed)
        End Function

        Public Sub WriteMessage(message As String)
            Output.Write(message)
        End Sub

        Public Sub Regen()
        End Sub

        Public Function GetCurrentView() As ViewTableRecord
            Return CopyOf(_view)
        End Function

        Public Sub SetCurrentView(v As ViewTableRecord)
            _view = CopyOf(v)
        End Sub

        Private Shared Function CopyOf(v As ViewTableRecord) As ViewTableRecord
            Return New ViewTableRecord With {.CenterPoint = v.CenterPoint, .Height = v.Height, .Width = v.Width, .ViewDirection = v.ViewDirection}
        End Function
    End Class

End Namespace
