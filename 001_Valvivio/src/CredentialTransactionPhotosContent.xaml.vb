' A WPF control that shows a view model's transaction list, keeps it sorted by date with the
' newest first, and turns vertical mouse-wheel motion into horizontal line scrolling. When it
' initializes, it refreshes the People collection of the current thread's principal. It follows
' whichever CredentialTransactionPhotosViewModel is its DataContext. Whenever that view model's
' Transactions change, it pauses the list's refresh, re-applies the sort, and resumes the refresh
' later through the dispatcher. Disposing the control disposes the view model and detaches it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input

Public Class CredentialTransactionPhotosContent : Implements IDisposable
	Private disposedValue As Boolean
	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	Private Sub OnlineTransactionsContent_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
		' The refresh runs only when the principal is a ValvivioPrincipal with a non-null People
		' collection.
		If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People IsNot Nothing Then
			DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh(False)
		End If

	End Sub
	Private Sub TransactionsListBox_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles TransactionsListBox.PreviewMouseWheel
		' The search starts at the event source. If no ScrollViewer is found below it, the wheel
		' event is left untouched.
		Dim obj = Me.FindVisualChild(Of ScrollViewer)(e.Source)
		If obj Is Nothing Then Exit Sub
		' A positive delta scrolls one line left. A zero or negative delta scrolls one line right.
		If e.Delta > 0 Then
			obj.LineLeft()
		Else
			obj.LineRight()
		End If
	End Sub
	''' <summary>
	''' The search is depth-first: it tests each child, then recurses into that child's subtree
	''' before moving to the next sibling. The starting visual itself is never tested, and the
	''' function returns Nothing when there is no match.
	''' </summary>
	Private Function FindVisualChild(Of T As System.Windows.Media.Visual)(ByVal visual As System.Windows.Media.Visual) As T
		For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(visual) - 1
			Dim child = TryCast(System.Windows.Media.VisualTreeHelper.GetChild(visual, i), System.Windows.Media.Visual)
			If child IsNot Nothing Then
				Dim obj = TryCast(child, T)
				If obj IsNot Nothing Then
					Return obj
				Else
					Dim subchild = FindVisualChild(Of T)(child)
					If subchild IsNot Nothing Then
						Return subchild
					End If
				End If
			End If
		Next
		Return Nothing
	End Function


	Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		' Unhooking the old view model stops it from calling into this control after it is
		' replaced.
		If e.OldValue IsNot Nothing AndAlso TypeOf e.OldValue Is CredentialTransactionPhotosViewModel Then
			RemoveHandler DirectCast(e.OldValue, CredentialTransactionPhotosViewModel).PropertyChanged, AddressOf OnlineTransactionsViewModel_PropertyChanged
		End If
		If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is CredentialTransactionPhotosViewModel Then
			AddHandler DirectCast(e.NewValue, CredentialTransactionPhotosViewModel).PropertyChanged, AddressOf OnlineTransactionsViewModel_PropertyChanged
		End If
	End Sub

	Private Sub OnlineTransactionsViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		If e.PropertyName = "Transactions" Then
			Dim tl = TryCast(DirectCast(Me.DataContext, CredentialTransactionPhotosViewModel).Transactions.SourceCollection, TransactionList)
			' When the source is not a TransactionList, the sort is still applied, just without a
			' pause.
			If tl IsNot Nothing Then tl.PauseRefresh()

			Dim dateTimeSort As New SortDescription("Date", ListSortDirection.Descending)
			Dim v As ICollectionView = CollectionViewSource.GetDefaultView(TransactionsListBox.Items.SourceCollection)
			' Clearing first leaves exactly one sort description, Date descending.
			v.SortDescriptions.Clear()
			v.SortDescriptions.Add(dateTimeSort)

			If tl IsNot Nothing Then
				' The resume is deferred to Loaded priority, so it runs after pending
				' higher-priority dispatcher work queued by the re-sort.
				Me.Dispatcher.BeginInvoke(Sub() tl.ResumeRefresh(), System.Windows.Threading.DispatcherPriority.Loaded)
			End If
		End If
	End Sub


	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not disposedValue Then
			If disposing Then
				DirectCast(Me.DataContext, CredentialTransactionPhotosViewModel).Dispose()
				' Setting DataContext to Nothing raises DataContextChanged, which removes the
				' PropertyChanged handler.
				Me.DataContext = Nothing
			End If

		End If
		' The flag is set on every call, so any later Dispose call does nothing.
		disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
		Dispose(disposing:=True)
		GC.SuppressFinalize(Me)
	End Sub
End Class
