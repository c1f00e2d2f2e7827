' Stand-in for BricsCAD's .NET API (Bricscad.EditorInput): a plain in-memory host, not BricsCAD itself.
' There is no user: prompts are answered from picks the host queued (Editor.QueuePick).
Imports System.Text.RegularExpressions
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        None
        OK
        Cancel
        [Error]
    End Enum

    ''' <summary>A selection filter: DXF group codes 0 (type), 2 (block name), 8 (layer) and 410 (layout).</summary>
    Public Class SelectionFilter
        Private ReadOnly mValues As TypedValue()

        Public Sub New(value As TypedValue())
            mValues = If(value, New TypedValue() {})
        End Sub

        Friend ReadOnly Property Values As TypedValue()
            Get
                Return mValues
            End Get
        End Property
    End Class

    Public Class SelectionSet
        Private ReadOnly mIds As ObjectId()

        Friend Sub New(ids As ObjectId())
            mIds = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mIds.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return CType(mIds.Clone(), ObjectId())
        End Function
    End Class

    Public Class PromptSelectionResult
        Private ReadOnly mStatus As PromptStatus
        Private ReadOnly mValue As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            mStatus = status
            mValue = value
        End Sub

        Public ReadOnly Property Status As PromptStatus
            Get
                Return mStatus
            End Get
        End Property

        Public ReadOnly Property Value As SelectionSet
            Get
                Return mValue
            End Get
        End Property
    End Class

    Public Class PromptEntityResult
        Private ReadOnly mStatus As PromptStatus
        Private ReadOnly mObjectId As ObjectId

        Friend Sub New(status As PromptStatus, id As ObjectId)
            mStatus = status
            mObjectId = id
        End Sub

        Public ReadOnly Property Status As PromptStatus
            Get
                Return mStatus
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return mObjectId
            End Get
        End Property
    End Class

    ''' <summary>The command line of one document.</summary>
    Public Class Editor
        Private ReadOnly mDocument As Document
        Private ReadOnly mPicks As New Queue(Of ObjectId)

        Friend Sub New(doc As Document)
            mDocument = doc
        End Sub

        ''' <summary>Host part: the entity the user will pick at the next GetEntity prompt.</summary>
        Public Sub QueuePick(id As ObjectId)
            mPicks.Enqueue(id)
        End Sub

        ''' <summary>Answers with the next queued pick; none queued is a cancel.</summary>
        Public Function GetEntity(message As String) As PromptEntityResult
            If Not String.IsNullOrEmpty(message) Then Console.WriteLine(message)
            If mPicks.Count = 0 Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
            Dim id As ObjectId = mPicks.Dequeue()
            If Not id.IsValid OrElse id.IsErased Then Return New PromptEntityResult(PromptStatus.Error, ObjectId.Null)
            Return New PromptEntityResult(PromptStatus.OK, id)
        End Function

        ''' <summary>Prints to the console; with arguments the message is a composite format string.</summary>
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            If message Is Nothing Then Return
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then
                Console.Write(String.Format(message, parameter))
            Else
                Console.Write(message)
            End If
        End Sub

        Public Sub SwitchToPaperSpace()
            mDocument.InModelSpace = False
        End Sub

        Public Sub SwitchToModelSpace()
            mDocument.InModelSpace = True
        End Sub

        ''' <summary>Nothing is displayed, so there is nothing to regenerate.</summary>
        Public Sub Regen()
        End Sub

        ''' <summary>
        ''' Every entity of model space and the layouts (the layout need not be current) that meets all
        ''' conditions of the filter. Values may hold * and ? wildcards and comma-separated alternatives,
        ''' compared case-insensitively. A layout's viewports come floating ones first, its own paper
        ''' viewport last. An empty result is Error with no set.
        ''' </summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim conditions As TypedValue() = If(filter Is Nothing, New TypedValue() {}, filter.Values)
            For Each tv As TypedValue In conditions
                Select Case CInt(tv.TypeCode)
                    Case 0, 2, 8, 410
                    Case Else
                        Throw New NotSupportedException("Selection filter group code " & CInt(tv.TypeCode) & " is not supported by the stand-in.")
                End Select
            Next

            Dim ids As New List(Of ObjectId)
            For Each space As LayoutSpace In HostDrawing.LayoutSpaces(mDocument.Database)
                Dim paperViewports As New List(Of ObjectId)
                For Each ent As Entity In HostDrawing.Entities(space.Block)
                    If Not Matches(ent, space.Name, conditions) Then Continue For
                    Dim vp As Viewport = TryCast(ent, Viewport)
                    If vp IsNot Nothing AndAlso vp.Number = 1 Then
                        paperViewports.Add(ent.ObjectId)
                    Else
                        ids.Add(ent.ObjectId)
                    End If
                Next
                ids.AddRange(paperViewports)
            Next

            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids.ToArray()))
        End Function

        Private Shared Function Matches(ent As Entity, layoutName As String, conditions As TypedValue()) As Boolean
            For Each tv As TypedValue In conditions
                Dim pattern As String = If(tv.Value Is Nothing, "", tv.Value.ToString())
                Dim actual As String
                Select Case CInt(tv.TypeCode)
                    Case 0
                        actual = HostDrawing.DxfName(ent)
                    Case 2
                        Dim br As BlockReference = TryCast(ent, BlockReference)
                        If br Is Nothing Then Return False
                        actual = br.Name
                    Case 8
                        actual = ent.Layer
                    Case Else
                        actual = layoutName
                End Select
                If Not WildcardMatch(actual, pattern) Then Return False
            Next
            Return True
        End Function

        ''' <summary>* any run, ? one character, comma between alternatives; case-insensitive.</summary>
        Friend Shared Function WildcardMatch(value As String, pattern As String) As Boolean
            If value Is Nothing Then value = ""
            For Each alternative As String In pattern.Split(","c)
                Dim expr As String = "^" & Regex.Escape(alternative).Replace("\*", ".*").Replace("\?", ".") & "$"
                If Regex.IsMatch(value, expr, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant Or RegexOptions.Singleline) Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace
