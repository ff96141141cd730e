' Wraps an ACU model for the UI and exposes its IO rules as a list of IORuleViewModel, along with
' commands that add and delete rules. The constructor subscribes to the model's rule collection,
' so rules added to or removed from the model are mirrored into the view-model list once that list
' has been built. Adding goes through the model's Create, and the new view-model then arrives
' through the change handler.
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel
Imports System.Windows

Friend Class ACUViewModel
    Inherits PanelViewModel
#Region "Private Variables"
    Private _acu As ACU
#End Region

#Region "Public Commands"

    Public Property NewIORule As Commands.RelayCommand
    Public Property DeleteIORule As Commands.RelayCommand

#End Region

#Region "Public Properties"

    Public Property ACU() As ACU
        Get
            Return _acu
        End Get
        Set(ByVal value As ACU)
            _acu = value
        End Set
    End Property

    Private _ioRules As ObservableCollection(Of IORuleViewModel)

    Public ReadOnly Property IORules() As ObservableCollection(Of IORuleViewModel)
        Get
            ' The list is built on first read and reused after that, so later changes reach it
            ' only through IORulesCollectionChanged. It stays Nothing while there is no ACU or no
            ' rule collection.
            If _ioRules Is Nothing AndAlso _acu IsNot Nothing AndAlso _acu.IORules IsNot Nothing Then
                _ioRules = New ObservableCollection(Of IORuleViewModel)(
                    From rule In _acu.IORules Select New IORuleViewModel(rule, Me))
            End If
            Return _ioRules
        End Get
    End Property

    Private _parent As SiteViewModel
    Public ReadOnly Property Parent()
        Get
            Return _parent
        End Get
    End Property

#End Region

#Region "Constructors"

    Sub New(ByVal acu As ACU, ByVal parent As SiteViewModel)
        MyBase.New(acu)
        NewIORule = New Commands.RelayCommand(AddressOf AddNewIORule)
        DeleteIORule = New Commands.RelayCommand(AddressOf DeleteSelectedIORule)
        _acu = acu
        _parent = parent
        ' The cast requires the rule collection to be an MTObservableCollection; any other type
        ' throws InvalidCastException.
        If _acu.IORules IsNot Nothing Then
            AddHandler _
                CType(_acu.IORules, HelperClasses.MTObservableCollection(Of IORule)).CollectionChanged,
                AddressOf Me.IORulesCollectionChanged
        End If
    End Sub

    ''' <summary>
    ''' Leaves the commands, _acu and _parent as Nothing, so IORules returns Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns True for every propertyName.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Dim result As Boolean = True

        Return result
    End Function

#End Region

#Region "private methods"

    Friend Sub DeleteSelectedIORule(ByVal selectedRule As IORuleViewModel)
        If _acu IsNot Nothing Then
            _acu.IORules.Remove(selectedRule.IORule)
            ' If the change handler has already dropped this view-model, this Remove finds nothing
            ' and returns False.
            IORules.Remove(selectedRule)
        End If
    End Sub

    Private Sub AddNewIORule()
        If _acu IsNot Nothing Then
            Try
                Dim createdRule As IORule = _acu.IORules.Create()
            Catch ex As ArgumentOutOfRangeException
                ' ArgumentOutOfRangeException derives from ArgumentException, so it must be caught
                ' first; both show the same localized error box.
                MessageBox.Show(ex.Message, CStr(ResourceTools.LocalizationExtension.GetResource("IORule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ArgumentException
                MessageBox.Show(ex.Message, CStr(ResourceTools.LocalizationExtension.GetResource("IORule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If
    End Sub

    Private Sub IORulesCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Only Add and Remove are mirrored. Reset, Replace and Move leave the view-model list
        ' unchanged. A list not yet read is built from the panel's rules when it is.
        If _ioRules Is Nothing Then Return
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each newRule In e.NewItems
                _ioRules.Add(New IORuleViewModel(newRule, Me))
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            For Each oldRule As IORule In e.OldItems
                Dim id = oldRule.ID
                ' Rules are matched by ID rather than by reference, and only the first match is
                ' removed.
                Dim rule = (From ioRuleVM In _ioRules Where ioRuleVM.IORule.ID = id).FirstOrDefault()
                If rule IsNot Nothing Then _ioRules.Remove(rule)
            Next
        End If
    End Sub

#End Region


End Class
