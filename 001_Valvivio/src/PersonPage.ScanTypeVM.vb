' Gives the person page a nested view model for choosing a scan type. It offers every ScanType
' value as a bindable collection view and holds the current choice, which notifies bindings
' whenever it is set.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.Engine

Imports System.Drawing.Printing
Imports System.Printing
Imports System.IO.Packaging

Partial Public Class PersonPage
    Inherits Page

    Public Class ScanTypeVM
        Implements INotifyPropertyChanged

#Region "Public Properties"

        ''' <summary>
        ''' Starts at DriversLicense so bound controls show a selection before the user picks one.
        ''' </summary>
        Private _selectedType As Enums.ScanType = Enums.ScanType.DriversLicense
        Public Property SelectedType As ScanType
            Get
                Return _selectedType
            End Get
            Set(value As ScanType)
                _selectedType = value
                ' Raised on every assignment, even when the new value equals the old one.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedType"))

            End Set
        End Property

        Public ReadOnly Property Options As ICollectionView
            Get
                ' Built from Enum.GetValues, so the options appear in order of their underlying
                ' enum values.
                Return System.Windows.Data.CollectionViewSource.GetDefaultView([Enum].GetValues(GetType(Enums.ScanType)))
            End Get
        End Property

#End Region

#Region "Private Properties"
#End Region


#Region "Event Handlers"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

    End Class

#Region "Private Subroutines to handle input and drag drop operations"

    Private Delegate Sub ClosePopupDelegate()

    Private Delegate Sub AddVisitDelegate(ByVal isVisitee As Boolean)

#End Region

End Class
