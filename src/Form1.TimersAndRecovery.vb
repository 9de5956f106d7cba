Imports System.IO

Partial Public Class Form1
    Inherits Form

    Private Const WM_MOUSEWHEEL As Integer = &H20A
    ' Share of the remaining (logarithmic) zoom distance covered on each animation tick.
    Private Const ZOOM_ANIMATION_FRACTION As Double = 0.35

#Region "User actions"

    ' True while a menu command runs; a second command is refused until it has ended.
    Private userActionRunning As Boolean = False

    Private Function BeginUserAction() As Boolean
        If userActionRunning Then Return False
        userActionRunning = True
        ' A form field being typed in keeps its value until it loses focus, which a menu click
        ' does not cause; it is committed here so the command sees it.
        If PdfPageView.IsFormEditorActive Then PdfPageView.CommitActiveFormEditor()
        Return True
    End Function

    Private Sub EndUserAction()
        userActionRunning = False
    End Sub

#End Region

#Region "Timers"

    Private Sub CommentsRefreshTimerTick(sender As Object, e As EventArgs)
        commentsRefreshTimer.Stop()
        RefreshCommentsPanel()
    End Sub

    Private Sub NavigationRefreshTimer_Tick(sender As Object, e As EventArgs)
        navigationRefreshTimer.Stop()
        LoadNavigation(False)
    End Sub

    Private Sub LayerApplyTimer_Tick(sender As Object, e As EventArgs)
        layerApplyTimer.Stop()
        ApplyPendingLayerStates()
    End Sub

#End Region

#Region "Crash recovery"

    ' Outside the session temp folder, so a crashed session's copy is still there at the next start.
    Private ReadOnly Property RecoveryFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TorteNix", "Recovery")
        End Get
    End Property

    Private ReadOnly Property RecoveryPdfPath As String
        Get
            Return Path.Combine(RecoveryFolder, recoveryId & ".pdf")
        End Get
    End Property

    Private ReadOnly Property RecoveryInfoPath As String
        Get
            Return Path.Combine(RecoveryFolder, recoveryId & ".json")
        End Get
    End Property

    Private Function HasUnsavedWork() As Boolean
        If Not IsDocumentOpen() Then Return False
        Return structuralDocumentModified OrElse (undoRedoManager IsNot Nothing AndAlso undoRedoManager.IsModified)
    End Function

    Private Sub SetupRecovery()
        recoveryTimer = New Timer With {.Interval = 60000}
        AddHandler recoveryTimer.Tick, Sub() SaveRecoveryNow()
        AddHandler Disposed, Sub() recoveryTimer.Dispose()
        recoveryTimer.Start()
        ' Asked once the window is up, not while it is still loading.
        BeginInvoke(New Action(AddressOf CheckForRecoveredWork))
    End Sub

#End Region

#Region "Viewer"

    ' Puts the view back where it was before the tool change moved it.
    Private Sub ReapplyViewportAfterToolChange(viewer As ContinuousPdfViewer, activeIndex As Integer, scrollX As Integer, scrollY As Integer)
        If viewer.IsDisposed OrElse viewer IsNot continuousViewer Then Return
        If viewer.HorizontalScroll.Value <> scrollX OrElse viewer.VerticalScroll.Value <> scrollY Then
            viewer.AutoScrollPosition = New Point(scrollX, scrollY)
        End If
        viewer.SetActivePage(activeIndex)
    End Sub

#End Region

#Region "Label filter"

    ''' <summary>
    ''' The measures and text markups of one page, and the same for every page of the document.
    ''' </summary>
    Private Class FilterState
        Private ReadOnly _document As EditorDocument

        Public Sub New(document As EditorDocument, currentPage As Integer)
            _document = document
            Me.CurrentPage = currentPage
        End Sub

        Public ReadOnly Property CurrentPage As Integer

        ' Lists, so the callers can remove objects while they go through them.
        Public ReadOnly Property Measures As List(Of MeasureObject)
            Get
                Return PageObjects().OfType(Of MeasureObject)().ToList()
            End Get
        End Property

        Public ReadOnly Property TextMarkups As List(Of TextMarkupObject)
            Get
                Return PageObjects().OfType(Of TextMarkupObject)().ToList()
            End Get
        End Property

        Public Function GetDocumentValues(Of T)(selector As Func(Of FilterState, T)) As IEnumerable(Of T)
            Return _document.Pages.Select(Function(p) selector(New FilterState(_document, p.PageIndex))).ToList()
        End Function

        Private Function PageObjects() As IEnumerable(Of EditorObject)
            Dim page = _document.GetPage(CurrentPage)
            If page Is Nothing Then Return Enumerable.Empty(Of EditorObject)()
            Return page.Objects
        End Function
    End Class

#End Region

End Class
